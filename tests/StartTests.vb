''' <summary>
''' Starts private copies of the program instead of the shared fixture. One checks the window and
''' the getinfo answer of a server never started: port 0, empty dir, status 0. The other starts a
''' server from its own config.xml and checks that exiting through the File menu clears the link and
''' closes the manager port.
''' </summary>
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

    'Run on a port of its own: the program's web socket stays bound until the test process ends.
    <Fact>
    Public Sub FileMenuExitStopsServerAndManagerAndEnds()
        Dim home As String = Environment.CurrentDirectory
        ' The program reads config.xml from the current directory, so the test points it at a
        ' temporary folder.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "exit-test")).FullName
        Try
            ' Port 11001 keeps clear of 11000, which the shared fixture uses.
            File.WriteAllText("config.xml", "<webserver><portnumber>11001</portnumber><dir></dir></webserver>")
            Dim form = RunProgram()
            Manager("/start/")
            WaitForStatus(1)
            ExitProgram(form)
            Assert.Equal(0, form.LinkLabel1.Links.Count)
            ' After exit nothing listens on 8777 any more.
            Assert.Throws(Of SocketException)(Function() Manager("/getinfo/"))
        Finally
            Environment.CurrentDirectory = home
        End Try
    End Sub
End Class
