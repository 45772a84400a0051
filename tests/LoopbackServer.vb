''' <summary>
''' A test server on 127.0.0.1 at a free port: for each reply queued with Reply it accepts one
''' connection, records the raw request (header and Content-Length body), writes the reply's
''' header and then, a moment later, its body, and closes.
''' </summary>
Public Class LoopbackServer
    Private ReadOnly _Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _Replies As New Concurrent.BlockingCollection(Of Byte()())
    Private ReadOnly _Requests As New Concurrent.BlockingCollection(Of String)

    Public Sub New()
        _Listener.Start()
        Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
        th.Start()
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & CType(_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Reply(ByVal header As String, Optional ByVal body As Byte() = Nothing)
        _Replies.Add({Text.Encoding.ASCII.GetBytes(header), If(body, New Byte() {})})
    End Sub

    ''' <summary>The next request received, or Nothing when none comes within five seconds.</summary>
    Public Function NextRequest() As String
        Dim request As String = Nothing
        _Requests.TryTake(request, 5000)
        Return request
    End Function

    Private Sub Serve()
        For Each parts In _Replies.GetConsumingEnumerable()
            Using client = _Listener.AcceptTcpClient(), stream = client.GetStream()
                Dim received As New List(Of Byte)
                Dim buffer(4095) As Byte
                Dim request As String = ""
                Do
                    Dim count = stream.Read(buffer, 0, buffer.Length)
                    If count = 0 Then Exit Do
                    received.AddRange(buffer.Take(count))
                    request = Text.Encoding.ASCII.GetString(received.ToArray)
                    Dim headerEnd = request.IndexOf(vbCrLf & vbCrLf)
                    If headerEnd < 0 Then Continue Do
                    Dim length = Text.RegularExpressions.Regex.Match(request.Substring(0, headerEnd), "(?im)^Content-Length:\s*(\d+)").Groups(1).Value
                    If received.Count >= headerEnd + 4 + If(length = "", 0, CInt(length)) Then Exit Do
                Loop
                _Requests.Add(request)
                stream.Write(parts(0), 0, parts(0).Length)
                Thread.Sleep(200)
                stream.Write(parts(1), 0, parts(1).Length)
            End Using
        Next
    End Sub

    ''' <summary>Registers the handler (a new one if none is given) under the task's key, runs the
    ''' task and returns the first replies that reach TaskCompleteEvent within ten seconds.</summary>
    Public Shared Function RunTask(ByVal client As HttpTcpClient, ByVal task As HttpTask, Optional ByVal replies As Integer = 1, Optional ByVal handler As HttpTaskHandler = Nothing) As List(Of HttpResult)
        Dim results As New Concurrent.BlockingCollection(Of HttpResult)
        handler = If(handler, New HttpTaskHandler)
        handler.TaskKey = task.TaskKey
        handler.TaskCompleteEvent = Sub(r) results.Add(r)
        client.AddHttpTask(handler)
        client.RunTask(task)
        Dim list As New List(Of HttpResult)
        Dim result As HttpResult = Nothing
        While list.Count < replies AndAlso results.TryTake(result, 10000)
            list.Add(result)
        End While
        Return list
    End Function
End Class
