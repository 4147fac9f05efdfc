'The running program, as its Sub Main makes it, and a client of its two ports over loopback.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Program
    Public ReadOnly SJIS As Text.Encoding = Text.Encoding.GetEncoding("shift_jis")

    'Form1 on a window thread of its own, as Application.Run shows it; returns once its Load has run.
    Public Function RunProgram() As AsyncServer.Form1
        Dim form As AsyncServer.Form1 = Nothing
        Dim loaded As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 form = New AsyncServer.Form1
                                 AddHandler form.Load, Sub() loaded.Set()
                                 Application.Run(form)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(loaded.WaitOne(30000), "Form1 did not load")
        Return form
    End Function

    Public Sub OnWindow(ByVal form As Form, ByVal action As Action)
        form.Invoke(action)
    End Sub

    'The File menu's Webサーバーの終了; waits until the window has closed.
    Public Sub ExitProgram(ByVal form As AsyncServer.Form1)
        Dim closed As New ManualResetEvent(False)
        AddHandler form.Closed, Sub() closed.Set()
        OnWindow(form, Sub() form.MenuItem2.PerformClick())
        Assert.True(closed.WaitOne(30000), "Form1 did not close")
    End Sub

    'One command to the manager port 8777; its whole answer.
    Public Function Manager(ByVal command As String) As String
        Using client As New TcpClient("127.0.0.1", 8777)
            Dim bytes As Byte() = SJIS.GetBytes("SYSTEM_MESSAGE " & command)
            client.GetStream.Write(bytes, 0, bytes.Length)
            Return SJIS.GetString(ReadToEnd(client.GetStream))
        End Using
    End Function

    Public Function ReadToEnd(ByVal stream As Stream) As Byte()
        stream.ReadTimeout = 10000
        Using all As New MemoryStream
            stream.CopyTo(all)
            Return all.ToArray
        End Using
    End Function
End Module
