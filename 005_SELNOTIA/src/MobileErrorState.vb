''' <summary>
''' Shows the mobile payment error window for the CatDevice error passed as the state object. PIN
''' retry and insufficient funds errors pick a display type and return to payment selection by
''' themselves after 5 seconds. Any other error is recorded as a failed credit transaction and
''' logged, and no timer runs. Abort and Back reset the mobile payment device before returning to
''' payment selection, while Retry re-enters MobileProcessing with True.
''' </summary>
Public Class MobileErrorState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.MobileError)
    End Sub
    ''' <summary>
    ''' True only for the PIN retry and insufficient funds cases, where the screen closes by itself.
    ''' </summary>
    Private _EnableTimer As Boolean
    Public Overrides Sub EnterState(stateobj As Object)
        ' The state object must be the ErrorEventArgs sent by MobileProcessingState; any other
        ' type makes the cast throw.
        Dim state As CatDevice.ErrorEventArgs = CType(stateobj, CatDevice.ErrorEventArgs)
        If state.PinRetryRequied Then
            _EnableTimer = True
            ' Unknown or empty retry reasons fall through to the generic TryAgain display.
            Select Case state.RetryReason
                Case "Expired"
                    WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.CodeExpired, False)
                Case "NotSupported"

                    WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.NotSupported, False)
                Case "Limited"
                    WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.UpperLimited, False)
                Case "NotPay"
                    WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.NotPay, False)
                Case "PayError"
                    WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.PayError, False)
                Case "OtherError"
                    WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.OtherError, False)

                Case Else
                    WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.TryAgain, False)
            End Select
        ElseIf state.NotEnoughFunds Then
            _EnableTimer = True
            WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.NotEnoughFunds, False)
        Else
            _EnableTimer = False
            ' The failed charge is recorded with the billed amount, the error code and the message
            ' meant for printing.
            Dim td As TransactionData = Dataman.TransactionData
            Dim cd = New CreditTransactionData()
            td.CreditTran = cd
            cd.TrnDate = DateTime.Now
            cd.ChargeAmount = td.BilledAmount
            cd.ErrorCode = state.Code
            cd.ErrorMsg = state.PrintingErrorMessage
            Logger.WriteTrace("ERR", "エラー {0},{1}", state.Code, state.DetailedInfo)
            Logger.LogErrorHistory(state.Code, ErrorCodeManager.GetErrorMessage(state.Code))
            ' Only this branch lets AllowRetry decide whether a retry is offered.
            WinCon.ShowMobileErrorWindow(state.Code, state.DetailedInfo, MobileErrorWindow.ErrorDispType.[Error], state.AllowRetry)

        End If

        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub

    Public Overrides Sub LeaveState()
        ' The input window kept visible by MobileCodeInputState is closed here together with the
        ' error window.
        WinCon.HideWindow(GetType(MobileInputWindow), False)
        WinCon.HideMobileErrorWindow()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)

        If e.ButtonName = "Retry" Then
            ' True tells MobileProcessingState to call RetrySales instead of starting a new sale.
            TransitState(ControlState.MobileProcessing, True)
            Return
        End If

        If e.ButtonName = "Abort" Then
            DeviceManager.GetMobilePayment().InitMachine()
            TransitState(ControlState.PaymentSelect, Nothing)
            Return
        End If

        If e.ButtonName = "Back" Then
            DeviceManager.GetMobilePayment().InitMachine()
            TransitState(ControlState.PaymentSelect, Nothing)
            Return
        End If

    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        ' More than 5 seconds are needed; at exactly 5.0 the state stays.
        If _EnableTimer AndAlso elapsed.TotalSeconds > 5.0 Then
            DeviceManager.GetMobilePayment().InitMachine()
            TransitState(ControlState.PaymentSelect, Nothing)
        End If
    End Sub
End Class
