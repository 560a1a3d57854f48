Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' Runs the built program under Mono as an installer does, on the display of xvfb-run.
Public Class RegistroSistemaTests
    ''' <summary>
    ''' Holds the exit code of the most recent Run call only, so a test that runs the program twice
    ''' checks just the second run with it.
    ''' </summary>
    Private ExitCode As Integer

    ' Returns the text handed to the message box, or Nothing when none is shown.
    Private Function Run(line As String, ParamArray installed() As String) As String
        ' Each run gets a fresh temporary folder as its Mono registry, so it sees only the
        ' programs passed in and nothing left over from an earlier run.
        Dim registry = Directory.CreateTempSubdirectory().FullName
        For Each name In installed
            Directory.CreateDirectory(Path.Combine(registry, "LocalMachine", "software", "wellenex", name.ToLower()))
        Next
        Dim program As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True}
        ' Mono then prints each MessageBox.Show call and its string arguments to standard output,
        ' which the match below reads.
        program.ArgumentList.Add("--trace=M:System.Windows.Forms.MessageBox:Show")
        program.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/Progetto1.exe"))
        program.ArgumentList.Add(line)
        program.Environment("MONO_REGISTRY_PATH") = registry
        Using started = Process.Start(program)
            ' Reading asynchronously keeps a full output pipe from blocking the program while the
            ' loop waits.
            Dim output = started.StandardOutput.ReadToEndAsync()
            ' Presses OK on the message box, if any, until the program ends.
            For waited = 1 To 60
                If started.WaitForExit(1000) Then Exit For
                Process.Start("xdotool", "search --name Progetto1 windowfocus --sync key Return").WaitForExit()
            Next
            ' The program gets up to 60 one-second waits, and the test fails if it is still
            ' running after them.
            Assert.True(started.HasExited)
            ExitCode = started.ExitCode
            ' The lazy group stops at the next string argument, the caption, and Singleline lets
            ' it span the line breaks inside the message.
            Dim shown = Regex.Match(output.Result, "\[STRING:0x[0-9a-f]+:(.*?)\], \[STRING:", RegexOptions.Singleline)
            Return If(shown.Success, shown.Groups(1).Value, Nothing)
        End Using
    End Function

    Private Function Cancelled(programma As String) As String
        Return "AGGIORNAMENTO ANNULLATO perchè """ & programma & """ non risulta installato." & vbCrLf &
            "Si fa presente che per la normale installazione è richiesto l'intero pacchetto con tutti i Files e le Librerie necessarie per il normale funzionamento del Programma."
    End Function

    <Fact>
    Public Sub UpdateOfAProgramNotInstalledIsCancelled()
        Assert.Equal(Cancelled("Contab"), Run("C:\Programmi\Contab", "CompWord"))
        ' With nothing installed, a blank line and a sentence about requesting the CD are added to
        ' the cancellation text.
        Assert.Equal(Cancelled("ParcelleCIS") & vbCrLf & vbCrLf &
            "Richiedere il CD all'Associazione Professionale Alfa o contattare il fornitore.", Run("C:\Programmi\ParcelleCIS"))
        Assert.Equal(0, ExitCode)
    End Sub

    <Fact>
    Public Sub UpdateOfAnInstalledProgramGoesOnSilently()
        ' Nothing means no MessageBox.Show call was traced.
        Assert.Null(Run("C:\Programmi\Contab", "Contab"))
        Assert.Equal(0, ExitCode)
    End Sub

    <Fact>
    Public Sub PrezzariWithoutTheAccountingProgramGoToTheDefaultFolder()
        Assert.Equal("Poichè il Programma di Contabilità ""CompWord"" non risulta Installato, il Prezzario é stato copiato nella Cartella di Default C:\Programmi\Prezzari",
            Run("C:\Programmi\Prezzari", "Prezzari"))
    End Sub

    <Fact>
    Public Sub PrezzariWithTheAccountingProgramAreCopied()
        Assert.Equal("Il Prezzario Prezzari é stato regolarmente copiato nella cartella C:\Programmi\Prezzari", Run("C:\Programmi\Prezzari", "CompWord"))
        ' The last path segment names the price list and goes into a Prezzari folder beside it, so
        ' C:\Dati\MieiPrezzari gives C:\Dati\Prezzari.
        Assert.Equal("Il Prezzario MieiPrezzari é stato regolarmente copiato nella cartella C:\Dati\Prezzari", Run("C:\Dati\MieiPrezzari", "CompWord"))
    End Sub
End Class
