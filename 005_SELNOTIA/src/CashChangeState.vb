''' <summary>
''' Pays out change after a cash deposit and then moves to a target state. EnterState reads the
''' target from stateobj, which defaults to Completed when it is Nothing or not a ControlState. It
''' then enables callbacks and asks the money unit to dispense TransactionData.ChangedCash; the
''' completion callback performs the transition. A money unit error instead saves the transaction
''' and goes to Error.
''' </summary>
Public Class CashChangeState
    Inherits StateBase
    ''' <summary>
    ''' True only between EnterState and LeaveState, so a dispense completion that arrives after
    ''' leaving cannot move the machine from another state.
    ''' </summary>
    Private _CallbackEnabled As Boolean
    Private _Errors As String()
    Private _ToState As ControlState

    Public Sub New()
        MyBase.New(ControlState.CashChangeState)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError

        _ToState = ControlState.Completed
        ' CashInsertEndState passes ControlState.SendPayment here, so change is dispensed before
        ' payment is sent.
        If stateobj IsNot Nothing AndAlso TypeOf stateobj Is ControlState Then
            _ToState = CType(stateobj, ControlState)
        End If

        ' 釣り銭の放出を開始する
        _CallbackEnabled = True
        FinishDeposit()
    End Sub

    Public Overrides Sub LeaveState()
        _CallbackEnabled = False
        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
    End Sub

    Private Sub FinishDeposit()
        MoneyUnit.DispenseChange(Dataman.TransactionData.ChangedCash, AddressOf FinishDepositCallback)
    End Sub

    Private Sub FinishDepositCallback()
        ' 状態遷移前に発生したコールバックの無視
        If _CallbackEnabled = False Then
            Return
        End If

        TransitState(_ToState, Nothing)
    End Sub

    Private Sub MoneyUnit_OnError(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)
        _Errors = New String() {e.Code, e.AdditionalInformation}
        Dataman.SaveTransaction()
        TransitState(ControlState.Error, _Errors)
    End Sub
End Class
