''' <summary>
''' Runs the cash insertion step of a payment. It plays a prompt and listens to money unit, window
''' and communication events only between EnterState and LeaveState. Buttons, the repay lever and
''' deposits lead to CashInsertEndState, to Aborting with a target, or to Error. TimerTick turns the
''' elapsed time into per-tick deltas against _LastTick. It uses those deltas to run an
''' automatic-finish countdown and an idle countdown.
''' </summary>
Public Class CashPaymentState
    Inherits StateBase

    ''' <summary>
    ''' Delay between a deposit that covers the bill and the automatic finish.
    ''' </summary>
    Private Shared ReadOnly FinishDelay As New TimeSpan(0, 0, 0, 3, 0)
    ''' <summary>
    ''' MinValue means no automatic finish is pending, because TimerTick counts down only while this
    ''' value is positive.
    ''' </summary>
    Private _FinishCount As TimeSpan
    Private _LastTick As TimeSpan
    ''' <summary>
    ''' Idle countdown, reset by payment window clicks and deposit changes; at zero the payment is
    ''' aborted.
    ''' </summary>
    Private _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.Cash)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)
        Util.PlayMedia(Util.WavPath + "payment_cash.wav")
        AddHandler MoneyUnit.RepayLeverStatus, AddressOf MoneyUnit_RepayLeverStatus
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        AddHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError

        ' Starting at zero makes the first delta equal the first elapsed value.
        _LastTick = New TimeSpan()
        _FinishCount = TimeSpan.MinValue
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        WinCon.NotifyAction("CompButtonVisible")
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError
        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler MoneyUnit.RepayLeverStatus, AddressOf MoneyUnit_RepayLeverStatus
        RemoveHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
        WinCon.NotifyAction("CompButtonHidden")
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "PaymentWindow" Then
            _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
            If e.ButtonName = "Complete" Then
                ' Complete is ignored until the deposit covers the bill.
                If Dataman.SummaryRoomInfo.BilledAmount <= MoneyUnit.GetDepositAmount Then
                    TransitState(ControlState.CashInsertEndState, Nothing)
                End If
            ElseIf e.ButtonName = "Back" Then
                ' Aborting with PaymentSelect as target returns the money without aborting the
                ' transaction, since the aborting state aborts only for the Aborted target.
                TransitState(ControlState.Aborting, ControlState.PaymentSelect)
            ElseIf e.ButtonName = "Continue"

            ElseIf e.ButtonName = "PaymentCancel" Then
                TransitState(ControlState.Aborting, ControlState.Aborted)
            ElseIf e.ButtonName = "Test"
                MoneyUnit.Test(Dataman.SummaryRoomInfo.BilledAmount)
            End If
        End If
    End Sub

    Private Sub MoneyUnit_RepayLeverStatus(sender As Object, e As MoneyUnit.SensorStatusEventArgs)
        If e.Detected Then
            ' With no argument the aborting state falls back to its Aborted target.
            TransitState(ControlState.Aborting, Nothing)
        End If
    End Sub

    Private Sub MoneyUnit_Error(sender As Object, e As MoneyUnit.ErrorEventArgs)
        Dim deposited = MoneyUnit.GetDepositAmount()
        If deposited > 0 Then
            ' The whole deposited amount is logged here, because nothing has been paid back yet in
            ' this state.
            Dataman.LogErrorDeposit(deposited)
        End If
        TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})
    End Sub

    Private Sub MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs)

        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        Logger.WriteTrace("DEBUG", "DepositAmountChanged1")

        If My.Settings.CashAutoFinish Then
            ' A zero bill never triggers the finish; for example, a bill of 3000 and a deposit of
            ' 3000 start the 3-second countdown, and each later qualifying change restarts it.
            If Dataman.SummaryRoomInfo.BilledAmount > 0 AndAlso Dataman.SummaryRoomInfo.BilledAmount <= e.Amount Then
                _FinishCount = FinishDelay
            End If
        End If
    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        ' Fires once, on the tick where elapsed crosses 0.5 seconds, for example from 0.3 to 0.6.
        If _LastTick.TotalSeconds < 0.5 AndAlso 0.5 <= elapsed.TotalSeconds Then
            WinCon.NotifyAction("CashStarted")
        End If

        ' For ticks at 0.2 and then 0.7 seconds, 0.5 seconds is taken off both countdowns.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        If _FinishCount.Ticks > 0 Then
            _FinishCount -= delta
            If _FinishCount.Ticks <= 0 Then
                TransitState(ControlState.CashInsertEndState, Nothing)
            End If
        End If

        _CancelCount -= delta
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.Aborting, Nothing)
        End If
    End Sub

    Private Sub DataMan_RoomInfoUpdated(sender As Object, e As EventArgs)
        ' Copies the room's current billed amount into the transaction record and saves it.
        Dataman.TransactionData.BilledAmount = Dataman.SummaryRoomInfo.BilledAmount
        Dataman.SaveTransaction()
    End Sub

    Private Sub DataMan_CommunicationError(sender As Object, e As DataManager.CommunicationErrorEventArgs)
        ' The communication error code is translated into an application error code for the Error
        ' state.
        TransitState(ControlState.Error, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
    End Sub
End Class
