' Runs a deposit session on the money unit and shows the running counts and yen amounts for each
' denomination. On load it enables only the denominations the unit accepts, starts a half-second
' timer whose ticks call the unit's TimerUpdate, and subscribes to its deposit and error events.
' Start refills the unit and enters the started state unless a reset or error was flagged. Stop
' closes deposit, logs the total, prints a receipt and logs overflow. The error handler and Closed
' return the window to idle or detach it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class MoneyDepositWindow


    Private Timer As DispatcherTimer
    Private _MoneyUnit As MoneyUnit
    Private _Started As Boolean
    Private _Counts As String
    Private _MoneyUnitError As Boolean

    Private Sub MoneyDepositWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me._MoneyUnit = DeviceManager.GetMoneyUnit()

        ' The arrays are matched by index, so denoms(i) must name the value of Labels(i) and
        ' CLabels(i).
        Dim denoms = New String() {"1", "5", "10", "50", "100", "500", "1000", "2000", "5000", "10000"}
        Dim Labels = New Label() {P1, P5, P10, P50, P100, P500, P1000, P2000, P5000, P10000}
        Dim CLabels = New Label() {C1, C5, C10, C50, C100, C500, C1000, C2000, C5000, C10000}

        ' Matching is exact string comparison, so an entry such as " 5" with a space would leave
        ' the 5 labels disabled.
        Dim permitted = _MoneyUnit.AcceptMoneyCaps.Split(","c)

        For i As Integer = 0 To Labels.Length - 1
            If Array.IndexOf(permitted, denoms(i)) >= 0 Then
                Labels(i).IsEnabled = True
                CLabels(i).IsEnabled = True
            Else
                Labels(i).IsEnabled = False
                CLabels(i).IsEnabled = False
            End If
        Next

        Timer = New DispatcherTimer
        ' TimeSpan ticks are 100 ns, so 5,000,000 ticks gives 0.5 seconds.
        Timer.Interval = New TimeSpan(50 * 100000)
        Timer.Start()

        ' Tick is raised on this same dispatcher thread, so it cannot run before Loaded finishes
        ' attaching the handlers.
        AddHandler _MoneyUnit.DepositAmountChanged, AddressOf _MoneyUnit_DepositAmountChanged
        AddHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        AddHandler Timer.Tick, AddressOf Timer_Tick
    End Sub

    Private Sub MoneyDepositWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Detaching stops later events from the unit reaching this closed window.
        RemoveHandler _MoneyUnit.DepositAmountChanged, AddressOf _MoneyUnit_DepositAmountChanged
        RemoveHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        RemoveHandler Timer.Tick, AddressOf Timer_Tick
        Timer.Stop()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        _MoneyUnit.TimerUpdate()
    End Sub

    Private Sub _MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs)
        C10000.Content = e.Count10000.ToString + "枚"
        C5000.Content = e.Count5000.ToString + "枚"
        C2000.Content = e.Count2000.ToString + "枚"
        C1000.Content = e.Count1000.ToString + "枚"
        C500.Content = e.Count500.ToString + "枚"
        C100.Content = e.Count100.ToString + "枚"
        C50.Content = e.Count50.ToString + "枚"
        C10.Content = e.Count10.ToString + "枚"
        C5.Content = e.Count5.ToString + "枚"
        C1.Content = e.Count1.ToString + "枚"

        P10000.Content = (e.Count10000 * 10000).ToString + "円"
        P5000.Content = (e.Count5000 * 5000).ToString + "円"
        P2000.Content = (e.Count2000 * 2000).ToString + "円"
        P1000.Content = (e.Count1000 * 1000).ToString + "円"
        P500.Content = (e.Count500 * 500).ToString + "円"
        P100.Content = (e.Count100 * 100).ToString + "円"
        P50.Content = (e.Count50 * 50).ToString + "円"
        P10.Content = (e.Count10 * 10).ToString + "円"
        P5.Content = (e.Count5 * 5).ToString + "円"
        P1.Content = (e.Count1).ToString + "円"

        ' For example, 2 × 1000 and 3 × 100 with all other counts zero gives 2300.
        Dim total = e.Count10000 * 10000 + e.Count5000 * 5000 + e.Count2000 * 2000 + e.Count1000 * 1000 + e.Count500 * 500 + e.Count100 * 100 + e.Count50 * 50 + e.Count10 * 10 + e.Count5 * 5 + e.Count1
        PTotal.Content = total.ToString + "円"
    End Sub

    Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs) Handles StartButton.Click
        ' 釣銭機の操作を開始

        If _MoneyUnit.IsResidual Then
            MessageWindow.ShowMessage("出金口の貨幣を取り除いてください")
            Return
        End If

        ' _MoneyUnitError is cleared first so an error from an earlier session does not block this
        ' one; it is set only by _MoneyUnit_OnError.
        If Not _Started Then
            _MoneyUnitError = False
            _MoneyUnit.ResetRequired = False

            _MoneyUnit.Hoju()                               ' 補充開始

            _Counts = _MoneyUnit.GetCounts()                ' 枚数取得

            ' The window enters the started state only if neither Hoju nor GetCounts left
            ' ResetRequired or _MoneyUnitError set.
            If Not _MoneyUnit.ResetRequired And Not _MoneyUnitError Then
                StartButton.IsEnabled = False
                _Started = True
                StopButton.IsEnabled = True
                CancelButton.IsEnabled = False

                ProgressMessage.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub StopButton_Click(sender As Object, e As RoutedEventArgs) Handles StopButton.Click
        ' 釣銭機の操作を停止
        If _Started Then                                   ' 停止は1回だけであること  

            ' 入金口から本体・金庫への回収を行う
            _MoneyUnit.DisallowDeposit(Nothing)                   ' この時点で、貨幣数が確定している筈
            ' Counts are read after deposit is disallowed and before FinishDeposit collects the
            ' coins.
            Dim count = _MoneyUnit.GetDepositCounts()             ' 入金カウントの取得 

            _MoneyUnit.FinishDeposit(0, Nothing)                  ' レジカウントと出金ナシで入金終了(回収)
            Dim data = New MoneyUnit.MoneyCountData(count)

            Dim total = data.GetValue()
            ' A zero total skips both the database record and the receipt.
            If total <> 0 Then
                ' データベースに記録
                DataManager.GetInstance().LogDeposit(total)

                ' 領収書印字
                Dim printer = DeviceManager.GetPrinter()
                printer.PrintDepositAndWithdrawReport(True, False, data.C1, data.C5, data.C10, data.C50, data.C100, data.C500, data.C1000, data.C2000, data.C5000, data.C10000)
            End If

            ' Overflow is checked even when nothing was deposited.
            Dim quantity_overflow = _MoneyUnit.GetOverflow()
            If quantity_overflow > 0 Then
                ' データベースに記録
                DataManager.GetInstance().LogOverflow(quantity_overflow)
            End If

            ' These button states mirror those that StartButton_Click sets, allowing a new session
            ' or closing.
            _Started = False
            StartButton.IsEnabled = True
            StopButton.IsEnabled = False
            CancelButton.IsEnabled = True
            ProgressMessage.Visibility = Visibility.Hidden

        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Cancel closes the window only while no session is running.
        If Not _Started Then
            Me.Close()
        End If
    End Sub

    Private Sub _MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        ' Devices are reset only if the user picks the first choice; either way, the window
        ' returns to idle.
        If ConfirmWindow.ShowConfirm("操作はエラーになりました。", "リセット", "閉じる") Then
            DeviceManager.ResetDevices()
        End If

        _Started = False
        _MoneyUnitError = True
        StartButton.IsEnabled = True
        StopButton.IsEnabled = False
        CancelButton.IsEnabled = True
        ProgressMessage.Visibility = Visibility.Hidden
    End Sub
End Class
