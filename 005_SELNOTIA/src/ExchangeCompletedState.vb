''' <summary>
''' Finishes an exchange by hiding the progress window and signalling completion. The buzzer sounds
''' until the change is taken or the wait times out. It returns to Init after
''' CompletedWindowTimeout.
''' </summary>
Public Class ExchangeCompletedState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.ExchangeCompleted)
    End Sub

    Private _Waiting As Boolean

    Public Overrides Sub EnterState(stateobj As Object)
        WinCon.HideProgressWindow()
        WinCon.NotifyAction("Completed")
        AddHandler MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved
        _Waiting = True
        MoneyUnit.BuzzerOn()
    End Sub

    Public Overrides Sub LeaveState()
        WinCon.NotifyAction("CompletedAndBack")
        MoneyUnit.BuzzerOff()
        RemoveHandler MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved
    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        If _Waiting Then
            ' Waiting ends when no change remains after more than 5 seconds, or earlier through
            ' MoneyRemoved.
            If Not MoneyUnit.ChangeExist AndAlso elapsed.TotalSeconds > 5 Then
                MoneyUnit.BuzzerOff()
                _Waiting = False
            End If
        Else
            ' The timeout uses the same total elapsed time, so the waiting time counts toward it.
            If elapsed.TotalSeconds >= My.Settings.CompletedWindowTimeout Then
                TransitState(ControlState.Init, Nothing)
            End If

        End If
    End Sub

    Private Sub MoneyUnit_MoneyRemoved(sender As Object, e As EventArgs)
        _Waiting = False
        MoneyUnit.BuzzerOff()
    End Sub

End Class
