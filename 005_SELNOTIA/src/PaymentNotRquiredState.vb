''' <summary>
''' Tells the customer that no payment is needed: it shows the NOPAY room error window, closes the
''' progress window and aborts the current transaction. Any button, or 5 seconds of elapsed time,
''' returns to Init, and leaving clears the status display and the error window.
''' </summary>
Public Class PaymentNotRquiredState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.PaymentNotRequired)
    End Sub
    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        WinCon.ShowRoomErrorWindow("NOPAY")
        WinCon.HideProgressWindow()
        Tran.Abort()
    End Sub

    Public Overrides Sub LeaveState()
        DeviceManager.GetStatusDisplay().Clear()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        WinCon.HideRoomErrorWindow()
    End Sub


    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        TransitState(ControlState.Init, Nothing)
    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        If elapsed.TotalSeconds >= 5.0 Then
            TransitState(ControlState.Init, Nothing)
        End If
    End Sub
End Class
