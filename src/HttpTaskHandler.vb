''' <summary>
''' Registered with HttpTcpClient.AddHttpTask under TaskKey; every reply of a task with the same
''' key is handed to TaskCompleteEvent.
''' </summary>
Public Class HttpTaskHandler
    Public Property TaskKey As String
    ''' <summary>True while RunTask's threads for this key have not all reported.</summary>
    Public Property IsBusy As Boolean
    ''' <summary>Nothing until the caller sets it.</summary>
    Public Property TaskCompleteEvent As Action(Of HttpResult)
End Class
