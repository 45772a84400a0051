''' <summary>GET tasks and GetPage, through the XMLHTTP stand-in, against a loopback server.</summary>
Public Class GetTaskTests
    <Fact>
    Public Sub GetTaskHandsTheServedBodyToItsHandler()
        Dim server As New LoopbackServer
        server.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 5" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("hello"))
        Dim handler As New HttpTaskHandler
        ' The handler passed in is kept so that its IsBusy can be read after the single reply, and
        ' the task sets no Method, so it runs as the default GET.
        Dim results = LoopbackServer.RunTask(New HttpTcpClient, New HttpTask With {.TaskKey = "get", .URL = server.Url & "/page"}, 1, handler)
        Assert.Equal("hello", Assert.Single(results).Html)
        Assert.False(handler.IsBusy)
        Assert.StartsWith("GET /page ", server.NextRequest())
    End Sub

    <Fact>
    Public Sub GetPageReturnsTheBodyWhateverTheStatus()
        Dim server As New LoopbackServer
        server.Reply("HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 7" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("missing"))
        ' The 404 reply's body is still expected back as the page text.
        Assert.Equal("missing", New HttpTcpClient().GetPage(server.Url & "/gone"))
    End Sub
End Class
