' Shows the credit error screen for a failed card payment, records the failure, and lets the
' operator either print a slip or move on to SwitchingToCash. EnterState parses the error
' arguments, logs them, snapshots the CAT's last result into a new CreditTransactionData and
' stores it in the shared TransactionData. The PrintError button later reads that same record to
' decide what to print. While the screen is up, the keylock monitor is disabled and door or
' management-key events raise the admin action. LeaveState undoes the subscriptions, restores
' operation mode and hides the window.
Imports SELNOTIA.PMHost

Public Class CreditErrorState : Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.CreditError)
    End Sub

    Private WithEvents InitWindow As InitWindow

    ''' <summary>
    ''' stateobj is either an array {code, addInfo, state}, where missing or null items leave empty
    ''' strings, or a single value whose ToString becomes the code. Nothing gives the code "N/A".
    ''' </summary>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler MoneyUnit.DoorOpenSensorStatus, AddressOf MoneyUnit_DoorOpenSensorStatus
        AddHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        KeylockMonitor.Disable()

        Dim code As String = ""
        Dim addInfo As String = ""
        Dim state As String = ""
        Dim transactionData As CreditTransactionData
        If TypeOf (stateobj) Is Array Then
            Dim params As Array = CType(stateobj, Array)
            If params.Length >= 1 Then code = params.GetValue(0).ToString
            If params.Length >= 2 Then
                Dim obj = params.GetValue(1)
                If obj IsNot Nothing Then
                    addInfo = obj.ToString()
                End If
            End If
            If params.Length >= 3 Then
                Dim pre = params.GetValue(2)
                If pre IsNot Nothing Then
                    state = pre.ToString()
                End If
            End If
        Else
            If stateobj IsNot Nothing Then
                code = stateobj.ToString()
            Else
                code = "N/A"
            End If
        End If
        Logger.WriteTrace("ERR", "エラー {0},{1},{2}", code, addInfo, state)
        ' The history entry adds the extra info in parentheses only when it is present: code "E1"
        ' with addInfo "jam" becomes "E1 (jam)", and without it just "E1".
        Logger.LogErrorHistory(code, "エラーコード={0} {1}", code & If(addInfo = "", "", " (" & addInfo & ")"), ErrorCodeManager.GetErrorMessage(code))
        ' Result codes, message and help-desk text are taken for every error. The TrnDate set here
        ' is the local time, which stays when no transaction is left incomplete.
        transactionData = New CreditTransactionData
        transactionData.ErrorCode = CAT.errorCode
        transactionData.ErrorMsg = CAT.errorMsg
        transactionData.ResultCode = CAT.resultCode
        transactionData.ResultCodeExtended = CAT.resultCodeExtended
        transactionData.PrintHelpDesc = CAT.GetContactHelpDesc(CAT.resultCodeExtended)
        transactionData.TrnDate = DateTime.Now
        transactionData.IsProcessingIncomplete = CAT.IsProcessingIncomplete
        transactionData.IsSettlementIncomplete = CAT.IsSettlementIncomplete
        ' When the CAT reports an unfinished process or settlement, the full slip detail is copied
        ' so a receipt can still be printed, and TrnDate is replaced by the CAT's own date.
        If transactionData.IsProcessingIncomplete OrElse transactionData.IsSettlementIncomplete Then
            transactionData.TrnDate = CAT.TrnDate
            transactionData.SequenceNo = CAT.SequenceNo
            transactionData.TerminalNo = CAT.TerminalNo
            transactionData.TransactionType = CAT.TransactionType
            transactionData.SlipNo = CAT.SlipNo
            transactionData.ChargeAmount = CAT.ChargeAmount
            transactionData.CompanyName = CAT.CompanyName
            transactionData.MemberCode = CAT.MemberCode
            transactionData.Expiration = CAT.Expiration
            transactionData.AuthNo = CAT.AuthNo
            transactionData.KID = CAT.KID
            transactionData.ProductDiv = CAT.ProductDiv
            transactionData.MerchantName = CAT.MerchantName
            transactionData.MerchantTelNo = CAT.MerchantTelNo
            transactionData.Inform1 = CAT.Inform1
            transactionData.Inform2 = CAT.Inform2
            transactionData.Inform3 = CAT.Inform3
            transactionData.CardSeqNo = CAT.CardSeqNo
            transactionData.ATC = CAT.ATC
            transactionData.AID = CAT.AID '2019-0320 AID App DF Name TAG=4F追加
            transactionData.ApplicationLabel = CAT.ApplicationLabel '2019-0320 AID App Label TAG=4F追加
            transactionData.NFCLabel = CAT.NFCLabel
            transactionData.ARC = CAT.ARC
            transactionData.Receipt = CAT.Receipt
            transactionData.Title = CAT.Title
            transactionData.FAILURE_INFO = CAT.FAILURE_INFO
            transactionData.TransactionNo = CAT.TransactionNo
            transactionData.Sid = CAT.Sid
            transactionData.UniqueId = CAT.UniqueId
            transactionData.AfterBalance = CAT.AfterBalance
            transactionData.BeforeBalance = CAT.BeforeBalance
            transactionData.MemberCode2 = CAT.MemberCode2

            transactionData.SprwID = CAT.SPRWID

        End If

        ' Replacing CreditTran in the shared record is what the PrintError button later reads.
        Dim transaction As TransactionData
        transaction = DataManager.GetInstance().TransactionData
        transaction.Timestamp = DateTime.Now
        transaction.CreditTran = transactionData

        ' The window receives only the code, so addInfo and state reach the logs only.
        WinCon.ShowCreditErrorWindow(code)
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler MoneyUnit.DoorOpenSensorStatus, AddressOf MoneyUnit_DoorOpenSensorStatus
        RemoveHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        ' Puts the keylock monitor back in operation mode, reversing the Disable done on entry.
        KeylockMonitor.OperationMode()
        WinCon.HideCreditErrorWindow()
    End Sub

    ''' <summary>
    ''' A door event raises the admin action only when the sensor reports detection; closing the
    ''' door does nothing here.
    ''' </summary>
    Private Sub MoneyUnit_DoorOpenSensorStatus(ByVal sender As Object, ByVal e As MoneyUnit.SensorStatusEventArgs)
        If e.Detected Then
            WinCon.NotifyAction("Admin")
        End If
    End Sub

    Private Sub MoneyUnit_KeylockStatus(ByVal sender As Object, ByVal e As MoneyUnit.KeylockStatusEventArgs)
        If e.LockState = KeylockState.Management Then
            WinCon.NotifyAction("Admin")
        End If
    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)
        ' Recover moves on to SwitchingToCash without resetting any device.
        If e.ButtonName = "Recover" Then
            Logger.WriteTrace("ERR", "エラー復帰")
            TransitState(ControlState.SwitchingToCash)
        ElseIf e.ButtonName = "PrintError" Then
            Dim transaction As TransactionData
            transaction = DataManager.GetInstance().TransactionData

            ' An incomplete process or settlement prints a full receipt from the stored detail. It
            ' is a summary over all rooms when more than one room is listed. Otherwise only the
            ' CAT error slip is printed.
            If transaction.CreditTran.IsProcessingIncomplete OrElse transaction.CreditTran.IsSettlementIncomplete Then
                Dim roomInfo As RoomInfo = DataManager.GetInstance().SummaryRoomInfo
                Dim roomInfoList As List(Of RoomInfo) = DataManager.GetInstance().RoomInfoList
                If roomInfoList.Count > 1 Then
                    Printer.PrintSummaryReceipt(roomInfo, roomInfoList.ToArray(), transaction)
                Else
                    Printer.PrintReceipt(roomInfo, transaction)
                End If
            Else
                Printer.CATPrintError(transaction)
            End If
        End If
    End Sub
End Class
