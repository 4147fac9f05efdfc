''' <summary>
''' Checks the web port 11000 of the shared program byte by byte. It covers several requests on one
''' kept-alive connection, the idle timer the fixture sets to 2 seconds checked each second, and
''' files other than text returned unchanged. It also covers error answers that keep the connection
''' usable, and a Content-Length that follows a page grown by its tag.
''' </summary>
<Collection("program")>
Public Class WebTests
    <Fact>
    Public Sub TextPageComesWithHeadersOnAConnectionKeptAlive()
        File.WriteAllText(Path.Combine(WebFolder, "page.txt"), "テキストのページ", SJIS)
        Using client As New TcpClient("127.0.0.1", 11000)
            Dim stream As NetworkStream = client.GetStream
            ' Three requests leave the connection open, and the fourth asks the server to close
            ' it.
            For Each close As String In {"", "", "", "Connection: close" & vbCrLf}
                Dim bytes As Byte() = SJIS.GetBytes("GET /page.txt HTTP/1.1" & vbCrLf & close & vbCrLf)
                ' The request arrives in two parts 200 ms apart, so the server must join reads
                ' before parsing.
                stream.Write(bytes, 0, 5)
                Thread.Sleep(200)
                stream.Write(bytes, 5, bytes.Length - 5)
                ' ReadResponse stops after Content-Length body bytes, leaving the stream at the
                ' next answer.
                Dim answer As String = ReadResponse(stream)
                Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, answer)
                ' A .txt file is sent as text/html in shift_jis.
                Assert.Contains("Content-Type: text/html; charset=shift_jis" & vbCrLf, answer)
                Assert.EndsWith(vbCrLf & vbCrLf & "テキストのページ", answer)
            Next
            ' After the Connection: close request the server ends the stream, so nothing more
            ' arrives.
            Assert.Equal(0, ReadToEnd(stream).Length)
        End Using
    End Sub

    <Fact>
    Public Sub IdleConnectionIsClosedByTheKeepAliveTimer()
        Using client As New TcpClient("127.0.0.1", 11000)
            Dim started As Date = Now
            ' No request is sent, so the server closes the connection once idle, around 2 to 3
            ' seconds; the range 1 to 8 allows slack.
            Assert.Equal(0, ReadToEnd(client.GetStream).Length)
            Assert.InRange((Now - started).TotalSeconds, 1, 8)
        End Using
    End Sub

    <Fact>
    Public Sub OtherFileComesBackByteForByte()
        ' The 300 bytes hold every value 0 to 255, then 0 to 43 again, so any text conversion
        ' would show.
        Dim picture(299) As Byte
        For i As Integer = 0 To 299
            picture(i) = CByte(i Mod 256)
        Next
        File.WriteAllBytes(Path.Combine(WebFolder, "picture.png"), picture)
        ' The head has only the status line and Content-Length, with no Content-Type, and the body
        ' is the file unchanged.
        Assert.Equal(SJIS.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 300" & vbCrLf & vbCrLf).Concat(picture).ToArray(), Http("GET /picture.png HTTP/1.1"))
    End Sub

    <Fact>
    Public Sub MissingFilePathOutsideAndOtherMethodAnswerOnAConnectionKeptAlive()
        Dim answers As New Collections.Generic.List(Of String)
        Using client As New TcpClient("127.0.0.1", 11000)
            ' None of these requests asks to close, so each error answer needs a Content-Length
            ' for the next one to be read.
            For Each request As String In {"GET /missing.html", "GET /../outside.png", "HEAD /missing.html"}
                Dim bytes As Byte() = SJIS.GetBytes(request & " HTTP/1.1" & vbCrLf & vbCrLf)
                client.GetStream.Write(bytes, 0, bytes.Length)
                answers.Add(ReadResponse(client.GetStream))
            Next
        End Using
        Assert.Matches("^HTTP/1.1 404 Not Found\r\n(.|\n)*FileNotFoundException", answers(0))
        ' A path that climbs out of the web folder gives 404 naming UnauthorizedAccessException.
        Assert.Matches("^HTTP/1.1 404 Not Found\r\n(.|\n)*UnauthorizedAccessException", answers(1))
        Assert.StartsWith("HTTP/1.1 501 Not Implemented", answers(2))
    End Sub

    <Fact>
    Public Sub PageWhoseTagGivesMoreComesWholeWithItsLength()
        ' The tag's output is longer than the tag itself.
        File.WriteAllText(Path.Combine(WebFolder, "longer.shtml"), "<% webapp1 %>の後", SJIS)
        Dim answer As Byte() = Http("POST /longer.shtml HTTP/1.1" & vbCrLf & vbCrLf & "param1=%82%A0%82%A2%82%A4%82%A6%82%A8&param2=longer+than+the+tag")
        Dim page As String = Body(answer)
        Assert.Equal("<b>あいうえお<br>longer than the tag</b>の後", page)
        ' Content-Length must count the Shift_JIS bytes of the expanded page, not the file's
        ' length, and Connection: close follows it.
        Assert.Contains("Content-Length: " & SJIS.GetByteCount(page) & vbCrLf & "Connection: close", SJIS.GetString(answer))
    End Sub
End Class
