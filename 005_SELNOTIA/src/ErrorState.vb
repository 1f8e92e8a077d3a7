' Handles a general device or payment error by showing it on the status display and the error
' window, logging it, and recording a credit transaction snapshot. EnterState resolves the message
' text, stores a CreditTransactionData in the shared TransactionData, and turns on the money
' unit's guidance when the unit supports it. From the window, the operator can recover (reset
' devices and restart at Init), mark the payment accounted (go to CreditCompleting), or run a
' value read on the CAT. CAT result handlers are attached only for a value read, tracked by
' _UseReadValue, and detached on Recover, Accounted or leaving.
Imports SELNOTIA.PMHost

Public Class ErrorState : Inherits StateBase

    ''' <summary>
    ''' Allows one cancel per value read: it is set when ReadValue starts and cleared by the first
    ''' ReadValueCancel.
    ''' </summary>
    Private _AbortEnabled As Boolean

    Public Sub New()
        MyBase.New(ControlState.Error)
    End Sub

    ''' <summary>
    ''' stateobj is either an array {code, addInfo} or a single value whose ToString becomes the
    ''' code; Nothing gives "N/A".
    ''' </summary>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        DeviceManager.GetStatusDisplay().ShowPaymentError()
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler MoneyUnit.DoorOpenSensorStatus, AddressOf MoneyUnit_DoorOpenSensorStatus
        AddHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus

        KeylockMonitor.Disable()

        Dim code As String = Nothing
        Dim addInfo As String = Nothing
        If TypeOf (stateobj) Is Array Then
            Dim params As Array = CType(stateobj, Array)
            If params.Length >= 1 Then code = params.GetValue(0).ToString
            If params.Length >= 2 Then
                Dim obj = params.GetValue(1)
                If obj IsNot Nothing Then
                    addInfo = obj.ToString()
                End If
            End If
        Else
            If stateobj IsNot Nothing Then
                code = stateobj.ToString()
            Else
                code = "N/A"
            End If
        End If
        Logger.WriteTrace("ERR", "エラー {0},{1}", code, addInfo)
        Dim errorMessage As String = ""
        ' The message comes from the application's error table first, otherwise from the CAT's
        ' message for the code. It falls back to addInfo when the lookup gives empty text; for
        ' example, an empty lookup with addInfo "jam" shows "jam".
        If ErrorCodeManager.ErrorDic.ContainsKey(code) Then
            errorMessage = ErrorCodeManager.GetErrorMessage(code)
        Else
            errorMessage = CAT.GetErrorMessage(code)
        End If

        If errorMessage = "" Then
            errorMessage = addInfo
        End If
        Logger.LogErrorHistory(code, errorMessage)
        WinCon.ShowErrorWindow(code, errorMessage)

        ' SetCreditTransaction stores the resolved message as ErrorMsg, not the raw addInfo.
        Call SetCreditTransaction(code, errorMessage)

        If MoneyUnit.CanUseErrorGuidance Then
            MoneyUnit.ShowErrorGuidance()
        End If
        ' Each entry starts with no CAT handlers attached, so LeaveState removes only what a later
        ' ReadValue added.
        _UseReadValue = False
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler MoneyUnit.DoorOpenSensorStatus, AddressOf MoneyUnit_DoorOpenSensorStatus
        RemoveHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus

        WinCon.HideErrorWindow()

        MoneyUnit.HideErrorGuidance()
        If _UseReadValue Then
            RemoveHandler CAT.CancelCompleted, AddressOf CAT_Aborted
            RemoveHandler CAT.SalesCompleted, AddressOf CAT_SalesResult
            RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
            _UseReadValue = False
        End If
    End Sub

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
        ' Recover drops any value-read handlers, resets the devices and restarts the whole flow
        ' from Init.
        If (e.ButtonName = "Recover") Then
            If _UseReadValue Then
                RemoveHandler CAT.CancelCompleted, AddressOf CAT_Aborted
                RemoveHandler CAT.SalesCompleted, AddressOf CAT_SalesResult
                RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
                _UseReadValue = False
            End If
            Logger.WriteTrace("ERR", "エラー復帰")
            DeviceManager.ResetDevices()
            TransitState(ControlState.Init)
        ElseIf e.ButtonName <> "" Then
            ' Accounted drops any value-read handlers, then goes to CreditCompleting.
            If e.ButtonName = "Accounted" Then
                If _UseReadValue Then
                    RemoveHandler CAT.CancelCompleted, AddressOf CAT_Aborted
                    RemoveHandler CAT.SalesCompleted, AddressOf CAT_SalesResult
                    RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
                    _UseReadValue = False
                End If
                TransitState(ControlState.CreditCompleting)
                Exit Sub
            ElseIf e.ButtonName = "ReadValue" Then
                ReadValue()
            ElseIf e.ButtonName = "ReadValueCancel" Then
                ' Cancel works only while a read is running and has not yet been cancelled, so
                ' repeated presses are ignored.
                If _AbortEnabled Then
                    _AbortEnabled = False
                    Util.PlayMedia(Util.AppPath + "wav\snd_cancel.wav")
                    CAT.AbortSales()
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Builds the credit record for this error. If CAT processing is unfinished, the full CAT
    ''' result is copied. Otherwise only the given code and message are kept, with zero result
    ''' codes, both incomplete flags False, and help-desk text looked up by the code. A state where
    ''' only settlement is incomplete takes the second path.
    ''' </summary>
    Private Sub SetCreditTransaction(ByVal code As String, ByVal addinfo As String)
        Dim transactionData As CreditTransactionData
        transactionData = New CreditTransactionData
        Logger.WriteTrace("DEBUG", "CAT.IsProcessingIncomplete[{0}]", CAT.IsProcessingIncomplete)
        Logger.WriteTrace("DEBUG", "CAT.IsSettlementIncomplete[{0}]", CAT.IsSettlementIncomplete)
        If CAT.IsProcessingIncomplete Then        '2019-0401
            transactionData.ErrorCode = CAT.errorCode
            transactionData.ErrorMsg = CAT.errorMsg
            transactionData.ResultCode = CAT.resultCode
            transactionData.ResultCodeExtended = CAT.resultCodeExtended
            ' TrnDate is first set to now, then overwritten below by the CAT's own TrnDate.
            transactionData.TrnDate = DateTime.Now
            transactionData.IsProcessingIncomplete = CAT.IsProcessingIncomplete
            transactionData.IsSettlementIncomplete = CAT.IsSettlementIncomplete   '2019-0501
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

        Else                                      '2019-0501
            transactionData.ErrorCode = code
            transactionData.ErrorMsg = addinfo
            transactionData.ResultCode = 0
            transactionData.ResultCodeExtended = 0
            transactionData.TrnDate = DateTime.Now
            transactionData.IsProcessingIncomplete = False
            transactionData.IsSettlementIncomplete = False
            transactionData.PrintHelpDesc = CAT.GetContactHelpDesc(code)
        End If

        ' The shared TransactionData gets a fresh timestamp, and this record replaces any earlier
        ' CreditTran. CAT_SalesResult later updates its AfterBalance.
        Dim transaction As TransactionData
        transaction = DataManager.GetInstance().TransactionData
        transaction.Timestamp = DateTime.Now
        transaction.CreditTran = transactionData
    End Sub
    Private _UseReadValue As Boolean
    ''' <summary>
    ''' Starts a balance read on the CAT. Handlers are attached only once, so pressing ReadValue
    ''' again does not double the result events.
    ''' </summary>
    Private Sub ReadValue()
        If (Not _UseReadValue) Then
            AddHandler CAT.CancelCompleted, AddressOf CAT_Aborted
            AddHandler CAT.SalesCompleted, AddressOf CAT_SalesResult
            AddHandler CAT.ExecutionError, AddressOf CAT_Error
            _UseReadValue = True
        End If

        Util.PlaySound(Util.AppPath + "wav\snd_select.wav")

        _AbortEnabled = True

        ' The payment method is set before the read starts, so the CAT works with this
        ' transaction's method.
        CAT.CurrentPaymentMethod = Dataman.TransactionData.PaymentMethod

        CAT.ReadValue()
        Util.PlayMedia(Util.AppPath + "wav\credit_operatecat.wav")

    End Sub

    ''' <summary>
    ''' A completed read stores the CAT's balance in the record made by SetCreditTransaction and
    ''' closes the read screen.
    ''' </summary>
    Private Sub CAT_SalesResult(ByVal sender As Object, ByVal e As CatDevice.SalesResultEventArgs)

        Dataman.TransactionData.CreditTran.AfterBalance = CAT.AfterBalance
        WinCon.NotifyAction("CloseReadValue")
    End Sub

    ''' <summary>
    ''' Errors and cancels end the read the same way, with the abort action on screen. The handlers
    ''' stay attached until Recover, Accounted or leaving.
    ''' </summary>
    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        WinCon.NotifyAction("AbortReadValue")
    End Sub

    Private Sub CAT_Aborted(ByVal sender As Object, ByVal e As CatDevice.CancelEventArgs)
        WinCon.NotifyAction("AbortReadValue")
    End Sub

End Class
