''' <summary>
''' Exercises the SYSTEM_MESSAGE commands of the manager port on the shared running program. The
''' stop and start commands answer differently depending on whether the server is already in that
''' state. The getinfo command reports port, folder and status as XML, and send rewrites config.xml.
''' The stop/start test ends with the server started, so the other tests in the collection still
''' find status 1.
''' </summary>
<Collection("program")>
Public Class ManagerTests
    <Fact>
    Public Sub StopAndStartAnswerWhetherAlreadySo()
        Assert.Equal("停止しました", Manager("/stop/"))
        Assert.Equal("停止しています", Manager("/stop/"))
        Assert.Equal("開始しました", Manager("/start/"))
        ' The second start must see the server running, so wait until getinfo reports status 1.
        WaitForStatus(1)
        Assert.Equal("開始しています", Manager("/start/"))
    End Sub

    <Fact>
    Public Sub GetinfoShowsPortFolderAndStatus()
        ' Port 11000 and status 1 come from the fixture's running server, and dir is WebFolder
        ' with a slash appended.
        Assert.Equal("<?xml version=""1.0""?><webserver><portnumber>11000</portnumber><dir>" & WebFolder & "/</dir><status>1</status></webserver>", Manager("/getinfo/"))
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.2", 8777))
    End Sub

    <Fact>
    Public Sub SendRewritesConfigAndAnEmptyPortLeavesIt()
        ' Kept so the Finally block can restore config.xml for later tests.
        Dim config As String = File.ReadAllText("config.xml")
        Try
            Assert.Equal("XMLファイルを更新しました。", Manager("/send/<webserver><portnumber>11099</portnumber><dir>/tmp/www</dir></webserver>"))
            Dim sent As String = File.ReadAllText("config.xml")
            Assert.Contains("<portnumber>11099</portnumber>", sent)
            Assert.Contains("<dir>/tmp/www</dir>", sent)
            ' An empty portnumber must leave the file exactly as the previous send wrote it, even
            ' though dir differs.
            Manager("/send/<webserver><portnumber></portnumber><dir>/tmp/other</dir></webserver>")
            Assert.Equal(sent, File.ReadAllText("config.xml"))
        Finally
            File.WriteAllText("config.xml", config)
        End Try
    End Sub
End Class
