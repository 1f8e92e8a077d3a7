' Pays out the discrepancy recorded in the sales report and then tells the operator whether it was
' cleared. The constructor caches the difference and expected cash for display. Loaded starts a
' 500 ms timer that drives _MoneyUnit.TimerUpdate and subscribes to device errors, and Closed
' undoes both. Pressing WithdrawStart schedules the dispense; its callback logs the withdrawn
' amount, and EndFix re-checks the report before closing.
Imports System.Windows
Imports System.Windows.Threading

Public Class CashDifferenceWithdrawal

    Private _MoneyUnit As MoneyUnit
    Private _CashDifference As Integer
    Private _CashExpected As Integer
    Private _Exe As DispatcherTimer
    Private _Timer As DispatcherTimer

    Public Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()


        ' マネーユニット取得
        _MoneyUnit = DeviceManager.GetMoneyUnit

        ' 調整対象の金額を計算
        ' 売上報告データ
        Dim data As DataManager.SalesReportData = DataManager.GetInstance.GetSalesReport
        _CashDifference = data.DifferenceCash
        _CashExpected = data.ExpectedCash

        UpdateBinding(_MoneyUnit.GetDepositAmount)
    End Sub

    Private Sub CashDifferenceFixWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded


        Withdraw_2.Visibility = Visibility.Hidden
        Withdraw_1.Visibility = Visibility.Visible

        _Timer = New DispatcherTimer
        _Timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        _Timer.Start()

        AddHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        AddHandler _Timer.Tick, AddressOf Timer_Tick
    End Sub

    Private Sub CashDifferenceFixWindow_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        RemoveHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        _Timer.Stop()
        RemoveHandler _Timer.Tick, AddressOf Timer_Tick
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub EndFix()
        Dim message As String
        ' Judged on a fresh read of the sales report plus the coin and bill abnormal flags, not on
        ' the cached difference.
        If _MoneyUnit.AbnormalBalanceCoin OrElse _MoneyUnit.AbnormalBalanceBill OrElse DataManager.GetInstance.GetSalesReport().DifferenceCash <> 0 Then
            message = "違算は解消されませんでした。もう一度やりなおしてください。"
        Else
            message = "違算は解消されました。"
        End If
        MessageWindow.ShowMessage(message)

        Me.Close()
    End Sub


    Private Sub UpdateBinding(counts As Integer)
        Me.DataContext = New With {.Counts = counts, .CashDiffarence = _CashDifference, .CashDiffarenceABS = Math.Abs(_CashDifference), .CashExpected = _CashExpected}
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        _MoneyUnit.TimerUpdate()
    End Sub

    Private Sub _MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        If ConfirmWindow.ShowConfirm("操作はエラーになりました。", "リセット", "閉じる") Then
            DeviceManager.ResetDevices()
        End If
        ' The window closes whether or not the operator chose to reset the devices.
        Me.Close()
    End Sub

    Private Sub DifferenceDispense()
        _Exe = New DispatcherTimer
        _Exe.Interval = New TimeSpan(0, 0, 0, 0, 100)
        ' The dispense runs on a later dispatcher tick, and the handler stops the timer first so
        ' it fires only once.
        AddHandler _Exe.Tick, Sub()
                                  _Exe.Stop()
                                  ' _CashDifference is the value cached at construction, and the
                                  ' callback logs that same value.
                                  _MoneyUnit.DispenseChange(_CashDifference, AddressOf DispenseCallBackDelegate)
                              End Sub
        _Exe.Start()
    End Sub

    Private Sub DispenseCallBackDelegate()
        DataManager.GetInstance().LogDifferenceWithdraw(_CashDifference)

        EndFix()

    End Sub

    Private Sub WithdrawStart_Click(sender As Object, e As RoutedEventArgs) Handles WithdrawStart.Click
        Withdraw_2.Visibility = Visibility.Visible
        ' 差額を出す
        DifferenceDispense()
    End Sub

End Class
