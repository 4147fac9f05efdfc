'The running program, as its Sub Main makes it, and a client of its two ports over loopback.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Program
    Public ReadOnly SJIS As Text.Encoding = Text.Encoding.GetEncoding("shift_jis")
    Public ReadOnly WebFolder As String = Path.GetDirectoryName(GetType(AsyncServer.Form1).Assembly.Location)

    'Form1 on a window thread of its own, as Application.Run shows it; returns once it is shown and its manager port answers.
    Public Function RunProgram() As AsyncServer.Form1
        Dim form As AsyncServer.Form1 = Nothing
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 form = New AsyncServer.Form1
                                 AddHandler form.Shown, Sub() shown.Set()
                                 Application.Run(form)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(shown.WaitOne(30000), "Form1 was not shown")
        form.Tag = ui
        WaitUntil(Function()
                      Try
                          Return Manager("/getinfo/") <> ""
                      Catch ex As SocketException
                          Return False
                      End Try
                  End Function, "the manager port did not open")
        Return form
    End Function

    Public Sub OnWindow(ByVal form As Form, ByVal action As Action)
        form.Invoke(action)
    End Sub

    'The File menu's Webサーバーの終了; waits until Application.Run has ended.
    Public Sub ExitProgram(ByVal form As AsyncServer.Form1)
        OnWindow(form, Sub() form.MenuItem2.PerformClick())
        Assert.True(CType(form.Tag, Thread).Join(30000), "the program did not end")
    End Sub

    Public Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal failure As String)
        Dim until As Date = Now.AddSeconds(20)
        Do Until condition()
            Assert.True(Now < until, failure)
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub WaitForStatus(ByVal status As Integer)
        WaitUntil(Function() Manager("/getinfo/").Contains("<status>" & status & "</status>"), "status did not become " & status)
    End Sub

    'One command to the manager port 8777; its whole answer.
    Public Function Manager(ByVal command As String) As String
        Using client As New TcpClient("127.0.0.1", 8777)
            Dim bytes As Byte() = SJIS.GetBytes("SYSTEM_MESSAGE " & command)
            client.GetStream.Write(bytes, 0, bytes.Length)
            Return SJIS.GetString(ReadToEnd(client.GetStream))
        End Using
    End Function

    'One request to the web port 11000 that asks for Connection: close; the whole answer.
    Public Function Http(ByVal request As String) As Byte()
        Using client As New TcpClient("127.0.0.1", 11000)
            Dim bytes As Byte() = SJIS.GetBytes(request & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            client.GetStream.Write(bytes, 0, bytes.Length)
            Return ReadToEnd(client.GetStream)
        End Using
    End Function

    'The body of an answer: what follows its head.
    Public Function Body(ByVal answer As Byte()) As String
        Dim text As String = SJIS.GetString(answer)
        Return text.Substring(text.IndexOf(vbCrLf & vbCrLf) + 4)
    End Function

    'One answer on a connection kept alive: its head, and as many bytes of body as Content-Length says.
    Public Function ReadResponse(ByVal stream As Stream) As String
        stream.ReadTimeout = 10000
        Dim head As New MemoryStream
        Do Until head.Length >= 4 AndAlso SJIS.GetString(head.ToArray).EndsWith(vbCrLf & vbCrLf)
            head.WriteByte(CByte(stream.ReadByte()))
        Loop
        Dim length As Integer = CInt(Text.RegularExpressions.Regex.Match(SJIS.GetString(head.ToArray), "Content-Length: (\d+)").Groups(1).Value)
        Return SJIS.GetString(head.ToArray) & SJIS.GetString(New BinaryReader(stream).ReadBytes(length))
    End Function

    Public Function ReadToEnd(ByVal stream As Stream) As Byte()
        stream.ReadTimeout = 10000
        Using all As New MemoryStream
            stream.CopyTo(all)
            Return all.ToArray
        End Using
    End Function
End Module

'The program started once for the tests that share it, its web server running, with Keep-Alive
'set to close connections idle for 2 seconds, checked every second.
Public Class RunningProgram
    Implements IDisposable
    Public ReadOnly Form As AsyncServer.Form1 = RunProgram()

    Public Sub New()
        OnWindow(Form, Sub()
                           Form.txtTime.Text = "2"
                           Form.txtInterval.Text = "1"
                           Form.btnStart.PerformClick()
                       End Sub)
        WaitForStatus(1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ExitProgram(Form)
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of RunningProgram)
End Class
