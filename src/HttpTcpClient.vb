Imports System.Threading
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Net

Public Class HttpTcpClient
    ''' <summary>
    ''' The cookie store is keyed by cookie name only, so a cookie set by one host replaces a
    ''' same-named cookie from another host; the Cookie's Domain is what GetCookieString and
    ''' CookieMatchesHost filter on.
    ''' </summary>
    Private _CookiesList As New Dictionary(Of String, Cookie)
    ''' <summary>
    ''' Handlers are keyed by TaskKey; RunTask runs only tasks whose key is registered here, and
    ''' every completion looks its handler up by the same key.
    ''' </summary>
    Private _HttpTaskHandles As New Dictionary(Of String, HttpTaskHandler)
    ''' <summary>
    ''' Default encoding for request text, post data and response bodies; a task's own Encoding is
    ''' applied only to the TcpTask, while header building and body decoding here use this property.
    ''' </summary>
    Public Property Encode As Encoding = Encoding.UTF8
    Sub New()
    End Sub
    ''' <summary>
    ''' Client-wide proxy flag set by SetProxy; a task with ProxyIsOpen overrides it and the
    ''' credentials for that one request inside GetHeaderBytes.
    ''' </summary>
    Private isProxy As Boolean = False
    Private proxy_ip As String
    Private proxy_port As Integer
    Private proxy_user As String
    Private proxy_pass As String

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException if a handler with the same TaskKey is already
    ''' registered.
    ''' </summary>
    Public Sub AddHttpTask(ByRef _HttpTask As HttpTaskHandler)
        _HttpTaskHandles.Add(_HttpTask.TaskKey, _HttpTask)
    End Sub
    ''' <summary>
    ''' Marks the task's handler busy and starts ThreadRunCount threads that each run AcceptConnect;
    ''' a task with an unregistered key is ignored, and any exception here is swallowed.
    ''' </summary>
    Public Sub RunTask(ByVal _HttpTask As HttpTask)
        Try
            If _HttpTaskHandles.ContainsKey(_HttpTask.TaskKey) Then
                _HttpTaskHandles(_HttpTask.TaskKey).IsBusy = True

                ' Every thread receives the same HttpTask instance; ReplyCount counts the
                ' threads' replies, and the one that reaches ThreadRunCount clears IsBusy. With a
                ' count of 0 the loop never runs and IsBusy stays True.
                _HttpTask.ReplyCount = 0
                For index = 1 To _HttpTask.ThreadRunCount
                    Dim t As New ParameterizedThreadStart(Sub(ByVal state As Object)
                                                              AcceptConnect(CType(state, HttpTask))
                                                          End Sub)

                    Dim th As New Thread(t)
                    th.Start(_HttpTask)
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread: a GET is fetched synchronously through GetPage, while other methods
    ''' go through the raw TCP path and then follow Location redirects while Allowautoredirect is
    ''' set.
    ''' </summary>
    Private Sub AcceptConnect(ByVal _HttpTask As HttpTask)
        Dim _Result As New HttpResult
        _Result.HttpTaskSource = _HttpTask
        _Result.Tag = _HttpTask.Tag
        _Result.HeaderText = String.Empty
        _Result.Html = String.Empty
        _Result.Cookie = String.Empty

        If IsNothing(_HttpTask) Then
            _HttpTaskHandles(_HttpTask.TaskKey).IsBusy = False
            _Result.Html = "_HttpTask NULL"
            Return
        End If

        If String.IsNullOrEmpty(_HttpTask.URL) Then
            _HttpTaskHandles(_HttpTask.TaskKey).IsBusy = False
            _Result.Html = "_NULL"
            Return
        End If

        ' The With block works directly on the shared HttpTask, so the redirect changes below are
        ' visible to every thread holding the same task.
        With _HttpTask
            Try
                If .Method = "GET" Then

                    _Result.Html = GetPage(.URL)
                    If IsNothing(_Result.Html) Then
                        _Result.Html = "NULL"
                    End If
                    If Interlocked.Increment(.ReplyCount) = .ThreadRunCount Then _HttpTaskHandles(_HttpTask.TaskKey).IsBusy = False
                    If Not IsNothing(_HttpTaskHandles(_HttpTask.TaskKey).TaskCompleteEvent) Then _HttpTaskHandles(_HttpTask.TaskKey).TaskCompleteEvent.Invoke(_Result)
                Else

                    SocketSendReceiveSok(_Result)
                    Do While .Allowautoredirect
                        Dim urls As String = Regex.Match(_Result.HeaderText, "(?<=Location:[ ]+)[^\s]*\s", RegexOptions.IgnoreCase).Value
                        If urls <> "" Then

                            ' Cleared so the Location from the previous response is not matched
                            ' again on the next pass; a response without Location then ends the
                            ' loop.
                            _Result.HeaderText = ""

                            ' Each redirect is sent as a GET with the previous URL as Referer.
                            .Method = "GET"
                            .Referer = .URL
                            .URL = urls

                            SocketSendReceiveSok(_Result)
                        Else
                            Exit Do
                        End If

                    Loop
                End If
            Catch ex As Exception
                ' On any failure the exception text is delivered to TaskCompleteEvent as the Html
                ' of the result.
                _Result.Html = "_HttpTask.Request Bug " & ex.Message
                If Interlocked.Increment(.ReplyCount) = .ThreadRunCount Then _HttpTaskHandles(_HttpTask.TaskKey).IsBusy = False
                If Not IsNothing(_HttpTaskHandles(_HttpTask.TaskKey).TaskCompleteEvent) Then _HttpTaskHandles(_HttpTask.TaskKey).TaskCompleteEvent.Invoke(_Result)
            End Try
        End With

    End Sub

    ''' <summary>
    ''' Packs one request into a TcpTask: header bytes from GetHeaderBytes, post data encoded with
    ''' this client's Encode, the shared HttpResult, and OnResponseReturn as the callback that
    ''' receives the response.
    ''' </summary>
    Private Sub SocketSendReceiveSok(ByRef _Result As HttpResult)
        '描述:建立一次新的http请求

        Dim _TcpTask As New TcpTask
        With _TcpTask
            If Not IsNothing(_Result.HttpTaskSource.Encoding) Then
                .Encode = _Result.HttpTaskSource.Encoding
            Else
                .Encode = Encode
            End If
            SyncLock _CookiesList
                .SendHeaderByte = GetHeaderBytes(_Result.HttpTaskSource)
            End SyncLock
            If IsProxied(_Result.HttpTaskSource) Then
                .ProxyIP = proxy_ip
                .ProxyPort = proxy_port
            End If
            If Not String.IsNullOrEmpty(_Result.HttpTaskSource.Postdata) Then
                .SendPostDataByte = Encode.GetBytes(_Result.HttpTaskSource.Postdata)
            End If

            .HttpResult = _Result
            .OnResponseReturnEx = AddressOf OnResponseReturn
            .StartTask()

        End With
    End Sub




    ''' <summary>
    ''' Splits the raw response into header text and body bytes, records Set-Cookie values, unzips a
    ''' gzip body, clears the handler's busy flag at the task's last reply and raises TaskCompleteEvent.
    ''' </summary>
    Public Sub OnResponseReturn(ByRef _Result As HttpResult, _ResponseText As String)
        Try
            Dim _ResultByte As Byte() = _Result.ResultByte
            ' Without raw bytes, the text is re-encoded with Encode so the header byte offset
            ' below can still be applied.
            If IsNothing(_ResultByte) Then _ResultByte = Encode.GetBytes(_ResponseText)
            Dim GetbodyText As Byte() = Nothing
            Dim _startIndex, _ReceiveContentLength As Integer

            Dim _httptask As HttpTask = _Result.HttpTaskSource
            ' The lazy pattern stops at the first blank line, so the match is the whole header
            ' block including its closing CRLF CRLF.
            Dim HeaderMatched As Match = Regex.Match(_ResponseText, "(.|\n)*?\r\n\r\n")

            If HeaderMatched.Success Then
                ' The body offset is the header's byte length under Encode; for an ASCII header it
                ' equals the character count.
                _startIndex = Encode.GetBytes(HeaderMatched.Value).Length
                '截取返回内容
                _Result.HeaderText = HeaderMatched.Value
                '多少长度内容,最大不超过500k,
                _ReceiveContentLength = IIf(HeaderMatched.Groups("Length").Value <> "", "500000" & HeaderMatched.Groups("Length").Value, 500000)
                '没有长度的
                If _ReceiveContentLength > _ResultByte.Length - _startIndex Then
                    ' Example: 1200 received bytes with a 200-byte header give a 1000-byte body
                    ' copied from offset 200, and _ReceiveContentLength becomes 1000.
                    GetbodyText = New Byte(_ResultByte.Length - _startIndex - 1) {}
                    _ReceiveContentLength = GetbodyText.Length
                    Array.Copy(_ResultByte, _startIndex, GetbodyText, 0, GetbodyText.Length)
                Else
                    ' Reached only when at least 500000 body bytes follow the header; exactly
                    ' 500000 are copied.
                    GetbodyText = New Byte(_ReceiveContentLength - 1) {}
                    Array.Copy(_ResultByte, _startIndex, GetbodyText, 0, _ReceiveContentLength)
                End If
                _Result.ResultByte = GetbodyText
                _Result.Html = Encode.GetString(GetbodyText)
            Else
                ' With no blank line found, the body is left untouched and GetbodyText stays
                ' Nothing, so the gzip step below is skipped.
                _Result.HeaderText = "未获得返回"
            End If

            ' Cookies are stored with the request's host as their domain; when no header was
            ' found, the marker text contains no Set-Cookie and nothing is stored.
            SyncLock _CookiesList
                RefreshCookieList(_Result.HeaderText, _httptask.URI.Host)
                _Result.Cookie = GetCookieString(_httptask.URI.Host)
            End SyncLock
            ' The header test is case-sensitive and needs exactly one space after the colon; an
            ' empty body is never unzipped.
            If Not IsNothing(_Result.HeaderText) AndAlso _Result.HeaderText <> "" AndAlso Regex.Match(_Result.HeaderText, "(?<=Content-Encoding: )gzip").Success AndAlso Not IsNothing(GetbodyText) AndAlso GetbodyText.Length > 0 Then
                Dim _sm As New MemoryStream(GetbodyText)
                Try

                    ' Disposing the GZipStream at the end of the Using also closes the compressed
                    ' MemoryStream it wraps; _sm is reassigned to a new output stream first.
                    Using compressedzipStream As New GZipStream(_sm, CompressionMode.Decompress)
                        _sm = New MemoryStream()
                        Dim bufferSize As Integer = 512
                        Dim tempBytes As Byte() = New Byte(bufferSize - 1) {}
                        ' Reads in 512-byte chunks until a zero-length read.
                        While True
                            Dim bytesRead As Integer = compressedzipStream.Read(tempBytes, 0, bufferSize)
                            If bytesRead = 0 Then
                                Exit While
                            End If
                            _sm.Write(tempBytes, 0, bytesRead)
                        End While
                        GetbodyText = _sm.ToArray
                        _Result.ResultByte = GetbodyText
                        _Result.Html = Encode.GetString(GetbodyText)
                    End Using
                Catch ex As Exception
                    ' On a decode failure the still-compressed text in Html is kept and the error
                    ' message is appended to it.
                    _Result.Html &= "_Result.Html gzip解码失败 " & ex.Message
                End Try
                _sm.Close()
                _sm.Dispose()
            End If

        Catch ex As Exception
            ' Any parsing failure is appended to HeaderText, and the handler below is still
            ' notified.
            _Result.HeaderText &= "Cookie读取失败 " & ex.Message
        End Try

        ' IsBusy is cleared only by the reply that brings ReplyCount to ThreadRunCount,
        ' while TaskCompleteEvent is raised for every response that arrives.
        If Interlocked.Increment(_Result.HttpTaskSource.ReplyCount) = _Result.HttpTaskSource.ThreadRunCount Then _HttpTaskHandles(_Result.HttpTaskSource.TaskKey).IsBusy = False
        If Not IsNothing(_HttpTaskHandles(_Result.HttpTaskSource.TaskKey).TaskCompleteEvent) Then _HttpTaskHandles(_Result.HttpTaskSource.TaskKey).TaskCompleteEvent.Invoke(_Result)
    End Sub

#Region "GetHeaderBytes生成报文头"
    ''' <summary>
    ''' Builds the whole request as one string—request line, headers, proxy authorization, custom
    ''' headers, Cookie line, then a POST's post data—and encodes it with Encode.
    ''' </summary>
    Private Function GetHeaderBytes(ByRef _HttpTask As HttpTask) As Byte()
        With _HttpTask
            Dim sb As New StringBuilder
            ' PathAndQuery keeps only the path and query, e.g. "POST /a?b=1 HTTP/1.1"; a proxy is
            ' sent the absolute URL.
            sb.AppendFormat("{0} {1} HTTP/1.1" & vbCrLf, .Method, If(IsProxied(_HttpTask), .URI.AbsoluteUri, .URI.PathAndQuery))
            sb.AppendFormat("ACCEPT: {0}" & vbCrLf, IIf(Not String.IsNullOrEmpty(.Accept), .Accept, "image/gif, image/x-xbitmap, image/jpeg, image/pjpeg, application/x-silverlight, application/x-shockwave-flash, application/x-silverlight-2-b2, application/x-silverlight-2, application/x-ms-application, application/vnd.ms-xpsdocument,\\applGet\\catation/xaml+xml, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, */*"))
            If Not String.IsNullOrEmpty(.Referer) Then
                sb.AppendFormat("Referer: {0}" & vbCrLf, .Referer)
            End If

            sb.AppendFormat("Accept-Language: {0}" & vbCrLf, "zh-cn")
            sb.AppendFormat("User-Agent: {0}" & vbCrLf, IIf(Not String.IsNullOrEmpty(.UserAgent), .UserAgent, "Mozilla/5.0 (Windows NT 6.1; rv:27.0) Gecko/20100101 Firefox/27.0"))
            ' Method must not be Nothing, and for a POST ContentType must not be Nothing either,
            ' since ToUpper and ToLower are called on them.
            If .Method.ToUpper = "POST" AndAlso .ContentType.ToLower = "application/x-www-form-urlencoded" Then
                sb.AppendFormat("Content-Type: {0}" & vbCrLf, "application/x-www-form-urlencoded")
            Else
                sb.AppendFormat("Content-Type: {0}" & vbCrLf, .ContentType)
            End If
            sb.AppendFormat("Accept-Encoding: {0}" & vbCrLf, "gzip, deflate")
            sb.AppendFormat("Host: {0}", .URI.Host)
            If .URI.Port <> 80 Then
                sb.AppendFormat(":{0}", .URI.Port.ToString)
            End If
            sb.Append(vbCrLf)
            If .Method.ToUpper = "POST" AndAlso Not String.IsNullOrEmpty(.Postdata) Then
                sb.AppendFormat("Content-Length:{0}" & vbCrLf, Encode.GetBytes(.Postdata).Length.ToString)
            End If

            sb.AppendFormat("Connection:{0}" & vbCrLf, "Close")
            sb.AppendFormat("Cache-Control: {0}" & vbCrLf, "no-cache")
            ' Locals shadow the proxy fields so a task's own proxy credentials apply to this
            ' request only and leave the client-wide settings unchanged.
            Dim isProxy As Boolean = Me.isProxy
            Dim proxy_user As String = Me.proxy_user
            Dim proxy_pass As String = Me.proxy_pass
            If .ProxyIsOpen Then
                isProxy = True
                proxy_user = .ProxyUserName
                proxy_pass = .ProxyPwd
            End If
            ' The header is added only when proxying is on and both user and password are
            ' non-empty.
            If isProxy And proxy_user <> "" And proxy_pass <> "" Then
                ' Credentials are turned into bytes with code page 936 before Base64, as in "Basic
                ' " followed by the Base64 of "user:pass".
                Dim authentication As Byte() = Encoding.GetEncoding(936).GetBytes(proxy_user & ":" & proxy_pass)
                sb.AppendFormat("Proxy-Connection:{0}" & vbCrLf, "Keep-Alive")
                sb.AppendFormat("Proxy-Authorization:{0}" & vbCrLf, "Basic " & Convert.ToBase64String(authentication))
            End If
            ' A custom header whose "key:" line already exists in the builder replaces that line;
            ' otherwise it is appended. The key is used unescaped as a case-sensitive regex.
            If .Header.Count > 0 Then
                For Each _key As String In .Header.AllKeys
                    Dim _matchvalue = Regex.Match(sb.ToString, _key & ":[^\r\n]+").Value
                    If String.IsNullOrEmpty(_matchvalue) Then
                        sb.AppendFormat("{0}:{1}" & vbCrLf, _key, .Header(_key))
                        Continue For
                    End If
                    sb.Replace(_matchvalue, String.Format("{0}:{1}", _key, .Header(_key)))
                Next
                '构建需要添加的cooie=
            End If

            ' Stored cookies that match this host come first; cookies given on the task are then
            ' merged in.
            Dim _CookieString As String = GetCookieString(_HttpTask.URI.Host)

            '处理需要添加的cookie
            If Not String.IsNullOrEmpty(.Cookie) Then
                ' A pair is matched only when its name has at least two and its value at least
                ' four characters other than whitespace and semicolons.
                Dim _tmpmatch As Match = Regex.Match(.Cookie, "(?<Key>[^\s;=]{2,})=(?<value>[^\s;]{4,})[\;]{0,1}")
                While _tmpmatch.Success
                    Dim tmpkeyname = _tmpmatch.Groups("Key").Value
                    Dim tmpvalue = _tmpmatch.Groups("value").Value
                    ' Unknown names are stored under the request host and appended; known names
                    ' whose domain matches the host are rewritten in the string and in the store;
                    ' known names for other hosts are sent without touching the store.
                    If Not _CookiesList.ContainsKey(tmpkeyname) Then
                        Dim _newcookie As New Cookie(tmpkeyname, tmpvalue)
                        If Not String.IsNullOrEmpty(_HttpTask.URI.Host) Then _newcookie.Domain = _HttpTask.URI.Host
                        _CookiesList.Add(tmpkeyname, _newcookie)
                        If _CookieString.Length > 0 Then _CookieString += "; "
                        _CookieString += String.Format("{0}={1}", tmpkeyname, tmpvalue)
                    ElseIf CookieMatchesHost(_CookiesList.Item(tmpkeyname), _HttpTask.URI.Host) Then
                        _CookieString = Regex.Replace(_CookieString, "(?<=^|\s)" & tmpkeyname.Replace("*", "\*") & "=[^;]+", String.Format("{0}={1}", tmpkeyname, tmpvalue))
                        _CookiesList.Item(tmpkeyname).Value = tmpvalue
                    Else
                        If _CookieString.Length > 0 Then _CookieString += "; "
                        _CookieString += String.Format("{0}={1}", tmpkeyname, tmpvalue)
                    End If
                    _tmpmatch = _tmpmatch.NextMatch
                End While
            End If
            If Not String.IsNullOrEmpty(_CookieString) Then
                sb.AppendFormat("Cookie: {0}" & vbCrLf, _CookieString)
            End If
            ' The blank line that ends the header, before the post data.
            sb.Append(vbCrLf)
            If .Method.ToUpper = "POST" AndAlso Not String.IsNullOrEmpty(.Postdata) Then sb.Append(.Postdata)
            Return Encode.GetBytes(sb.ToString)
        End With
    End Function
#End Region

#Region "cookies"

    ''' <summary>
    ''' Without a host the cookies get no Domain, and CookieMatchesHost then sends them to every
    ''' host.
    ''' </summary>
    Private Sub RefreshCookieList(ByVal headerText As String)
        RefreshCookieList(headerText, "")
    End Sub

    Private Sub RefreshCookieList(ByVal headerText As String, ByVal HostAddress As String)
        '描述:截获所有的Cookies
        Dim Match As Match = Regex.Match(headerText, "(?<=Set-Cookie:[ ]).+", RegexOptions.IgnoreCase)
        While (Match.Success)
            ' The line's leading name=value pair and its path attribute, if any, are captured:
            ' "sid=abc; expires=...; path=/" gives Key sid, Value abc and path "/".
            Dim submatch = Regex.Match(Match.Value, "^(?<Key>[^=;\s]+)=(?<Value>[^;\r\n]+)(.*?;\s*path=(?<path>[^;\s]+))?", RegexOptions.IgnoreCase)

            While submatch.Success
                SaveOneCookie(submatch.Groups("Key").Value, submatch.Groups("Value").Value, submatch.Groups("path").Value, HostAddress)
                submatch = submatch.NextMatch
            End While
            Match = Match.NextMatch
        End While

    End Sub

    Public Sub SaveOneCookie(ByVal Keyname As String, ByVal value As String, ByVal path As String)
        SaveOneCookie(Keyname, value, path, "")
    End Sub

    ''' <summary>
    ''' Attribute names are never stored as cookies, and the value "deleted" is ignored, so an
    ''' existing cookie keeps its old value. An existing entry is updated in place, and its Domain
    ''' changes only when a host is given.
    ''' </summary>
    Private Sub SaveOneCookie(ByVal Keyname As String, ByVal value As String, ByVal path As String, ByVal HostAddress As String)
        Dim _cooktemp As Cookie
        Select Case Keyname.ToLower
            Case "path", "domain", "port", "commentUrl", "expires", "commentUrl"
                Return
        End Select
        If String.Equals(value, "deleted") Then Return
        If _CookiesList.ContainsKey(Keyname) Then
            '更新cookies
            _cooktemp = _CookiesList.Item(Keyname)
            _cooktemp.Name = Keyname
            _cooktemp.Value = value
            _cooktemp.Path = path
            If Not String.IsNullOrEmpty(HostAddress) Then _cooktemp.Domain = HostAddress
        Else
            _cooktemp = New Cookie
            _cooktemp.Name = Keyname
            _cooktemp.Value = value
            _cooktemp.Path = path
            If Not String.IsNullOrEmpty(HostAddress) Then _cooktemp.Domain = HostAddress
            _CookiesList.Add(Keyname, _cooktemp)
        End If

    End Sub

    Private Shared Function CookieMatchesHost(ByVal _cookie As Cookie, ByVal HostAddress As String) As Boolean
        If String.IsNullOrEmpty(_cookie.Domain) Then Return True
        If String.IsNullOrEmpty(HostAddress) Then Return False
        Dim _domain As String = _cookie.Domain.TrimStart("."c)
        Return String.Equals(HostAddress, _domain, StringComparison.OrdinalIgnoreCase) OrElse HostAddress.EndsWith("." & _domain, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Sub ClearCookies()
        _CookiesList.Clear()
    End Sub

    ''' <summary>
    ''' Joins name=value pairs with "; " in dictionary enumeration order, skipping attribute names,
    ''' "deleted" values and cookies whose domain does not match the host.
    ''' </summary>
    Public Function GetCookieString(ByVal HostAddress As String) As String
        Dim _str As String = ""

        For Each _value As Cookie In _CookiesList.Values

            Select Case _value.Name.ToLower
                Case "path", "domain", "port", "commentUrl", "expires", "commentUrl"
                    Continue For
            End Select

            If _value.Value = "deleted" Then Continue For
            If Not CookieMatchesHost(_value, HostAddress) Then Continue For
            If _str.Length > 0 Then _str += "; "
            _str &= _value.Name & "=" & _value.Value
        Next
        Return _str
    End Function
    ''' <summary>
    ''' A cookie added here has no Domain, so it is sent to every host until a response stores it
    ''' with one.
    ''' </summary>
    Public Sub AddCookie(ByVal _keyname As String, ByVal _keyvalue As String)
        If _CookiesList.ContainsKey(_keyname) Then
            '更新cookies
            _CookiesList.Item(_keyname).Value = _keyvalue
        Else
            _CookiesList.Add(_keyname, New Cookie(_keyname, _keyvalue))
        End If

    End Sub

    ''' <summary>
    ''' Returns the live dictionary, not a copy; changes made by the caller affect later requests.
    ''' </summary>
    Public ReadOnly Property ReadAllCookie As Dictionary(Of String, Cookie)
        Get
            Return _CookiesList
        End Get
    End Property

#End Region

#Region "端口代理"
    ''' <summary>
    ''' A request goes to the proxy when the client-wide proxy or the task's ProxyIsOpen is on and
    ''' SetProxy has given the proxy's address.
    ''' </summary>
    Private Function IsProxied(ByVal _HttpTask As HttpTask) As Boolean
        Return (isProxy OrElse _HttpTask.ProxyIsOpen) AndAlso Not String.IsNullOrEmpty(proxy_ip)
    End Function
    ''' <summary>
    ''' An empty IP turns the client-wide proxy off; the credentials are stored either way.
    ''' </summary>
    Public Sub SetProxy(Optional ByVal IP As String = "", Optional ByVal Port As Int32 = 0, Optional ByVal User As String = "", Optional ByVal Pass As String = "")
        isProxy = IP <> ""
        proxy_ip = IP
        proxy_port = Port
        proxy_user = User
        proxy_pass = Pass
    End Sub
#End Region

#Region "GetPage"

    ''' <summary>
    ''' Tries the COM ProgIDs in order and keeps the first that can be created; if all fail, a
    ''' message box is shown and Nothing is returned.
    ''' </summary>
    Private Function CreateXMLHTTP() As Object
        Dim XMLHTTP As Object = Nothing
        Try

            XMLHTTP = CreateObject("Microsoft.XMLHTTP")
        Catch eer0 As Exception
            Try
                XMLHTTP = CreateObject("Msxml2.XMLHTTP")
            Catch eer1 As Exception
                Try
                    XMLHTTP = CreateObject("Msxml2.ServerXMLHTTP.3.0")
                Catch eer2 As Exception
                    Try
                        XMLHTTP = CreateObject("WinHttp.WinHttpRequest.5.1")
                    Catch eer3 As Exception
                        MsgBox("创建XMLHTTP对象失败", , "XMLHTTP")
                    End Try
                End Try
            End Try
        End Try
        Return XMLHTTP
    End Function

    ''' <summary>
    ''' Opens an asynchronous GET and busy-polls readyState until it reaches 4 or the timeout
    ''' passes; any exception returns "_XMLHTTP NULL.".
    ''' </summary>
    Public Function GetPage(ByVal url As String, Optional ByVal TimeOutSecond As Integer = 10) As String
        Dim XMLHTTP As Object
        Try
            XMLHTTP = CreateXMLHTTP()
            If IsNothing(XMLHTTP) Then Return "_XMLHTTP Creat error"
            Dim startime = Now()
            With XMLHTTP
                .Open("GET", url, True)
                .Send()

                Do While .readyState <> 4
                    ' DateDiff counts whole-second boundaries, so with the default 10 the loop
                    ' exits once it reports 11.
                    If DateDiff(DateInterval.Second, startime, Now) > TimeOutSecond Then Exit Do
                Loop

                ' After a timeout, responseText is read even though the request may not be
                ' complete.
                GetPage = .responseText

                If IsNothing(GetPage) Then Return "_GetPage NULL"
            End With
        Catch ex As Exception
            GetPage = "_XMLHTTP NULL."
            Return GetPage

        End Try
    End Function

#End Region
End Class
