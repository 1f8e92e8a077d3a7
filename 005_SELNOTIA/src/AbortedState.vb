''' <summary>
''' Tears down a transaction that is being abandoned. On entry it clears the status display, hides
''' the progress, error, check, payment and input windows, aborts the current transaction and moves
''' straight on to Init. While this state is active, a money unit error sends control to the Error
''' state with the error code and additional information; the handler is attached on entry and
''' detached on leave.
''' </summary>
Public Class AbortedState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.Aborted)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        DeviceManager.GetStatusDisplay().Clear()
        WinCon.HideProgressWindow()
        WinCon.HideErrorWindow()
        WinCon.HideCheckWindow()
        WinCon.HideWindow(GetType(PaymentSelectWindow), True)
        WinCon.HidePaymentWindow()
        WinCon.HideWindow(GetType(CreditcardWindow), True)
        WinCon.HideWindow(GetType(MobileInputWindow), True)
        Tran.Abort()
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        TransitState(ControlState.Init, Nothing)
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
    End Sub

#Region " Money handling "

    ' エラー発生時の処理
    Private Sub MoneyUnit_Error(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)

        ' エラーが発生したことを通知
        TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})

    End Sub
#End Region

End Class
