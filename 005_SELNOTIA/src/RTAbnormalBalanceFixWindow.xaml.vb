' A cash-discrepancy fix window that drives a money unit through clearing and refilling the cash,
' collecting any deposit, and then paying out any remaining positive difference. Collect_1,
' Collect_2, Collect_3 and DispenseExcess are panels that are made visible in that order as the
' steps advance. A 0.5 s polling timer calls TimerUpdate while the window is open, and the
' deposit-changed and error events from the shared money unit update the window. _CashDifference
' is the state shared by the steps: it is read from the sales report at construction, refreshed
' after deposit, and is the amount dispensed. Every finishing path goes through EndFix, which
' reports the result and closes.
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class RTAbnormalBalanceFixWindow

    Private _MoneyUnit As MoneyUnit

    ''' <summary>
    ''' Snapshot of the sales report taken in the constructor and shown via UpdateBinding; only
    ''' _CashDifference is refreshed later, in DepositDifferenceCheck.
    ''' </summary>
    Private _CashDifference, _CashExpected As Integer

    '手入力フラグ(手入力による返金の際は払出後の違算チェックせずに終了する)
    Private _AllowDeposit As Boolean


    Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _MoneyUnit = DeviceManager.GetMoneyUnit

        Dim SRdata = DataManager.GetInstance.GetSalesReport

        _CashDifference = SRdata.DifferenceCash
        _CashExpected = SRdata.ExpectedCash

        UpdateBinding(_MoneyUnit.GetDepositAmount)

    End Sub


    Private Sub CashDifferenceFixWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Collect_1.Visibility = Visibility.Visible
        Collect_2.Visibility = Visibility.Hidden
        Collect_3.Visibility = Visibility.Hidden
        DispenseExcess.Visibility = Visibility.Hidden

        _Timer = New DispatcherTimer
        ' 5,000,000 ticks of 100 ns gives 0.5 s between each poll of the money unit.
        _Timer.Interval = New TimeSpan(5000000)
        _Timer.Start()


        ' Subscribed on Loaded and removed in Closed with the same AddressOf targets, so the
        ' shared money unit stops calling into this window once it closes.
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

    ' 戻るボタン処理
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)

        Close()

    End Sub

    ' 違算終了処理
    Private Sub EndFix()

        ' The fix counts as failed if either device flag is still True or the sales report still
        ' shows a nonzero difference; the window closes in both cases.
        If _MoneyUnit.AbnormalBalanceCoin = True OrElse _MoneyUnit.AbnormalBalanceBill = True OrElse
           DataManager.GetInstance.GetSalesReport.DifferenceCash <> 0 Then

            MessageWindow.ShowMessage("違算は解消されませんでした。もう一度やりなおしてください。")

        Else

            MessageWindow.ShowMessage("違算は解消されました。")

        End If

        Close()

    End Sub

    ' 画面表示を更新する
    Private Sub UpdateBinding(ByVal counts As Integer)
        ' Replaces the whole DataContext with a new anonymous object, so every binding refreshes
        ' at once; for example, a difference of -300 binds CashDiffarenceABS as 300.
        Me.DataContext = New With {
            .Counts = counts,
            .CashDiffarence = _CashDifference,
            .CashDiffarenceABS = Math.Abs(_CashDifference),
            .CashExpected = _CashExpected}
    End Sub

    ' 入金状態の読み取り
    Private _Timer As DispatcherTimer


    Private Sub Timer_Tick(sender As Object, e As EventArgs)

        _MoneyUnit.TimerUpdate()

    End Sub

    ' 入金による入金額更新
    Private Sub _MoneyUnit_DepositAmountChanged(ByVal sender As Object, ByVal e As MoneyUnit.MoneyEventArgs)

        ' Turns per-denomination counts into an amount; for example, 2 of Count1000 and 3 of
        ' Count100 give 2300.
        Dim total As Integer = e.Count10000 * 10000 +
                    e.Count5000 * 5000 +
                    e.Count2000 * 2000 +
                    e.Count1000 * 1000 +
                    e.Count500 * 500 +
                    e.Count100 * 100 +
                    e.Count50 * 50 +
                    e.Count10 * 10 +
                    e.Count5 * 5 +
                    e.Count1

        ' After the first deposit is reported, the button that returns inserted cash is hidden.
        InsertCashBackButton.Visibility = Visibility.Hidden

        UpdateBinding(total)

    End Sub

    ' エラーの場合
    Private Sub _MoneyUnit_OnError(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)

        '返金中にエラーだった場合
        If Collect_3.Visibility = Visibility.Visible Then

            ' Errors are acted on only while Collect_3 is visible; choosing Reset resets the
            ' devices first, and either choice closes the window.
            If ConfirmWindow.ShowConfirm(
              "操作はエラーになりました。",
              "リセット", "閉じる") Then

                Call DeviceManager.ResetDevices()

            End If

            Close()

        End If

    End Sub

    ' 不足金が発生しているかチェックする
    Private Sub DepositDifferenceCheck()

        '違算差異を再チェック
        Dim dif As Integer = DataManager.GetInstance.GetSalesReport.DifferenceCash

        ' Checks the difference again after the deposit is settled; for example, 1500 shows the
        ' DispenseExcess panel and 1500 is later dispensed, while 0 or a negative value ends the
        ' fix right away.
        If dif > 0 Then
            '更に入れる必要がある場合
            _CashDifference = dif

            '画面表示更新
            UpdateBinding(_MoneyUnit.GetDepositAmount)
            DispenseExcess.Visibility = Visibility.Visible

        Else

            EndFix()

        End If

    End Sub

    Private _Exe As DispatcherTimer
    Private Sub DifferenceDispense()

        _Exe = New DispatcherTimer
        _Exe.Interval = New TimeSpan(0, 0, 0, 0, 100)

        ' A one-shot 100 ms timer that stops itself before dispensing, so the click handler
        ' returns before the device call runs on the dispatcher.
        AddHandler _Exe.Tick,
            Sub()

                _Exe.Stop()

                ' The callback logs and ends the fix once dispensing reports back.
                _MoneyUnit.DispenseChange(_CashDifference, AddressOf DispenseCallBackDelegate)

            End Sub

        _Exe.Start()

    End Sub

    Private Sub DispenseCallBackDelegate()

        DataManager.GetInstance.LogDifferenceWithdraw(_CashDifference)

        EndFix()

    End Sub

    ' 預かりの精算
    Private Sub DispenseExcessNextButton_Click(sender As Object, e As RoutedEventArgs) Handles DispenseExcessNextButton.Click

        ' Disabled so a second click cannot queue another dispense; it is not re-enabled because
        ' dispensing always ends in EndFix, which closes the window.
        DispenseExcessNextButton.IsEnabled = False

        DifferenceDispense()

    End Sub

    ' お預かり精算終了
    Private Sub PaymentEnd_Click(sender As Object, e As RoutedEventArgs)

        ' The deposit amount is logged before FinishDeposit and the difference re-check run.
        DataManager.GetInstance.LogDifferenceCollect(_MoneyUnit.GetDepositAmount)

        '手入力返金可とする
        _MoneyUnit.DisallowDeposit(Nothing)

        'リサイクル分を現金化
        _MoneyUnit.FinishDeposit(0, Nothing)

        '今の差異額をチェック
        Call DepositDifferenceCheck()

    End Sub


    Private Sub AllCollectButton_Click(sender As Object, e As RoutedEventArgs) Handles AllCollectButton.Click

        CollectCompButton.IsEnabled = False
        Collect_2.Visibility = Visibility.Visible

        Dim ResetTimer As New DispatcherTimer()
        ' Same one-shot deferral as DifferenceDispense, so Collect_2 is shown before the collect
        ' call runs.
        ResetTimer.Interval = TimeSpan.FromMilliseconds(100)

        AddHandler ResetTimer.Tick,
            Sub()

                _MoneyUnit.Collect(9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999)

                ' The completion step is only allowed after Collect has returned.
                CollectCompButton.IsEnabled = True

                ResetTimer.Stop()

            End Sub

        ResetTimer.Start()

    End Sub

    Private Sub CollectCompButton_Click(sender As Object, e As RoutedEventArgs) Handles CollectCompButton.Click

        Collect_3.Visibility = Visibility.Visible

        _MoneyUnit.Hoju()

        ' Refreshes the amount shown after Hoju.
        UpdateBinding(_MoneyUnit.GetDepositAmount)

    End Sub

    Private Sub InsertCashBackButton_Click(sender As Object, e As RoutedEventArgs) Handles InsertCashBackButton.Click

        '手入力返金可とする
        _MoneyUnit.DisallowDeposit(Nothing)

        'リサイクル分を現金化
        _MoneyUnit.FinishDeposit(0, Nothing)

        'コレクトトレイクリア済みのためコレクト画面1に戻るだけでよい
        Collect_3.Visibility = Visibility.Hidden
        ' Hiding Collect_3 also turns off error handling in _MoneyUnit_OnError, which checks that
        ' panel.
        Collect_2.Visibility = Visibility.Visible

    End Sub
End Class
