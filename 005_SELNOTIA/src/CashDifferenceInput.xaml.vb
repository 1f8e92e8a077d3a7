' Guides an operator through clearing a cash discrepancy by taking inserted cash and, if the sales
' report still shows a positive difference afterwards, paying that amount back out. The
' constructor caches the difference and expected cash from the report. UpdateBinding republishes
' those values with the current deposit total. Loaded makes the timer, deposit and error
' subscriptions, and Closed removes them. Each finishing path ends in EndFix, which re-checks the
' report before closing.
Imports System.Windows
Imports System.Windows.Threading

Public Class CashDifferenceInput
    Private _MoneyUnit As MoneyUnit
    Private _CashDifference As Integer
    Private _CashExpected As Integer
    ''' <summary>
    ''' _Exe is a one-shot timer that defers each dispense to a later dispatcher tick, while _Timer
    ''' polls the money unit for as long as the window is open.
    ''' </summary>
    Private _Exe As DispatcherTimer
    Private _Timer As DispatcherTimer

    Public Sub New()
        InitializeComponent()

        Insert_1.Visibility = Visibility.Hidden
        Insert_2.Visibility = Visibility.Hidden
        DispenseExcess.Visibility = Visibility.Hidden


        ' マネーユニット取得
        _MoneyUnit = DeviceManager.GetMoneyUnit

        ' 調整対象の金額を計算
        ' 売上報告データ
        Dim data As DataManager.SalesReportData = DataManager.GetInstance.GetSalesReport
        _CashDifference = data.DifferenceCash
        _CashExpected = data.ExpectedCash

        UpdateBinding(_MoneyUnit.GetDepositAmount)
    End Sub

    Private Sub CashDifferenceFixWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Insert_2.Visibility = Visibility.Hidden
        Insert_1.Visibility = Visibility.Visible


        _Timer = New DispatcherTimer
        _Timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        _Timer.Start()

        AddHandler _MoneyUnit.DepositAmountChanged, AddressOf _MoneyUnit_DepositAmountChanged

        AddHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        AddHandler _Timer.Tick, AddressOf Timer_Tick
    End Sub

    Private Sub CashDifferenceFixWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler _MoneyUnit.DepositAmountChanged, AddressOf _MoneyUnit_DepositAmountChanged

        RemoveHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        RemoveHandler _Timer.Tick, AddressOf Timer_Tick
        _Timer.Stop()
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub EndFix()
        Dim message As String
        ' Reads the sales report again instead of using the cached _CashDifference, so the verdict
        ' reflects the state after the deposit or dispense. A nonzero difference of either sign,
        ' or an abnormal coin or bill balance, counts as unresolved.
        If _MoneyUnit.AbnormalBalanceCoin OrElse _MoneyUnit.AbnormalBalanceBill OrElse DataManager.GetInstance.GetSalesReport().DifferenceCash <> 0 Then
            message = "違算は解消されませんでした。もう一度やりなおしてください。"
        Else
            message = "違算は解消されました。"
        End If
        MessageWindow.ShowMessage(message)

        Me.Close()
    End Sub


    Private Sub UpdateBinding(counts As Integer)
        ' A fresh anonymous object replaces the DataContext each time, so every binding re-reads.
        ' CashDiffarenceABS gives the unsigned amount, e.g. -300 becomes 300.
        Me.DataContext = New With {.Counts = counts, .CashDiffarence = _CashDifference, .CashDiffarenceABS = Math.Abs(_CashDifference), .CashExpected = _CashExpected}
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        _MoneyUnit.TimerUpdate()
    End Sub

    Private Sub _MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs)
        ' Totals the reported piece counts by denomination, e.g. one 1000 note and three 100 coins
        ' give 1300.
        Dim counts As Integer = e.Count10000 * 10000 + e.Count5000 * 5000 + e.Count2000 * 2000 + e.Count1000 * 1000 + e.Count500 * 500 + e.Count100 * 100 + e.Count50 * 50 + e.Count10 * 10 + e.Count5 * 5 + e.Count1

        ' Once any deposit is reported, the back button is hidden, so the insert step can no
        ' longer be left that way.
        InsertBackButton.Visibility = Visibility.Hidden

        UpdateBinding(counts)
    End Sub

    Private Sub _MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        If ConfirmWindow.ShowConfirm("操作はエラーになりました。", "リセット", "閉じる") Then
            DeviceManager.ResetDevices()
        End If
        Me.Close()
    End Sub

    Private Sub DepositDifferenceCheck()
        Dim diff As Integer = DataManager.GetInstance.GetSalesReport().DifferenceCash
        ' A positive difference, e.g. 300, shows the dispense panel for that amount. Zero or a
        ' negative value goes straight to EndFix, which reports success only for zero.
        If diff > 0 Then
            _CashDifference = diff
            UpdateBinding(_MoneyUnit.GetDepositAmount)
            DispenseExcess.Visibility = Visibility.Visible
        Else
            EndFix()
        End If
    End Sub

    Private Sub DifferenceDispense()
        ' Stopping a still-pending timer keeps repeated clicks from queuing a second dispense. The
        ' tick handler also stops its own timer first, so it fires once.
        If _Exe IsNot Nothing Then _Exe.Stop()
        _Exe = New DispatcherTimer
        _Exe.Interval = New TimeSpan(0, 0, 0, 0, 100)
        AddHandler _Exe.Tick, Sub()
                                  _Exe.Stop()
                                  _MoneyUnit.DispenseChange(_CashDifference, AddressOf DispenseCallBackDelegate)
                              End Sub
        _Exe.Start()
    End Sub

    Private Sub DispenseCallBackDelegate()
        DataManager.GetInstance().LogDifferenceWithdraw(_CashDifference)
        EndFix()
    End Sub

    Private Sub DispenseExcessNextButton_Click(sender As Object, e As RoutedEventArgs) Handles DispenseExcessNextButton.Click
        DifferenceDispense()
    End Sub

    Private Sub PaymentEnd_Click(sender As Object, e As RoutedEventArgs)
        ' 集金ログ
        DataManager.GetInstance.LogDifferenceCollect(_MoneyUnit.GetDepositAmount)
        _MoneyUnit.DisallowDeposit(Nothing)
        _MoneyUnit.FinishDeposit(0, Nothing)
        DepositDifferenceCheck()
    End Sub
    Private Sub PaymentStart_Click(sender As Object, e As RoutedEventArgs) Handles PaymentStart.Click

        Insert_2.Visibility = Visibility.Visible

        _MoneyUnit.Hoju()
        UpdateBinding(_MoneyUnit.GetDepositAmount)
    End Sub
    Private Sub InsertBackButton_Click(sender As Object, e As RoutedEventArgs) Handles InsertBackButton.Click
        _MoneyUnit.DisallowDeposit(Nothing)
        _MoneyUnit.FinishDeposit(0, Nothing)
        Insert_2.Visibility = Visibility.Hidden
        Insert_2.Visibility = Visibility.Hidden
    End Sub
End Class
