''' <summary>
''' Lets the customer choose how to pay the summary bill and routes to the matching payment flow. A
''' bill of exactly zero skips the choice: the transaction is saved as a cash payment of nothing,
''' and the state moves straight to SendPayment with the progress window shown. Only one button is
''' handled per entry, so repeated presses are absorbed, and an idle countdown aborts the payment
''' when it runs out.
''' </summary>
Public Class PaymentSelectState
    Inherits StateBase

    Public Sub New()

        MyBase.New(ControlState.PaymentSelect)

    End Sub

    Private _LastTick As TimeSpan
    Private _CancelCount As TimeSpan
    ''' <summary>
    ''' True when the next state takes over without this window being hidden; used only on the zero
    ''' bill path.
    ''' </summary>
    Private _NotHide As Boolean = False
    ''' <summary>
    ''' Set by the first handled button, so later presses in the same visit are dropped.
    ''' </summary>
    Private _SelectPayment As Boolean = False

    Public Overrides Sub EnterState(stateobj As Object)

        _LastTick = Nothing
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        _SelectPayment = False
        _NotHide = False

        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        Dim td As TransactionData = DataManager.GetInstance().TransactionData

        ' The transition runs inside EnterState, after the click handler is attached, so
        ' LeaveState can remove it.
        If Dataman.SummaryRoomInfo.BilledAmount = 0 Then
            Logger.WriteTrace("DEBUG", "BilledAmount=0 ToState:SendPayment")

            td.PaymentMethod = PaymentMethod.Cash
            td.CreditTran = Nothing
            ' No credit data and no inserted cash describe a cash payment of zero.
            td.InsertedCash = 0

            Dataman.SaveTransaction()

            _NotHide = True

            WinCon.ShowProgressWindow()
            TransitState(ControlState.SendPayment, Nothing)

        Else
            ' 支払方法選択画面を表示する
            WinCon.ShowWindow(GetType(PaymentSelectWindow))
        End If

    End Sub

    Public Overrides Sub LeaveState()
        If _NotHide = False Then
            WinCon.HideWindow(GetType(PaymentSelectWindow), False)
        End If
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)

        If e.WindowName = "PaymentSelectWindow" Then

            _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

            ' The idle countdown is still refreshed before duplicate presses are discarded.
            If _SelectPayment = True Then
                'チャタリングの可能性がある
                Logger.WriteTrace("DEBUG", "チャタリング")
                Return
            End If

            Select Case e.ButtonName
                Case "Cash"
                    _SelectPayment = True

                    Dim td As TransactionData = Dataman.TransactionData

                    ' Same zero bill handling as on entry, taken if the bill is zero at the moment
                    ' of the click.
                    If Dataman.SummaryRoomInfo.BilledAmount = 0 Then

                        td.PaymentMethod = PaymentMethod.Cash
                        td.CreditTran = Nothing
                        td.InsertedCash = 0

                        Dataman.SaveTransaction()

                        _NotHide = True

                        WinCon.ShowProgressWindow()
                        TransitState(ControlState.SendPayment, Nothing)

                    Else
                        _NotHide = False
                        TransitState(ControlState.CashStarting, Nothing)
                    End If


                Case "Credit"
                    _SelectPayment = True

                    _NotHide = False
                    TransitState(ControlState.CreditInsertCard, Nothing)


                Case "Emoney"
                    _SelectPayment = True

                    _NotHide = False
                    TransitState(ControlState.ChoosePaymentMethod, Nothing)


                Case "Code"
                    _SelectPayment = True

                    _NotHide = False
                    TransitState(ControlState.MobileInput, Nothing)


                Case "PaymentCancel"
                    _SelectPayment = True

                    ' Shares the idle timeout's path to Aborted.
                    Abort()

                Case "UsePoint"
                    _SelectPayment = True

                    _NotHide = False
                    TransitState(ControlState.UsePoint, Nothing)

            End Select

        End If

    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)

        Dim delta As TimeSpan = elapsed - _LastTick

        _LastTick = elapsed
        _CancelCount -= delta

        ' There is no pending-request flag here, so the countdown always applies while this state
        ' is active.
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            Abort()
        End If

    End Sub

    Public Sub Abort()
        TransitState(ControlState.Aborted, Nothing)
    End Sub

End Class
