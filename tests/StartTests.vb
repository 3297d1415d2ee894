Imports System.Diagnostics
Imports System.IO

Public Class StartTests
    ' Starts the built program the way the README does and checks that its window stays up.
    <Theory>
    <InlineData("")>
    <InlineData("fans")>
    Public Sub ProgramStartsAndStaysUp(argument As String)
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(StartTests).Assembly.Location), "App.exe")
        Dim info As New ProcessStartInfo("mono", $"""{exe}"" {argument}") With {.UseShellExecute = False, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim exited = p.WaitForExit(4000)
            If Not exited Then p.Kill()
            Assert.False(exited, p.StandardError.ReadToEnd())
        End Using
    End Sub
End Class
