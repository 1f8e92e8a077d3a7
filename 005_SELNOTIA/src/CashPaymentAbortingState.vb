''' <summary>
''' Winds down a cash payment by stopping deposits, handing back any inserted money, and waiting
''' until it is taken before moving to a target state. EnterState chooses that target and a
''' read-value flag, then DisallowDeposit chains into RepayDepositCallback. The callback enables
''' leaving and may start a wait. MoneyRemoved or a change timeout in TimerTick ends the wait.
''' TimerTick makes the transition once leaving is enabled and no wait is pending. A money unit
''' error sends the machine to the Error state instead.
''' </summary>
Public Class CashPaymentAbortingState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.Aborting)
    End Sub

    ''' <summary>
    ''' When cleared by LeaveState, money unit callbacks that arrive late do nothing.
    ''' </summary>
    Private _CallbackEnabled As Boolean
    ''' <summary>
    ''' Set once repayment has finished, or at once when no cash is in play; TimerTick transitions
    ''' only after this.
    ''' </summary>
    Private _LeaveEnabled As Boolean
    Private _Waiting As Boolean
    ''' <summary>
    ''' Elapsed seconds from the last tick that was not waiting, so the five-second change timeout
    ''' counts from the moment waiting began.
    ''' </summary>
    Private _Elapsed As Double
    Private _ToState As ControlState
    Private _ReadValue As Boolean

    Public Overrides Sub EnterState(stateobj As Object)
        ' With no argument, the defaults are a full abort without the read-value flag.
        _ToState = ControlState.Aborted
        _ReadValue = False
        If stateobj IsNot Nothing Then
            If TypeOf stateobj Is ControlState Then
                _ToState = CType(stateobj, ControlState)
            Else
                ' Any argument that is not a ControlState is read as an Object array holding the
                ' target state and then a Boolean.
                Dim args As Object() = DirectCast(stateobj, Object())
                _ToState = CType(args(0), ControlState)
                _ReadValue = CBool(args(1))
            End If
        End If
        ' Only a full abort shows the abort message and aborts the transaction; a switch to
        ' another payment path keeps the transaction.
        If _ToState = ControlState.Aborted Then
            DeviceManager.GetStatusDisplay.ShowPaymentAbort(Dataman.SummaryRoomInfo.RoomNumber)
            Tran.Abort()
        End If
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        AddHandler MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved
        _CallbackEnabled = True
        _LeaveEnabled = False
        _Waiting = False
        ' Without cash there is nothing to return, so the next tick can transition straight away.
        If Dataman.CashAvailable Then
            MoneyUnit.DisallowDeposit(AddressOf DisallowDepositCallback)
        Else
            _LeaveEnabled = True
        End If
        Logger.WriteTrace("DEBUG", "CashPaymentAbortingState _ToState={0}", _ToState.ToString())
    End Sub

    Public Overrides Sub LeaveState()
        WinCon.HidePaymentWindow()
        WinCon.HideWindow(GetType(CashPaymentAbortingWindow), _ToState = ControlState.Aborted)
        _CallbackEnabled = False

        MoneyUnit.BuzzerOff()

        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        RemoveHandler MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved
    End Sub

    Private Sub DisallowDepositCallback()
        If _CallbackEnabled Then
            MoneyUnit.RepayDeposit(AddressOf RepayDepositCallback)
        End If
    End Sub

    Private Sub RepayDepositCallback()
        If _CallbackEnabled Then
            ' Money is still in the tray, so the window is shown and painted before the message
            ' chosen by target, and the buzzer runs until the money is removed.
            If MoneyUnit.GetDepositAmount > 0 Then
                WinCon.ShowWindow(GetType(CashPaymentAbortingWindow))
                System.Windows.Forms.Application.DoEvents()
                If _ToState = ControlState.Aborted Then
                    WinCon.NotifyAction("CashPaymentAborting")
                ElseIf _ReadValue Then
                    WinCon.NotifyAction("SwitchingToReadValue")
                Else
                    WinCon.NotifyAction("SwitchingToCashless")
                End If
                _Waiting = True
                MoneyUnit.BuzzerOn()
            End If
            _LeaveEnabled = True

        End If
    End Sub

    Private Sub MoneyUnit_MoneyRemoved(sender As Object, e As EventArgs)
        ' A removal counts only after repayment has completed.
        If _LeaveEnabled Then
            _Waiting = False
        End If
    End Sub

    Private Sub MoneyUnit_Error(sender As Object, e As MoneyUnit.ErrorEventArgs)
        Dim deposited = MoneyUnit.GetDepositAmount()
        If deposited > 0 Then
            ' Only the part not already paid back is logged, for example 1500 deposited and 1000
            ' withdrawn logs 500.
            Dim error_deposited As Integer = deposited - MoneyUnit.LastWithdrawAmount
            If error_deposited > 0 Then
                Dataman.LogErrorDeposit(error_deposited)
            End If
        End If
        TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})
    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        If _Waiting Then
            If _LeaveEnabled Then
                ' For example, with _Elapsed at 3.0 and the change gone, waiting ends on the first
                ' tick after 8.0 seconds.
                If Not MoneyUnit.ChangeExist AndAlso elapsed.TotalSeconds - _Elapsed > 5 Then
                    _Waiting = False
                End If
            End If
        Else
            _Elapsed = elapsed.TotalSeconds
            If _LeaveEnabled Then
                If _ReadValue Then
                    ' The read-value flag is passed on as True to the next state; otherwise no
                    ' argument is passed.
                    TransitState(_ToState, True)
                Else
                    TransitState(_ToState, Nothing)
                End If
            End If
        End If
    End Sub

End Class
