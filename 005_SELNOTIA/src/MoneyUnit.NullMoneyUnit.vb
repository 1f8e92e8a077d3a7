' Simulates a cash-handling unit with no hardware: deposit, payout and refund calls finish at once
' by invoking the callback. Test injects a deposit amount and raises DepositAmountChanged as if
' cash had been inserted. _Amount holds that simulated deposit and is cleared by AllowDeposit and
' FinishDeposit. _CashCount holds per-denomination stock that DepositInput and WithdrawInput
' change and GetCounts reports. InitMachine raises InitializeCompleted synchronously, so handlers
' must be attached before it is called.
Option Explicit On

Public Class NullMoneyUnit
    Inherits MoneyUnit


    Private _Amount As Integer
    ''' <summary>
    ''' Denominations in the same order as _CashCount and the cnt parameters, so index i of one
    ''' array always pairs with index i of the other.
    ''' </summary>
    Private ReadOnly CashValues() As Integer = {1, 5, 10, 50, 100, 500, 1000, 2000, 5000, 10000}
    ''' <summary>
    ''' The upper bound CashValues.Length - 1 gives ten zeroed slots; this relies on CashValues
    ''' being declared above, since field initializers run in declaration order.
    ''' </summary>
    Private _CashCount(CashValues.Length - 1) As Integer



    Public Overrides Sub AllowDeposit(callback As CallbackDelegate)
        ' Starts each deposit session from zero so that an amount set by an earlier Test call does
        ' not carry over.
        _Amount = 0
        If callback IsNot Nothing Then
            callback()
        End If
    End Sub

    Public Overrides Sub DisallowDeposit(callback As CallbackDelegate)
        If callback IsNot Nothing Then
            callback()
        End If
    End Sub

    ''' <summary>
    ''' The change argument is not used; the amount is cleared and the callback invoked.
    ''' </summary>
    Public Overrides Sub FinishDeposit(change As Integer, callback As CallbackDelegate)
        _Amount = 0
        If callback IsNot Nothing Then
            callback()
        End If
    End Sub

    Public Overrides Function GetControl() As Control
        Return Nothing
    End Function

    Public Overrides Function GetDepositAmount() As Integer
        Return _Amount
    End Function

    Public Overrides Sub InitLibrary()

    End Sub

    Public Overrides Sub InitMachine()
        RaiseInitializeCompleted(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub RepayDeposit(callback As CallbackDelegate)
        If callback IsNot Nothing Then
            callback()
        End If
    End Sub

    ''' <summary>
    ''' The counts are ignored and _CashCount is not reduced; only the callback runs.
    ''' </summary>
    Public Overrides Sub Withdrawal(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer, callback As CallbackDelegate)
        If callback IsNot Nothing Then
            callback()
        End If
    End Sub

    Public Overrides Sub TerminateLibrary()

    End Sub

    Friend Overrides Sub Test(amount As Integer)
        ' Sets the amount outright rather than adding to it, so calling Test(500) twice leaves
        ' GetDepositAmount at 500, not 1000.
        _Amount = amount
        RaiseDepositAmountChanged(Me, New MoneyEventArgs With {.Amount = amount})
    End Sub

    Public Overrides Sub Collect(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
        ' Blocks the calling thread for ten seconds, then raises CollectCompleted on that same
        ' thread.
        Threading.Thread.Sleep(10000)

        RaiseCollectCompleted(Me, New MoneyEventArgs With {.Count10 = cnt10,
                                     .Count50 = cnt50,
                                     .Count100 = cnt100,
                                     .Count500 = cnt500,
                                     .Count1000 = cnt1000})

    End Sub

    Public Overrides Sub DepositInput(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
        ' Adds to the running stock; a negative argument is not rejected and lowers the count.
        _CashCount(0) += cnt1
        _CashCount(1) += cnt5
        _CashCount(2) += cnt10
        _CashCount(3) += cnt50
        _CashCount(4) += cnt100
        _CashCount(5) += cnt500
        _CashCount(6) += cnt1000
        _CashCount(7) += cnt2000
        _CashCount(8) += cnt5000
        _CashCount(9) += cnt10000
    End Sub

    Public Overrides Sub WithdrawInput(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
        ' Subtracts with no floor, so withdrawing 3 of a denomination that holds 1 leaves -2.
        _CashCount(0) = _CashCount(0) - cnt1
        _CashCount(1) = _CashCount(1) - cnt5
        _CashCount(2) = _CashCount(2) - cnt10
        _CashCount(3) = _CashCount(3) - cnt50
        _CashCount(4) = _CashCount(4) - cnt100
        _CashCount(5) = _CashCount(5) - cnt500
        _CashCount(6) = _CashCount(6) - cnt1000
        _CashCount(7) = _CashCount(7) - cnt2000
        _CashCount(8) = _CashCount(8) - cnt5000
        _CashCount(9) = _CashCount(9) - cnt10000
    End Sub

    Public Overrides Function GetCounts() As String
        ' Pairs each count with its denomination by index. Starting from zero, DepositInput with
        ' cnt10 = 3 gives 1:0;5:0;10:3;50:0;... across all ten entries.
        Return String.Join(";", _CashCount.Select(Function(c, i) CashValues(i).ToString + ":" + c.ToString).ToArray)
    End Function

    Public Overrides Function GetDepositCounts() As String
        ' Same shape as GetCounts, but writes 0 for every denomination whatever _CashCount holds.
        Return String.Join(";", _CashCount.Select(Function(c, i) CashValues(i).ToString + ":" + 0.ToString).ToArray)
    End Function

    Public Overrides ReadOnly Property CollectMoneyCaps As String
        Get
            Return "1,5,10,50,100,500,1000,2000,5000,10000"
        End Get
    End Property
    Public Overrides ReadOnly Property AcceptMoneyCaps As String
        Get
            Return "1,5,10,50,100,500,1000,2000,5000,10000"
        End Get
    End Property
    Public Overrides ReadOnly Property SupportsReadCounts As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Function GetStatus() As String
        Return ""
    End Function
    Public Overrides ReadOnly Property ChangeExist As Boolean
        Get
            Return False
        End Get
    End Property
End Class
