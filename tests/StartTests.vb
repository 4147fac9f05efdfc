Public Class StartTests
    <Fact>
    Public Sub StartsAndManagerAnswersGetinfo()
        Dim form = RunProgram()
        Try
            Assert.Equal("Async WebServer", form.Text)
            Assert.NotNull(form.NotifyIcon1.Icon)
            Assert.Equal("<?xml version=""1.0""?><webserver><portnumber>0</portnumber><dir></dir><status>0</status></webserver>", Manager("/getinfo/"))
        Finally
            ExitProgram(form)
        End Try
    End Sub
End Class
