' ERP.exe started as the front end starts it, watching its parent process. It ends itself, so it
' runs as a process of its own, and its dialogs are found and answered on the display by xdotool.
Public Class ParentWatchTests

    Private Shared Function XDoTool(ByVal args As String) As String
        Dim info As New ProcessStartInfo("xdotool", args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using tool As Process = Process.Start(info)
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ' The first window with this title, waited for up to 20 seconds; "" where none came.
    Private Shared Function WaitForWindow(ByVal title As String) As String
        For i As Integer = 1 To 100
            Dim found As String = XDoTool("search --name """ & title & """")
            If found.Length > 0 Then Return found.Split(ControlChars.Lf)(0)
            Threading.Thread.Sleep(200)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub WhenItsParentEndsItSaysSoAndEndsItself()
        Dim parent As Process = Process.Start("sleep", "120")
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ERP.exe") & """ -c " & parent.Id & " -a 11 -f """ & NewFrontEnd() & """ -p SelectCompany")
        info.UseShellExecute = False
        Dim erp As Process = Process.Start(info)
        Try
            Assert.NotEqual("", WaitForWindow("Select Company"))
            parent.Kill()
            Dim closed As String = WaitForWindow("Parent App Closed")
            Assert.NotEqual("", closed)
            Assert.False(erp.HasExited)
            XDoTool("key --window " & closed & " Tab space")
            Assert.True(erp.WaitForExit(20000))
            Assert.Equal(0, erp.ExitCode)
        Finally
            If Not erp.HasExited Then erp.Kill()
            If Not parent.HasExited Then parent.Kill()
        End Try
    End Sub

End Class
