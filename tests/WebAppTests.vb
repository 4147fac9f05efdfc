''' <summary>
''' Checks the tags in .shtml pages served by the shared program. webapp.shtml shows posted values
''' or the rows of a table, webapp3.shtml sets cookies and shows them when sent back, and a tag with
''' an unknown name leaves nothing in the page.
''' </summary>
<Collection("program")>
Public Class WebAppTests
    <Fact>
    Public Sub Webapp1ShowsPostedValues()
        ' param1 is percent-encoded Shift_JIS bytes. The page must show it decoded, and param2
        ' with '+' as a space and its angle brackets HTML-escaped.
        Dim page As String = Body(Http("POST /webapp.shtml HTTP/1.1" & vbCrLf & "Content-Type: application/x-www-form-urlencoded" & vbCrLf & vbCrLf & "param1=%82%B1%82%F1%82%C9%82%BF%82%CD&param2=two+%3Cwords%3E"))
        Assert.Contains("<b>こんにちは<br>two &lt;words&gt;</b>", page)
        ' Eight concurrent posts must each get back only their own values.
        Tasks.Parallel.For(0, 8, Sub(i) Assert.Contains("<b>" & i & "<br>" & i & "</b>", Body(Http("POST /webapp.shtml HTTP/1.1" & vbCrLf & vbCrLf & "param1=" & i & "&param2=" & i))))
    End Sub

    <Fact>
    Public Sub Webapp2ListsTheRowsOfTheTableNamed()
        ' A table name that does not exist must still produce a complete page.
        Assert.Contains("</html>", Body(Http("GET /webapp.shtml?table_name=Nothing HTTP/1.1")))
        ' Each row is its fields followed by commas, then <br>, read through the OleDb classes
        ' from SQLite.
        Assert.Contains("1,Speedy Express,(503) 555-9831,<br>2,United Package,(503) 555-3199,<br>3,Federal Shipping,(503) 555-9931,<br>", Body(Http("GET /webapp.shtml?table_name=Shippers HTTP/1.1")))
        Assert.DoesNotContain("Speedy Express", Body(Http("GET /webapp.shtml HTTP/1.1")))
    End Sub

    <Fact>
    Public Sub Webapp3SetsCookiesThatWebapp4ShowsWhenSentBack()
        Dim answer As String = SJIS.GetString(Http("GET /webapp3.shtml HTTP/1.1"))
        ' The cookie is the Set-Cookie header value up to its CRLF.
        Dim cookie As String = Text.RegularExpressions.Regex.Match(answer, "Set-Cookie: (.*)\r\n").Groups(1).Value
        Assert.Equal("ck_name1=こんにちは&ck_name2=世界のみなさん", cookie)
        ' Sending the cookie back unchanged shows both values.
        Assert.Contains("こんにちは<br>世界のみなさん", Body(Http("GET /webapp3.shtml HTTP/1.1" & vbCrLf & "Cookie: " & cookie)))
    End Sub

    <Fact>
    Public Sub TagOfAnUnknownNameGivesNothing()
        ' The unknown tag disappears while the Shift_JIS text around it stays.
        File.WriteAllText(Path.Combine(WebFolder, "unknown.shtml"), "前<% webapp9 %>後", SJIS)
        Assert.Equal("前後", Body(Http("GET /unknown.shtml HTTP/1.1")))
    End Sub
End Class
