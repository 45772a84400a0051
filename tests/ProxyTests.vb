''' <summary>Requests sent through the proxy that SetProxy names, a loopback server standing as it.</summary>
Public Class ProxyTests
    <Fact>
    Public Sub ProxiedRequestGoesToTheProxyWithTheAbsoluteUrlAndCredentials()
        Dim proxy As New LoopbackServer
        proxy.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("ok"))
        proxy.Reply("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & vbCrLf, Text.Encoding.ASCII.GetBytes("ok"))
        Dim client As New HttpTcpClient
        ' Port 1 of the target appears only in the request line, because the connection goes to
        ' the proxy, which must receive the absolute URL and Basic credentials for user:pass.
        client.SetProxy("127.0.0.1", New Uri(proxy.Url).Port, "user", "pass")
        Dim task As New HttpTask With {.TaskKey = "client", .Method = "POST", .URL = "http://127.0.0.1:1/form", .Postdata = "a=1"}
        Assert.Equal("ok", Assert.Single(LoopbackServer.RunTask(client, task)).Html)
        Dim request = proxy.NextRequest()
        Assert.StartsWith("POST http://127.0.0.1:1/form HTTP/1.1" & vbCrLf, request)
        Assert.Contains(vbCrLf & "Proxy-Authorization:Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("user:pass")) & vbCrLf, request)

        ' A task with ProxyIsOpen and its own user name and password is expected to send those
        ' credentials in place of the client's.
        Dim own As New HttpTask With {.TaskKey = "own", .URL = "http://127.0.0.1:1/", .Method = "POST", .ProxyIsOpen = True, .ProxyUserName = "tuser", .ProxyPwd = "tpass"}
        Assert.Single(LoopbackServer.RunTask(client, own))
        Assert.Contains(vbCrLf & "Proxy-Authorization:Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("tuser:tpass")) & vbCrLf, proxy.NextRequest())
    End Sub
End Class
