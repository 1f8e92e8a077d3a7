''' <summary>
''' Waits while money is inserted for an exchange. The Complete button goes to ExchangeCompleting,
''' while Cancel or the repay lever goes to ExchangeAborting. Money unit errors go to Error. All
''' handlers exist only between EnterState and LeaveState, so later states do not receive these
''' events.
''' </summary>
Public Class ExchangeWaitingState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.ExchangeWaiting)
    End Sub
    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler MoneyUnit.RepayLeverStatus, AddressOf MoneyUnit_RepayLeverStatus
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        AddHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler MoneyUnit.RepayLeverStatus, AddressOf MoneyUnit_RepayLeverStatus
        RemoveHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "ExchangeWindow" Then
            If e.ButtonName = "Complete" Then
                TransitState(ControlState.ExchangeCompleting, Nothing)
            ElseIf e.ButtonName = "Cancel"
                TransitState(ControlState.ExchangeAborting, Nothing)
            End If
        End If

    End Sub

    Private Sub MoneyUnit_RepayLeverStatus(sender As Object, e As MoneyUnit.SensorStatusEventArgs)
        If e.Detected Then
            ' Only a detected lever aborts; a release report is ignored.
            TransitState(ControlState.ExchangeAborting, Nothing)
        End If
    End Sub

    Private Sub MoneyUnit_Error(sender As Object, e As MoneyUnit.ErrorEventArgs)
        TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})
    End Sub

    ''' <summary>
    ''' Deposit changes are only traced here, since nothing is decided until Complete.
    ''' </summary>
    Private Sub MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs)
        Logger.WriteTrace("DEBUG", "DepositAmountChanged1")
    End Sub
End Class
