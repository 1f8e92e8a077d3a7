''' <summary>
''' Ends cash acceptance and settles the transaction before payment is sent. If cash is unavailable,
''' or the MoneyUnit setting is "NONE", it goes straight to SendPayment. Otherwise it stops
''' deposits, and the DisallowDeposit callback records cash as the payment method, computes the
''' change, saves it and finishes the deposit. The FinishDeposit callback routes to CashChangeState
''' with SendPayment as its follow-on state when change is due, or directly to SendPayment
''' otherwise. Money unit errors save the transaction and go to Error.
''' </summary>
Public Class CashInsertEndState
    Inherits StateBase
    Private _CallbackEnabled As Boolean
    Private _Errors As String()

    Public Sub New()
        MyBase.New(ControlState.CashInsertEndState)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
        AddHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged

        _Errors = Nothing

        ' The comparison ignores case, so "None" or "none" also turns cash off for this
        ' transaction.
        If My.Settings.MoneyUnit.ToUpper() = "NONE" Then
            Dataman.CashAvailable = False
        End If

        ' Enabled before DisallowDeposit is requested so the callback of that request is not
        ' discarded.
        _CallbackEnabled = True

        If Dataman.CashAvailable Then
            MoneyUnit.DisallowDeposit(AddressOf DisallowDepositCallback)
        Else

            TransitState(ControlState.SendPayment, Nothing)

        End If
    End Sub

    Public Overrides Sub LeaveState()
        _CallbackEnabled = False
        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
        RemoveHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
    End Sub

    Private Sub UpdateChange()
        Dim tran As TransactionData = Dataman.TransactionData
        ' Example: 1,000 deposited against a bill of 780 gives change 220; with cash unavailable,
        ' cash is 0 and change becomes minus the billed amount.
        Dim cash As Integer = If(Dataman.CashAvailable, MoneyUnit.GetDepositAmount(), 0)
        Dim change As Integer = cash - tran.BilledAmount
        tran.PaymentMethod = PaymentMethod.Cash
        ' Choosing cash drops any credit transaction left on the record from an earlier payment
        ' choice.
        tran.CreditTran = Nothing
        tran.ChangedCash = change
        tran.InsertedCash = If(Dataman.CashAvailable, MoneyUnit.GetDepositAmount(), 0)
        Dataman.SaveTransaction()
    End Sub


    Private Sub DisallowDepositCallback()
        ' 状態遷移前に発生したコールバックの無視
        If _CallbackEnabled Then
            UpdateChange()

            Logger.WriteTrace("DEBUG", "DisallowDepositCallback")

            'ポップアップを表示
            If Dataman.TransactionData.ChangedCash > 0 Then
                WinCon.ShowProgressWindow()
            End If

            ' Change is not paid out here; when ChangedCash is positive, CashChangeState dispenses
            ' it after this callback.
            MoneyUnit.FinishDeposit(0, New MoneyUnit.CallbackDelegate(AddressOf FinishDepositCallback))
        End If
    End Sub

    Private Sub FinishDepositCallback()
        ' 状態遷移前に発生したコールバックの無視
        If _CallbackEnabled Then
            ' Zero or negative change, as with an exact payment, skips dispensing altogether.
            If Dataman.TransactionData.ChangedCash > 0 Then
                ' お釣りを放出 -> 支払い開始状態へ遷移する
                TransitState(ControlState.CashChangeState, ControlState.SendPayment)
            Else
                ' 支払い開始状態へ遷移する
                TransitState(ControlState.SendPayment, Nothing)
            End If
        End If
    End Sub

    Private Sub MoneyUnit_DepositAmountChanged(ByVal sender As Object, ByVal e As MoneyUnit.MoneyEventArgs)
        ' 一応コンソールに経過を表示しておく
        Logger.WriteTrace("DEBUG", "DepositAmountChanged2")
    End Sub

    Private Sub MoneyUnit_OnError(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)
        _Errors = New String() {e.Code, e.AdditionalInformation}
        Dataman.SaveTransaction()
        TransitState(ControlState.Error, _Errors)
    End Sub
End Class
