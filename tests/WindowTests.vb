''' <summary>
''' Drives Form1's controls on the shared program through Invoke on its window thread. Stop must
''' enable the thread field and clear the link, and the manager must report status 0. Start must
''' show the start message and the links and bring status back to 1, so later tests find the server
''' running. Clear empties the info box.
''' </summary>
<Collection("program")>
Public Class WindowTests
    Private ReadOnly Form As AsyncServer.Form1

    ''' <summary>
    ''' xUnit passes in the collection's single RunningProgram, so the form is the one the other
    ''' tests use.
    ''' </summary>
    Public Sub New(ByVal program As RunningProgram)
        Form = program.Form
    End Sub

    <Fact>
    Public Sub StopAndStartButtons()
        ' Clicks and control reads must run on the window thread, so they go through OnWindow.
        OnWindow(Form, Sub()
                           Form.btnStop.PerformClick()
                           Assert.True(Form.txtThread.Enabled)
                           Assert.Equal(0, Form.LinkLabel1.Links.Count)
                       End Sub)
        Assert.Contains("<status>0</status>", Manager("/getinfo/"))
        OnWindow(Form, Sub() Form.btnStart.PerformClick())
        Dim started As String = "ポート番号:11000" & vbCrLf & "Webフォルダ:" & WebFolder & "/" & vbCrLf & "で起動しました。"
        ' The start message appears after the click returns, so txtInfo is polled, each read done
        ' through Invoke.
        WaitUntil(Function() CStr(Form.Invoke(Function() Form.txtInfo.Text)).Contains(started), "no start message")
        WaitForStatus(1)
        OnWindow(Form, Sub()
                           Assert.False(Form.txtThread.Enabled)
                           Assert.Contains(started, Form.txtInfo.Text)
                           ' The links are built from the host name and port 11000.
                           Assert.Equal("http://" & Net.Dns.GetHostName & ":11000/webapp.shtml", Form.LinkLabel1.Links(0).LinkData)
                           Assert.Equal("http://" & Net.Dns.GetHostName & ":11000/webapp3.shtml", Form.LinkLabel2.Links(0).LinkData)
                       End Sub)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheDisplay()
        OnWindow(Form, Sub()
                           Form.txtInfo.Text = "表示"
                           Form.btnClear.PerformClick()
                           Assert.Equal("", Form.txtInfo.Text)
                       End Sub)
    End Sub
End Class
