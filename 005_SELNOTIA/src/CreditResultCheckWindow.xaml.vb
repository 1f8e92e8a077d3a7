' Reprints the credit terminal's last slip for each relevant payment method, one at a time, and
' decides from the returned data whether the customer's payment may have gone through. Loading the
' window queues one reprint per method, or three for card payments. Each SalesCompleted event
' stores the returned transaction and then starts the next queued reprint, so the terminal's
' CurrentPaymentMethod tells the handler which request answered. When the queue is empty, Check
' compares the stored data with recorded transactions or e-money status flags, prints receipts,
' shows a message, sets Result and closes. Cancel and error events close the window early and
' leave Result at 0.
Imports System.Windows

Public Class CreditResultCheckWindow

    Private _CAT As CatDevice
    Private _Wincon As WindowController
    ''' <summary>
    ''' Transactions returned by the reprints. Nothing means that reprint gave no data, and CheckOK
    ''' then counts the method as not settled. _CAT_Tran also holds the single result for non-card
    ''' and e-money methods.
    ''' </summary>
    Private _CAT_Tran As CreditTransactionData
    Private _CAT_TranContactless As CreditTransactionData
    Private _CAT_TranUnionPay As CreditTransactionData

    ''' <summary>
    ''' Set by Check: 1 means not settled, 2 means possibly settled, and 3 means an e-money
    ''' processing error. It stays 0 when cancel or error closes the window before Check runs.
    ''' </summary>
    Public Result As Integer
    Public _PaymentMethod As PaymentMethod


    ''' <summary>
    ''' Blocks until the window closes and then returns Result, so callers get 0 if the dialog ended
    ''' through cancel or error.
    ''' </summary>
    Public Shared Function ShowCreditResultCheckWindow(p As PaymentMethod) As Integer

        Dim win = New CreditResultCheckWindow()
        win._PaymentMethod = p
        win.ShowDialog()

        Return win.Result

    End Function

    Private Sub CreditSalesCheckWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        _CAT = DeviceManager.GetCreditTerminal()
        ' These three subscriptions are removed in CloseWindow, which every close path in this
        ' class goes through.
        AddHandler _CAT.SalesCompleted, AddressOf CAT_SalesResult
        AddHandler _CAT.CancelCompleted, AddressOf CAT_Cancel
        AddHandler _CAT.ExecutionError, AddressOf CAT_Error

        _Wincon = WindowController.GetInstance()

        _Queue = New Queue(Of Action)

        ' A card payment could have landed under any of the three card schemes, so every scheme's
        ' last slip is reprinted and checked in this order.
        If PaymentMethodUtil.IsCardPayment(_PaymentMethod) Then
            Logger.WriteTrace("SELNOTIA", "Enqueue Credit")
            _Queue.Enqueue(Sub() Me.DoReprint(PaymentMethod.CreditCard))
            Logger.WriteTrace("SELNOTIA", "Enqueue ContactlessEmv")
            _Queue.Enqueue(Sub() Me.DoReprint(PaymentMethod.ContactlessEmv))
            Logger.WriteTrace("SELNOTIA", "Enqueue UnionPay")
            _Queue.Enqueue(Sub() Me.DoReprint(PaymentMethod.UnionPay))
        Else
            Logger.WriteTrace("SELNOTIA", "Enqueue {0}", PaymentMethodUtil.GetName(_PaymentMethod))
            _Queue.Enqueue(Sub() Me.DoReprint(_PaymentMethod))
        End If

        ' Starts the chain. Each later Dequeue call comes from an event handler, so only one
        ' reprint is outstanding at a time.
        Dequeue()

    End Sub

#Region "Queue"

    Private _Queue As Queue(Of Action)

    ''' <summary>
    ''' Runs the next queued reprint, or runs Check once all reprints have answered. With the three
    ''' card entries, the fourth call reaches Check.
    ''' </summary>
    Private Sub Dequeue()
        Logger.WriteTrace("SELNOTIA", "Dequeue Count{0}", _Queue.Count)
        If _Queue.Count > 0 Then
            _Queue.Dequeue.Invoke()
        Else
            'Done
            Me.Check()
        End If
    End Sub

#End Region

    Private Sub DoReprint(p As PaymentMethod)
        Logger.WriteTrace("SELNOTIA", "DoReprint {0}", PaymentMethodUtil.GetName(p))

        ' Must be set before RePrint, because CAT_SalesResult reads it to decide which field
        ' receives the returned transaction.
        _CAT.CurrentPaymentMethod = p
        Util.ExeTimer(10, Sub()
                              _CAT.RePrint()
                          End Sub)

    End Sub

    Private Sub CAT_SalesResult(sender As Object, e As CatDevice.SalesResultEventArgs)
        Logger.WriteTrace("SELNOTIA", "CAT_SalesResult CurrentPaymentMethod={0}", PaymentMethodUtil.GetName(_CAT.CurrentPaymentMethod))

        ' The branch is chosen by the method of the reprint that just finished, not by the
        ' window's _PaymentMethod.
        Select Case _CAT.CurrentPaymentMethod
            Case PaymentMethod.CreditCard
                _CAT_Tran = _CAT.GetCreditTransaction()
                ' SignRequired is cleared on each stored transaction before Check may print it as
                ' a receipt.
                _CAT_Tran.SignRequired = False
                Me.Dequeue()

            Case PaymentMethod.ContactlessEmv
                _CAT_TranContactless = _CAT.GetCreditTransaction()
                _CAT_TranContactless.SignRequired = False
                Me.Dequeue()

            Case PaymentMethod.UnionPay
                _CAT_TranUnionPay = _CAT.GetCreditTransaction()
                _CAT_TranUnionPay.SignRequired = False
                Me.Dequeue()

            Case Else
                ' Only this branch checks for Nothing before clearing SignRequired. Non-card and
                ' e-money methods can return no transaction, and Check handles that case.
                _CAT_Tran = _CAT.GetCreditTransaction()
                If _CAT_Tran IsNot Nothing Then
                    _CAT_Tran.SignRequired = False
                End If
                Me.Dequeue()
        End Select
    End Sub

    ''' <summary>
    ''' Advances the queue for every method without storing anything, so that method's field stays
    ''' Nothing.
    ''' </summary>
    Private Sub CAT_NoData(sender As Object, e As CatDevice.ErrorEventArgs)
        Logger.WriteTrace("SELNOTIA", "CAT_NoData CurrentPaymentMethod={0}", PaymentMethodUtil.GetName(_CAT.CurrentPaymentMethod))

        Select Case _CAT.CurrentPaymentMethod
            Case PaymentMethod.CreditCard
                Me.Dequeue()

            Case PaymentMethod.ContactlessEmv
                Me.Dequeue()

            Case PaymentMethod.UnionPay
                Me.Dequeue()

            Case Else
                Me.Dequeue()
        End Select

    End Sub

    Private Sub CAT_Cancel(sender As Object, e As CatDevice.CancelEventArgs)
        MessageWindow.ShowMessage("キャンセルしました")
        Me.CloseWindow()
    End Sub

    Private Sub CAT_Error(sender As Object, e As CatDevice.ErrorEventArgs)
        ' For contactless e-money, a settlement-incomplete receipt for the current transaction is
        ' printed before the error message.
        If PaymentMethodUtil.IsContactlessEmoneyPayment(_PaymentMethod) Then
            DeviceManager.GetPrinter().SettlementIncompleteReceipt(DataManager.GetInstance.TransactionData, _PaymentMethod)
        End If

        MessageWindow.ShowMessage(
            "エラーが発生したため中止しました。" & vbCr &
            "クレジット端末の画面を確認してください、" & vbCr &
            "またケーブルが接続されているか確認してください。")
        Me.CloseWindow()
    End Sub

    Private Sub CloseWindow()
        Logger.WriteTrace("SELNOTIA", "CreditResultCheckWindow CloseWindow")

        ' Detaching here stops later terminal events from reaching this window after it has
        ' closed.
        RemoveHandler _CAT.SalesCompleted, AddressOf CAT_SalesResult
        RemoveHandler _CAT.CancelCompleted, AddressOf CAT_Cancel
        RemoveHandler _CAT.ExecutionError, AddressOf CAT_Error
        Me.Close()
    End Sub

    ''' <summary>
    ''' Decides the outcome from the stored transactions, following the same three-way split used
    ''' when the queue was filled: card, contactless e-money, or any other method.
    ''' </summary>
    Private Sub Check()
        Dim dm = DataManager.GetInstance()

        If PaymentMethodUtil.IsCardPayment(_PaymentMethod) Then

            Dim cc = CheckOK(PaymentMethod.CreditCard, _CAT_Tran)
            Dim ce = CheckOK(PaymentMethod.ContactlessEmv, _CAT_TranContactless)
            Dim cu = CheckOK(PaymentMethod.UnionPay, _CAT_TranUnionPay)


            ' True for all three means no scheme has an unmatched slip, so nothing needs printing.
            If cc AndAlso ce AndAlso cu Then
                MessageWindow.ShowMessage("クレジットの決済は成立していませんでした。" & vbCr &
                                          "「復帰」ボタンを押し、有人レジで改めてお会計をしてください。")
                Me.Result = 1
            Else
                Dim slipNames As String = ""

                ' Counts the schemes whose slip could not be matched. For example, cc True, ce
                ' False, cu True gives 1: only the contactless receipt is printed, and
                ' TransactionData.PaymentMethod becomes ContactlessEmv. With two or more
                ' mismatches, the receipts are printed but PaymentMethod is left unchanged.
                Dim errorcount = {cc, ce, cu}.Count(Function(x) Not x)
                If Not cc Then
                    DeviceManager.GetPrinter().PrintCreditReceipt(_CAT_Tran)

                    slipNames = String.Format("「{0}」", PaymentMethodUtil.GetSlipHeaderName(PaymentMethod.CreditCard))
                    If errorcount = 1 Then
                        dm.TransactionData.PaymentMethod = PaymentMethod.CreditCard
                    End If

                End If
                If Not ce Then
                    DeviceManager.GetPrinter().PrintCreditReceipt(_CAT_TranContactless)

                    slipNames &= String.Format("「{0}」", PaymentMethodUtil.GetSlipHeaderName(PaymentMethod.ContactlessEmv))
                    If errorcount = 1 Then
                        dm.TransactionData.PaymentMethod = PaymentMethod.ContactlessEmv
                    End If

                End If
                If Not cu Then
                    DeviceManager.GetPrinter().PrintCreditReceipt(_CAT_TranUnionPay)

                    slipNames &= String.Format("「{0}」", PaymentMethodUtil.GetSlipHeaderName(PaymentMethod.UnionPay))
                    If errorcount = 1 Then
                        dm.TransactionData.PaymentMethod = PaymentMethod.UnionPay
                    End If

                End If
                Me.Result = 2
                MessageWindow.ShowMessage(
                    "クレジットの決済が成立している可能性があります。" & vbCr &
                    "印刷された" & slipNames & "を確認してください。")

            End If

        ElseIf PaymentMethodUtil.IsContactlessEmoneyPayment(_PaymentMethod) Then

            ' The e-money receipt is printed whenever data exists, whatever status the check
            ' returns.
            Dim emoneyOk = CheckEmoneyOK(_PaymentMethod, _CAT_Tran)
            If _CAT_Tran IsNot Nothing Then
                DeviceManager.GetPrinter().PrintEmoneyReprint(_CAT_Tran)
            Else
                MessageWindow.ShowMessage(
                    "印字データがありません" & vbCrLf &
                    "直前伝票データがないか" & vbCrLf &
                    "直前操作が残高照会でした"
                    )
            End If

            ' Codes 0 (no data) and 1 (settlement incomplete) are both treated as not settled.
            If emoneyOk <= 1 Then
                MessageWindow.ShowMessage(
                    PaymentMethodUtil.GetName(_PaymentMethod) & "の決済は成立していませんでした。" & vbCr &
                    "「復帰」ボタンを押し、有人レジで改めて" & vbCr &
                    "お会計をしてください。")
                Me.Result = 1
            ElseIf emoneyOk = 2 Then
                MessageWindow.ShowMessage(
                    PaymentMethodUtil.GetName(_PaymentMethod) & "決済が成立している可能性があります。" & vbCr &
                    "印刷された「" & PaymentMethodUtil.GetName(_PaymentMethod) & "取引伝票」を" & vbCr &
                    "確認してください"
                    )
                ' The transaction is kept on the shared transaction data for code 2 and code 3, so
                ' later steps can use it.
                DataManager.GetInstance.TransactionData.CreditTran = _CAT_Tran
                Me.Result = 2
            ElseIf emoneyOk = 3 Then
                MessageWindow.ShowMessage(
                    "エラーが発生したため中止しました。" & vbCr &
                    "クレジット端末の画面を確認してください。"
                    )
                DataManager.GetInstance.TransactionData.CreditTran = _CAT_Tran
                Me.Result = 3
            End If
        Else
            ' Same rule as the card case, but for one method: a matched or absent slip means not
            ' settled. Otherwise the slip is printed for the user to check.
            If CheckOK(_PaymentMethod, _CAT_Tran) Then
                MessageWindow.ShowMessage(
                    PaymentMethodUtil.GetName(_PaymentMethod) & "の決済は成立していませんでした。" & vbCr &
                    "「復帰」ボタンを押し、有人レジで改めてお会計をしてください。")
                Me.Result = 1

            Else

                DeviceManager.GetPrinter().PrintCreditReceipt(_CAT_Tran)

                MessageWindow.ShowMessage(
                    PaymentMethodUtil.GetName(_PaymentMethod) & "の決済が成立している可能性があります。" & vbCr &
                    "印刷された" & PaymentMethodUtil.GetSlipHeaderName(_PaymentMethod) & "の情報を確認してください")
                Me.Result = 2

            End If
        End If
        Me.CloseWindow()
    End Sub

    ''' <summary>
    ''' Returns True when there is nothing new to confirm: either no slip came back, or the slip
    ''' equals the most recent recorded transaction for this method and terminal number. It returns
    ''' False when no record exists or the record differs.
    ''' </summary>
    Private Function CheckOK(p As PaymentMethod, catct As CreditTransactionData) As Boolean
        Logger.WriteTrace("SELNOTIA", "Check PaymentMethod={0}", p)

        Dim lastcrtrn As CreditTransactionData
        Dim result As Boolean = False
        If catct IsNot Nothing Then
            lastcrtrn = DataManager.GetRecentCreditTransactions(p, catct.TerminalNo)
            If lastcrtrn IsNot Nothing Then
                result = CreditTranEquals(catct, lastcrtrn, (p = SELNOTIA.PaymentMethod.ContactlessEmv))
            Else
                result = False
            End If
        Else
            result = True
        End If

        Logger.WriteTrace("SELNOTIA", "CheckOK={0}", result)
        Return result
    End Function

    ''' <summary>
    ''' Maps e-money status to a code: 0 means no data, 1 means settlement incomplete, 2 means
    ''' complete, and 3 means processing incomplete. The checks run in that order, so processing
    ''' incomplete wins over settlement incomplete.
    ''' </summary>
    Private Function CheckEmoneyOK(p As PaymentMethod, catct As CreditTransactionData) As Integer
        Dim result As Integer = 0

        If catct IsNot Nothing Then
            If catct.IsProcessingIncomplete Then
                result = 3
                ' The ID and QuicPay test uses the window's own _PaymentMethod, not the parameter.
                ' For those two methods, processing incomplete is reported as not settled instead
                ' of as an error.
                If Me._PaymentMethod = SELNOTIA.PaymentMethod.ID OrElse
                     Me._PaymentMethod = SELNOTIA.PaymentMethod.QuicPay Then
                    result = 1
                End If
            ElseIf catct.IsSettlementIncomplete Then
                result = 1
            Else
                result = 2
            End If
        Else
            result = 0
        End If

        Return result
    End Function

    ''' <summary>
    ''' Two transactions count as equal when TrnDate, slip number, ChargeAmount and authorisation
    ''' number all match. The other logged fields are only written to the trace.
    ''' </summary>
    Private Function CreditTranEquals(ct1 As CreditTransactionData, ct2 As CreditTransactionData, contactless As Boolean) As Boolean
        Dim billedAmount = DataManager.GetInstance().TransactionData.BilledAmount
        Logger.WriteTrace("SELNOTIA", "ct1.SequenceNo={0} ct2.SequenceNo={1} ct1.TrnDate={2} ct2.TrnDate={3} ct1.SlipNo={4} ct2.SlipNo={5}ct1.ChargeAmount={6} ct2.ChargeAmount={7} ct1.MemberCode={8} ct2.MemberCode={9} ct1.AuthNo={10} ct2.AuthNo={11} PointUseBilledAmount={12}",
                          ct1.SequenceNo, ct2.SequenceNo, ct1.TrnDate, ct2.TrnDate, ct1.SlipNo, ct2.SlipNo, ct1.ChargeAmount, ct2.ChargeAmount, ct1.MemberCode, ct2.MemberCode, ct1.AuthNo, ct2.AuthNo, billedAmount)

        Dim SlipNo1 As String = ct1.SlipNo
        Dim SlipNo2 As String = ct2.SlipNo
        Dim AuthNo1 As String = ct1.AuthNo
        Dim AuthNo2 As String = ct2.AuthNo

        Dim SlipInteger1 As Int64 = 0
        Dim SlipInteger2 As Int64 = 0
        Dim AuthNoInteger1 As Int64 = 0
        Dim AuthNoInteger2 As Int64 = 0
        ' The numbers are normalised only when both sides parse as Int64, so leading zeros do not
        ' matter: "00123" and "123" both become "123". If either side fails to parse, the raw
        ' strings are compared.
        If Int64.TryParse(SlipNo1, SlipInteger1) AndAlso Int64.TryParse(SlipNo2, SlipInteger2) Then

            Logger.WriteTrace("SELNOTIA", "ParseSlipNo1 {0}→{1}", SlipNo1, SlipInteger1)
            Logger.WriteTrace("SELNOTIA", "ParseSlipNo2 {0}→{1}", SlipNo2, SlipInteger2)
            SlipNo1 = SlipInteger1.ToString()
            SlipNo2 = SlipInteger2.ToString()
        End If

        If Int64.TryParse(AuthNo1, AuthNoInteger1) AndAlso Int64.TryParse(AuthNo2, AuthNoInteger2) Then

            Logger.WriteTrace("SELNOTIA", "ParseAuthNo1 {0}→{1}", AuthNo1, AuthNoInteger1)
            Logger.WriteTrace("SELNOTIA", "ParseAuthNo2 {0}→{1}", AuthNo2, AuthNoInteger2)
            AuthNo1 = AuthNoInteger1.ToString()
            AuthNo2 = AuthNoInteger2.ToString()
        End If

        ' The comparison is exact. A differing slip number or amount, or a differing date, makes
        ' the slip look like a new transaction.
        Dim result As Boolean = (ct1.TrnDate = ct2.TrnDate AndAlso
                SlipNo1 = SlipNo2 AndAlso
                ct1.ChargeAmount = ct2.ChargeAmount AndAlso
                AuthNo1 = AuthNo2
                )

        Logger.WriteTrace("SELNOTIA", "Equals={0}", result)
        Return result

    End Function

End Class
