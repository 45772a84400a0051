''' <summary>
''' Stand-in for Windows' MSXML "Microsoft.XMLHTTP" COM object, which these machines lack: under
''' Mono, CreateObject finds this class by its ProgId in the running program. It has only the
''' members that HttpTcpClient.GetPage calls, and makes a real request through HttpWebRequest.
''' </summary>
<System.Runtime.InteropServices.ProgId("Microsoft.XMLHTTP")>
Public Class XMLHTTP
    Private _Method As String
    Private _Url As String
    ''' <summary>1 once opened, 4 once the request has ended, whether it succeeded or failed.</summary>
    Public Property readyState As Integer
    ''' <summary>The body as text, whatever the status code; Nothing when no reply came.</summary>
    Public Property responseText As String

    Public Sub Open(ByVal method As String, ByVal url As String, Optional ByVal async As Boolean = True)
        _Method = method
        _Url = url
        readyState = 1
    End Sub

    ''' <summary>Returns at once, as GetPage's async Open asks; the request runs on a pool thread.</summary>
    Public Sub Send()
        Threading.ThreadPool.QueueUserWorkItem(Sub(state) Fetch())
    End Sub

    Private Sub Fetch()
        Try
            Dim request As Net.WebRequest = Net.WebRequest.Create(_Url)
            request.Method = _Method
            Dim response As Net.WebResponse
            Try
                response = request.GetResponse()
            Catch ex As Net.WebException When ex.Response IsNot Nothing
                response = ex.Response
            End Try
            Using reader As New IO.StreamReader(response.GetResponseStream())
                responseText = reader.ReadToEnd()
            End Using
            response.Close()
        Catch ex As Exception
        Finally
            readyState = 4
        End Try
    End Sub
End Class
