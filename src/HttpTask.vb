''' <summary>
''' One request for HttpTcpClient.RunTask: only tasks whose TaskKey has a registered
''' HttpTaskHandler run. A task with TaskKey and URL set runs as a GET; a redirect rewrites URL,
''' Method and Referer on the task itself.
''' </summary>
Public Class HttpTask
    Public Property TaskKey As String
    Public Property Tag As Object
    Public Property URL As String
    Public Property Method As String = "GET"
    Public Property Allowautoredirect As Boolean
    Public Property Referer As String
    Public Property Accept As String
    Public Property UserAgent As String
    Public Property ContentType As String = "application/x-www-form-urlencoded"
    Public Property Postdata As String
    ''' <summary>"name=value; name2=value2" pairs sent beside the client's stored cookies.</summary>
    Public Property Cookie As String
    ''' <summary>Nothing unless set; then used by TcpTask in place of the client's Encode.</summary>
    Public Property Encoding As System.Text.Encoding
    ''' <summary>Custom header lines, each "name:value"; one of the same name replaces the built line.</summary>
    Public Property Header As New System.Collections.Specialized.NameValueCollection
    Public Property ProxyIsOpen As Boolean
    Public Property ProxyUserName As String
    Public Property ProxyPwd As String
    ''' <summary>Milliseconds: the socket's send timeout and the wait for the whole reply.</summary>
    Public Property Timeout As Integer = 30000
    ''' <summary>Milliseconds: the socket's receive timeout.</summary>
    Public Property ReadWriteTimeout As Integer = 30000
    Public Property ThreadRunCount As Integer = 1

    ''' <summary>The current URL as a Uri, read anew on each call so a redirect's URL is used.</summary>
    Public ReadOnly Property URI As Uri
        Get
            Return New Uri(URL)
        End Get
    End Property

    ''' <summary>The replies counted so far by HttpTcpClient while it runs the task.</summary>
    Public ReplyCount As Integer
End Class
