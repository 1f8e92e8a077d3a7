''' <summary>
''' Opens the money unit for deposits before the exchange screen. AllowDeposit's callback shows the
''' exchange window and moves to ExchangeWaiting, unless a money unit error arrived first. Such an
''' error sets _Error and sends {code, additional info} to the Error state.
''' </summary>
Public Class ExchangeStartingState : Inherits StateBase

    Private _Error As Boolean

    Public Sub New()
        MyBase.New(ControlState.ExchangeStarting)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        _Error = False
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
        MoneyUnit.AllowDeposit(AddressOf AllowDepositCallback)
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
    End Sub


#Region "Event Hanler"
    Private Sub AllowDepositCallback()
        If (Not _Error) Then
            WinCon.ShowExchangeWindow()
            TransitState(ControlState.ExchangeWaiting)
        End If
    End Sub

    Private Sub MoneyUnit_OnError(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)
        _Error = True
        TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})
    End Sub

#End Region

End Class
