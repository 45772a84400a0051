Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions


''' <summary>HTTP连接类</summary>
Friend Class TcpTask
    Implements IDisposable


    ''' <summary>
    ''' Sends a prepared request over a raw TCP socket and collects the reply through a chain of
    ''' asynchronous connect, send and receive callbacks, while StartTask blocks on a manual reset
    ''' event. StartTask begins the connect and then waits up to the task timeout. Every callback
    ''' path ends by setting the event, either once the reply is complete or on any failure. Receive
    ''' progress is kept in the three length properties, and the results are written directly into
    ''' HttpResult. After the wait, the socket is closed, the delegate is invoked before StartTask
    ''' returns and the object disposes itself, so each instance runs one task only.
    ''' </summary>
    Private disposed As Boolean = False
    ''' <summary>
    ''' Set by waitDoneStop from whichever callback finishes or fails, and reset by StartTask just
    ''' before it connects.
    ''' </summary>
    Private waitDone As New ManualResetEvent(False)


    ''' <summary>
    ''' A second call returns early because of the disposed flag, and any exception raised during
    ''' cleanup is swallowed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try
            If (Me.disposed = True) Then
                Exit Sub
            End If

            If disposing Then
                SendHeaderByte = Nothing
                SendPostDataByte = Nothing
                waitDone.Dispose()
            End If

            disposed = True
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Invoked on StartTask's thread, so the reply is parsed before StartTask returns.
    ''' </summary>
    Public Delegate Sub OnResponseReturnDelegate(ByRef _Result As HttpResult, ByVal _ResponseText As String)
    Public Property SendHeaderByte As Byte()
    Public Property SendPostDataByte As Byte()
    Public Property HttpResult As HttpResult
    ''' <summary>
    ''' A value of -1 means no Content-Length has been parsed yet, and a ReceiveTotalLength of -1
    ''' means reading continues until the server sends zero bytes.
    ''' </summary>
    Private Property ReceiveContentLength As Integer
    Private Property ReceiveTotalLength As Integer
    Private Property ReceiveLength As Integer
    Public Property Encode As Text.Encoding
    ''' <summary>When set, the connection goes to this HTTP proxy instead of the URL's host.</summary>
    Public Property ProxyIP As String
    Public Property ProxyPort As Integer
    Public OnResponseReturnEx As OnResponseReturnDelegate


    Public Sub New()
        ReceiveContentLength = -1
        ReceiveTotalLength = -1
        ReceiveLength = 0
        SendHeaderByte = Nothing
        SendPostDataByte = Nothing
    End Sub


    ''' <summary>
    ''' HttpResult with its HttpTaskSource.URI, Encode and SendHeaderByte must all be set before
    ''' this is called.
    ''' </summary>
    Public Sub StartTask()
        Try
            Using client As New TcpClient

                With Me.HttpResult.HttpTaskSource.URI
                    client.ReceiveTimeout = Me.HttpResult.HttpTaskSource.ReadWriteTimeout
                    client.SendTimeout = Me.HttpResult.HttpTaskSource.Timeout
                    Me.HttpResult.Html = "正在尝试连接…… "
                    waitDone.Reset()
                    client.BeginConnect(If(String.IsNullOrEmpty(ProxyIP), .Host, ProxyIP), If(String.IsNullOrEmpty(ProxyIP), .Port, ProxyPort), New AsyncCallback(AddressOf ConnectCallback), client)
                    ' If the timeout elapses first, the client is closed anyway, and Html keeps
                    ' whatever text the callbacks had written by then.
                    waitDone.WaitOne(Me.HttpResult.HttpTaskSource.Timeout, True)
                    client.Close()
                    ' Runs on failed connects as well, and in that case Html holds the failure
                    ' message.
                    If IsNothing(Me.OnResponseReturnEx) = False Then Call Me.OnResponseReturnEx.Invoke(Me.HttpResult, Me.HttpResult.Html)
                End With

            End Using
        Catch ex As Exception
            Me.HttpResult.Html = "建立连接失败：" & ex.Message & vbCrLf
            If IsNothing(Me.OnResponseReturnEx) = False Then Call Me.OnResponseReturnEx.Invoke(Me.HttpResult, Me.HttpResult.Html)
        End Try
        ' Runs after both the success and the failure paths, so StartTask cannot be repeated on
        ' the same instance.
        Me.Dispose()
    End Sub
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try
            Dim client As TcpClient = ar.AsyncState
            ' Only a connected client goes on to send the header bytes; otherwise Html is replaced
            ' with a failure message.
            If (Not IsNothing(client.Client) AndAlso client.Connected) Then
                client.EndConnect(ar)
                Send(client, SendHeaderByte)
            Else
                Me.HttpResult.Html = "连接失败：未能建立连接、检查服务器或防火墙设置" & vbCrLf
                waitDoneStop()
            End If

        Catch Ex As Exception
            waitDoneStop()
        End Try
    End Sub
    Private Sub waitDoneStop()
        Try
            waitDone.Set()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Send(ByVal client As TcpClient, ByVal byteData As Byte())
        Try
            client.Client.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, New AsyncCallback(AddressOf SendCallback), client)
        Catch ex As Exception
            Me.HttpResult.Html = Me.HttpResult.Html & "发送请求失败：" & ex.Message & vbCrLf
            waitDoneStop()
        End Try
    End Sub
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        Try
            Dim client As TcpClient = ar.AsyncState
            client.Client.EndSend(ar)
            Receive(client)
        Catch ex As Exception
            Me.HttpResult.Html = Me.HttpResult.Html & "发送请求失败：" & ex.Message & vbCrLf
            waitDoneStop()
        End Try
    End Sub
    Private Sub Receive(ByVal client As TcpClient)
        Try
            Dim state As New StateObject()
            state.workSocket = client
            ' Each read fills at most 512 bytes of the state buffer, and ReceiveCallback appends
            ' those bytes to the state stream.
            client.Client.BeginReceive(state.buffer, 0, state.buffer.Length, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)
        Catch ex As Exception
            Me.HttpResult.Html = Me.HttpResult.Html & "接受返回信息失败：" & ex.Message & vbCrLf
            waitDoneStop()
        End Try
    End Sub
    Private Class StateObject
        Public workSocket As TcpClient = Nothing
        Public buffer As Byte() = New Byte(512 - 1) {}
        Public stream As New System.IO.MemoryStream
        Public Property workTcpClient As TcpClient
    End Class
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim state As StateObject = ar.AsyncState
        Dim client As TcpClient = state.workSocket
        Dim bytesReceive As Integer
        Try
            bytesReceive = client.Client.EndReceive(ar)

            If bytesReceive > 0 Then
                ReceiveLength = ReceiveLength + bytesReceive
                state.stream.Write(state.buffer, 0, bytesReceive)
            End If

            ' Html is rebuilt from every byte received so far, so the header search below always
            ' sees the whole reply.
            Me.HttpResult.ResultByte = state.stream.ToArray
            Me.HttpResult.Html = New String(Me.Encode.GetChars(state.stream.ToArray))

            ' The total is known once the header's blank line has arrived.
            Dim headerEnd As Integer = Me.HttpResult.Html.IndexOf(vbCrLf & vbCrLf)
            If ReceiveContentLength = -1 AndAlso headerEnd >= 0 Then
                Dim m As Match = Regex.Match(Me.HttpResult.Html, "Content-Length:([^\r|^\n]*)")
                If m.Success = True Then
                    If m.Groups("1").Value = "" Then
                        ' When the captured text after the colon is empty, only the digits from
                        ' the matched header line are used.
                        ReceiveContentLength = Regex.Match(m.Value, "\d+").Value
                    Else
                        ReceiveContentLength = m.Groups("1").Value
                    End If
                    ' A zero or negative length falls back to the number of bytes received in this
                    ' read.
                    If ReceiveContentLength <= 0 Then
                        ReceiveContentLength = bytesReceive
                    End If

                    ' For example, a 200-byte header (with its blank line) and "Content-Length: 1000"
                    ' give a total of 1200, and reading continues until ReceiveLength reaches it.
                    ReceiveTotalLength = (Me.Encode.GetBytes(Me.HttpResult.Html.Substring(0, headerEnd + 4)).Length + ReceiveContentLength)
                End If
            End If


            ' Reading continues while data is still arriving and either no total is known or fewer
            ' bytes have been counted than the total.
            If bytesReceive > 0 AndAlso (ReceiveTotalLength = -1 OrElse ReceiveLength < ReceiveTotalLength) Then
                client.Client.BeginReceive(state.buffer, 0, state.buffer.Length, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)
            Else
                Me.HttpResult.ResultByte = state.stream.ToArray
                Me.HttpResult.Html = Me.Encode.GetString(state.stream.ToArray)
                state.stream.Close()
                state.stream.Dispose()
                waitDoneStop()
            End If
        Catch ex As Exception
            ' On failure, ResultByte keeps the bytes received so far and the error text is
            ' appended to Html.
            state.stream.Close()
            state.stream.Dispose()
            Me.HttpResult.Html = Me.HttpResult.Html & "接受返回信息失败：" & ex.Message & vbCrLf
            waitDoneStop()
        End Try
    End Sub
End Class
