''' <summary>
''' Reports on each check whether the span given at start has passed, and when it has, restarts the
''' interval from that moment.
''' </summary>
Public Class CancelCheckTimer
    Public Property _Time As DateTime
    Public Property _Span As TimeSpan

    Public Sub StartTimer(ByVal span As TimeSpan)
        Me._Time = Now()
        Me._Span = span
    End Sub

    Public Function CheckCancelTimer() As Boolean
        If Now() > Me._Time + Me._Span Then
            Me._Time = Now()
            Return True
        End If
        Return False
    End Function
End Class
