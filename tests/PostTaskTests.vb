''' <summary>Tasks sent over raw TCP through HttpTcpClient.RunTask against a loopback server.</summary>
Public Class PostTaskTests
    ''' <summary>
    ''' Every POST test shares the key "post" and a seven-byte body, which the first test expects as
    ''' Content-Length.
    ''' </summary>
    Private Shared Function NewPost(ByVal url As String) As HttpTask
        Return New HttpTask With {.TaskKey = "post", .Method = "POST", .URL = url, .Postdata = "a=1&b=2"}
    End Function

    <Fact>
    Public Sub PostSendsOneHostLineAndAllHeadersBeforeItsBody()
        Dim server As New LoopbackServer
        server.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("ok"))
        Dim task = NewPost(server.Url & "/form")
        ' The task's own ab=1234 must win over the client's stored ab=0000, and the Cookie line is
        ' expected last in the header block.
        task.Cookie = "ab=1234; cd=5678"
        task.Header.Add("X-Test", "yes")
        Dim client As New HttpTcpClient
        client.AddCookie("ab", "0000")
        Assert.Equal("ok", Assert.Single(LoopbackServer.RunTask(client, task)).Html)
        ' Splitting at the first blank line separates the header block from the body, so the last
        ' assert sees exactly the posted data.
        Dim request = server.NextRequest().Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
        Assert.StartsWith("POST /form HTTP/1.1" & vbCrLf, request(0))
        ' Exactly one Host line is expected, carrying the port as URI.Authority does, and the
        ' custom header is written as name:value with no space.
        Assert.Single(Text.RegularExpressions.Regex.Matches(request(0), "^Host:", Text.RegularExpressions.RegexOptions.Multiline))
        Assert.Contains(vbCrLf & "Host: " & task.URI.Authority & vbCrLf, request(0))
        Assert.Contains(vbCrLf & "Content-Length:7" & vbCrLf, request(0))
        Assert.Contains(vbCrLf & "X-Test:yes" & vbCrLf, request(0))
        Assert.EndsWith(vbCrLf & "Cookie: ab=1234; cd=5678", request(0))
        Assert.Equal("a=1&b=2", request(1))
    End Sub

    <Fact>
    Public Sub ReplyWrittenInPartsArrivesWholeAndItsCookiesAreStored()
        Dim server As New LoopbackServer
        ' The server writes this body 200 ms after the header, so it arrives only after the client
        ' has already received the header, yet all 3200 bytes are expected in Html.
        Dim body As New String("x"c, 3200)
        server.Reply("HTTP/1.1 200 OK" & vbCrLf & "Set-Cookie: sid=abc123; expires=Wed, 01 Jan 2031 00:00:00 GMT; path=/" & vbCrLf & "Set-Cookie: lang=en" & vbCrLf & "Content-Length: 3200" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes(body))
        Dim client As New HttpTcpClient
        Dim result = Assert.Single(LoopbackServer.RunTask(client, NewPost(server.Url & "/")))
        Assert.Equal(body, result.Html)
        ' Only the name=value pairs reach result.Cookie and the expires and path attributes do
        ' not, yet the stored sid cookie keeps path /.
        Assert.Equal("sid=abc123; lang=en", result.Cookie)
        Assert.Equal("/", client.ReadAllCookie("sid").Path)
    End Sub

    <Fact>
    Public Sub GzipBodyIsDecoded()
        Dim server As New LoopbackServer
        ' The page is 18,892 characters, and writing page.Length bytes of its UTF-8 form covers it
        ' all only because every character is ASCII.
        Dim page = String.Join(",", Enumerable.Range(1, 4000))
        Dim zipped As New IO.MemoryStream
        Using gzip As New IO.Compression.GZipStream(zipped, IO.Compression.CompressionMode.Compress)
            gzip.Write(Text.Encoding.UTF8.GetBytes(page), 0, page.Length)
        End Using
        ' ToArray is read after the Using block because disposing the GZipStream flushes the gzip
        ' trailer into zipped, and a MemoryStream still gives ToArray once closed.
        Dim body = zipped.ToArray
        server.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Encoding: gzip" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf, body)
        Assert.Equal(page, Assert.Single(LoopbackServer.RunTask(New HttpTcpClient, NewPost(server.Url & "/"))).Html)
    End Sub

    <Fact>
    Public Sub RedirectIsFollowedAsAGetWithReferer()
        Dim server As New LoopbackServer
        ' The replies are queued in order: the 302 serves the first connection and the page serves
        ' the follow-up one.
        server.Reply("HTTP/1.1 302 Found" & vbCrLf & "Location: " & server.Url & "/target" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
        server.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 4" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("done"))
        Dim task = NewPost(server.Url & "/form")
        task.Allowautoredirect = True
        ' Both replies reach the handler, the redirect's first, so RunTask waits for two.
        Dim results = LoopbackServer.RunTask(New HttpTcpClient, task, 2)
        Assert.Equal(2, results.Count)
        Assert.Equal("done", results(1).Html)
        Assert.StartsWith("POST /form ", server.NextRequest())
        Dim redirected = server.NextRequest()
        ' The POST turns into a GET with no body, so the request ends at the blank line, and
        ' Referer names the original URL.
        Assert.StartsWith("GET /target HTTP/1.1" & vbCrLf, redirected)
        Assert.Contains(vbCrLf & "Referer: " & server.Url & "/form" & vbCrLf, redirected)
        Assert.EndsWith(vbCrLf & vbCrLf, redirected)
    End Sub

    <Fact>
    Public Sub HandlerStaysBusyUntilTheLastThreadReplies()
        Dim server As New LoopbackServer
        server.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("ok"))
        server.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("ok"))
        Dim task = NewPost(server.Url & "/")
        ' Each of the two threads makes one request, and the handler records IsBusy at each reply,
        ' expecting it true after the first and false after the last.
        task.ThreadRunCount = 2
        Dim client As New HttpTcpClient
        Dim handler As New HttpTaskHandler With {.TaskKey = task.TaskKey}
        Dim busy As New Concurrent.BlockingCollection(Of Boolean)
        handler.TaskCompleteEvent = Sub(r) busy.Add(handler.IsBusy)
        client.AddHttpTask(handler)
        client.RunTask(task)
        Dim first, last As Boolean
        Assert.True(busy.TryTake(first, 10000) AndAlso busy.TryTake(last, 10000))
        Assert.True(first)
        Assert.False(last)
    End Sub

    <Fact>
    Public Sub ClosedPortBringsTheFailureTextToTheHandler()
        ' Starting and then stopping a listener yields a loopback port with nothing listening, so
        ' the connection is refused.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim result = Assert.Single(LoopbackServer.RunTask(New HttpTcpClient, NewPost("http://127.0.0.1:" & port & "/")))
        ' The failure is expected as text in Html, handed to the handler as an ordinary result.
        Assert.Contains("连接失败", result.Html)
    End Sub
End Class
