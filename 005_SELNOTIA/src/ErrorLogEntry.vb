''' <summary>
''' Holds one parsed error-log line as display text: time, code and message.
''' </summary>
Public Class ErrorLogEntry
    Public Property TimeStamp As String
    Public Property ErrorCode As String
    Public Property Message As String
End Class
