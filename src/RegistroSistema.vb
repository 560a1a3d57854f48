Imports Microsoft.Win32

''' <summary>
''' Reads the program name after the last backslash of the command line, checks
''' HKLM\SOFTWARE\WelleNex for it and reports the outcome in a message box.
''' </summary>
Module RegistroSistema
    Public Sub Main()

        Dim Programma As String
        Dim S As String
        Dim Chiave As String
        Dim C As String
        Dim M As Boolean
        Dim I As Short

        ' Legge la Linea di Comando con la quale é stato eseguito il Programma RegistroSistema
        C = Command()

        ' Cerca dentro la Linea di Comando l'ultimo Backslash
        I = C.LastIndexOf("\")

        ' Estrae dalla Linea di Comando la parte dopo l'ultimo Backslash
        ' (ovvero il Nome del Programma di cui occorre ritrovare la Cartella in cui è installato)
        Programma = C.Substring(I + 1)

        If Programma.EndsWith("Prezzari") Then
            ' Se richiede i Prezzari occorre modificare il Programma in CompWord
            S = Programma
            Programma = "CompWord"
            M = True
        End If

        ' Prepara la Chiave da utilizzare per la Verifica e la Lettura del Registro di Sistema
        Chiave = "SOFTWARE\WelleNex\" + Programma
        ' Chiave is passed ByRef and comes back as "" when the program is not installed, so
        ' the checks below rely on it.
        LeggeRegistro(Chiave)

        ' EndsWith, like the check above, also accepts any name ending in "Prezzari".
        If C.EndsWith("Prezzari") Then
            ' Prepara la nuova C della Linea di Comando
            C = C.Substring(0, C.LastIndexOf("\") + 1) + "Prezzari"

            If Chiave = "" Then
                S = "Poichè il Programma di Contabilità ""CompWord"" non risulta Installato, "
                S = S & "il Prezzario é stato copiato nella Cartella di Default " & C
                MsgBox(S)

            Else
                ' Comunica l'avvenuta copia
                MsgBox("Il Prezzario " & S & " é stato regolarmente copiato nella cartella " & C)

            End If


        Else
            If Chiave = "" Then
                S = "AGGIORNAMENTO ANNULLATO perchè """ & Programma & """ non risulta installato."
                S = S & vbCrLf
                S = S & "Si fa presente che per la normale installazione è richiesto l'intero pacchetto con tutti i Files e le Librerie necessarie per il normale funzionamento del Programma."
                If Programma = "ParcelleCIS" Then
                    S = S & vbCrLf & vbCrLf
                    S = S & "Richiedere il CD all'Associazione Professionale Alfa o contattare il fornitore."
                End If
                MsgBox(S)
            Else

            End If
        End If

        End

    End Sub

    ''' <summary>
    ''' D enters as a subkey path under HKEY_LOCAL_MACHINE and returns either "" or the key's
    ''' full name.
    ''' </summary>
    Sub LeggeRegistro(ByRef D As String)
        Dim Regkey As RegistryKey = Nothing
        Dim HKLM As RegistryKey

        ' Apre il registro di sistema
        HKLM = Registry.LocalMachine


        Regkey = HKLM.OpenSubKey(D)

        If Regkey Is Nothing Then
            D = ""
            Exit Sub
        End If

        ' The full name includes the hive, e.g.
        ' "HKEY_LOCAL_MACHINE\SOFTWARE\WelleNex\CompWord".
        D = Regkey.ToString
        Regkey.Close()

    End Sub

End Module
