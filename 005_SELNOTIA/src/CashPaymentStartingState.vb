' Starts a cash payment by showing the payment screen and the room on the status display. If cash
' is not available it moves straight to the Cash state. Otherwise it logs the bill and asks the
' money unit to accept deposits. A money unit error during this start sets _Error and moves to
' Error, so a deposit callback that arrives afterwards does not also transit to Cash.
Imports SELNOTIA.PMHost

''' <summary>
''' 現金会計開始中状態
''' </summary>
Public Class CashPaymentStartingState
    Inherits StateBase

    Private _Error As Boolean

    Public Sub New()
        MyBase.New(ControlState.CashStarting)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        WinCon.ShowPaymentWindow()
        DeviceManager.GetStatusDisplay.ShowPaymentStart(Dataman.SummaryRoomInfo.RoomNumber)

        _Error = False
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
        If Not Dataman.CashAvailable Then
            TransitState(ControlState.Cash)
        Else
            Dim Room As RoomInfo = DataManager.GetInstance.SummaryRoomInfo
            Logger.LogMoneyUnitActivity("PaymentStarting", "現金会計開始 {0}号室 {1}円", Room.RoomNumber, Room.BilledAmount)

            If Room.PointUse > 0 Then
                ' Example: using 100P on a 900 yen bill logs 100P 1000円 → 900円.
                Logger.LogMoneyUnitActivity("PaymentStarting", "（ポイント利用 {0}P {1}円 → {2}円）", Room.PointUse, Room.BilledAmount + Room.PointUse, Room.BilledAmount)
            End If

            MoneyUnit.AllowDeposit(AddressOf AllowDepositCallback)
        End If
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
    End Sub

    Private Sub AllowDepositCallback()
        If Not _Error Then TransitState(ControlState.Cash)
    End Sub

    Private Sub MoneyUnit_OnError(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)
        _Error = True

        TransitState(ControlState.Error, {e.Code, e.AdditionalInformation})
    End Sub
End Class
