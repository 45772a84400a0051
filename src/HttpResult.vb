''' <summary>
''' One reply of an HttpTask: the header block, the decoded body, the cookies the client holds
''' for the request's host, and the body's bytes.
''' </summary>
Public Class HttpResult
    Public Property HttpTaskSource As HttpTask
    Public Property Tag As Object
    Public Property HeaderText As String
    Public Property Html As String
    Public Property Cookie As String
    Public Property ResultByte As Byte()
End Class
