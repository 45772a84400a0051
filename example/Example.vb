''' <summary>
''' Example.exe METHOD URL [POSTDATA]: runs one HttpTask and prints each reply, then the cookies
''' that the client holds for the URL's host.
''' </summary>
Module Example
    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe METHOD URL [POSTDATA]")
            Return
        End If
        Dim client As New HttpTcpClient
        Dim replied As New Threading.AutoResetEvent(False)
        Dim handler As New HttpTaskHandler With {.TaskKey = "example"}
        handler.TaskCompleteEvent = Sub(result As HttpResult)
                                        Console.WriteLine(result.HeaderText)
                                        Console.WriteLine(result.Html)
                                        replied.Set()
                                    End Sub
        client.AddHttpTask(handler)
        Dim task As New HttpTask With {.TaskKey = "example", .Method = args(0).ToUpper, .URL = args(1)}
        If args.Length > 2 Then task.Postdata = args(2)
        client.RunTask(task)
        replied.WaitOne(task.Timeout + 5000)
        Console.WriteLine("Cookie: " & client.GetCookieString(task.URI.Host))
    End Sub
End Module
