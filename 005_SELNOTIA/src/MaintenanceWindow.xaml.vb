' Runs the maintenance screen. On load it refreshes data, subscribes to two money-unit events and
' sets notification panels from the money unit, credit terminal, printer and daily-closing state.
' Each button that opens a child dialog or changes the money unit is wrapped between
' KeylockMonitor.ManagementMode and KeylockMonitor.Disable, and most refresh the notifications
' afterwards. The cash-difference panel is recomputed by a dispatcher-queued check, so it changes
' only after the calling handler returns. Closing removes the event subscriptions, updates data
' and disables keylock monitoring.
Imports System.Windows
Imports System.Windows.Controls

Public Class MaintenanceWindow
    Inherits System.Windows.Window

    Private _MoneyUnit As MoneyUnit
    ''' <summary>
    ''' Loaded reads this flag, so it must be set through FromKeylock before the window is shown.
    ''' When true, Back is disabled and a keylock Operation event closes the window.
    ''' </summary>
    Private _FromKeylock As Boolean
    Private _CarryOverAmount As Integer

    Private _Dataman As DataManager

    ''' <summary>
    ''' These two flags cache the last abnormal-balance readings and are written only inside the
    ''' delegate queued by CashDifferenceCheck.
    ''' </summary>
    Private _AbnormalBill As Boolean
    Private _AbnormalCoin As Boolean

    Public Property FromKeylock As Boolean
        Set(v As Boolean)
            _FromKeylock = v
        End Set
        Get
            Return _FromKeylock
        End Get
    End Property

    Private Sub MaintenanceWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        _Dataman = DataManager.GetInstance
        _Dataman.UpdateNow()


        _MoneyUnit = DeviceManager.GetMoneyUnit
        AddHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        AddHandler _MoneyUnit.InitializeCompleted, AddressOf _MoneyUnit_InitializeCompleted

        ' The panel starts hidden and is shown only if the queued CashDifferenceCheck finds an
        ' abnormal balance or a nonzero difference.
        Me.CashDifferenceBox.Visibility = Windows.Visibility.Hidden

        UpdateNotifications()

        If _FromKeylock Then
            '開放中にキーロックを閉じた場合はボタンを無効にする。
            Me.BackButton.IsEnabled = False
        End If

        ' DisableClosing goes further than this: it hides the button entirely, whatever its
        ' enabled state.
        DailyClosingButton.IsEnabled = Not _Dataman.IsDailyClosingFinished

        If My.Settings.DisableClosing Then
            DailyClosingButton.Visibility = Windows.Visibility.Hidden
        End If

        ' A Clerk.Reload failure is only logged, so the rest of the screen still loads.
        Try
            Clerk.Reload()
        Catch ex As Exception
            Logger.WriteTrace("Maintenance", $"Clerk Reload ex={ex.ToString}")
        End Try

        _MoneyUnit.BuzzerOff()

        ' The check is queued on the dispatcher. It runs after Loaded returns, so it runs after
        ' the InitFailure branch below.
        CashDifferenceCheck()

        ' On init failure only the init-failure panel stays visible, and its button retries
        ' through ResetDevices.
        If _MoneyUnit.InitFailure Then
            Logger.WriteTrace("SELNOTIA", "MoneyUnit Init Failure")
            CashDifferenceBox.Visibility = Windows.Visibility.Hidden
            ErrorRecoveryBox.Visibility = Windows.Visibility.Hidden
            InitFailureBox.Visibility = Windows.Visibility.Visible
        Else
            InitFailureBox.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    Private Sub MaintenanceWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' The handlers are removed with the same AddressOf targets used in Loaded, so the money
        ' unit stops calling into this window once it closes.
        RemoveHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        RemoveHandler _MoneyUnit.InitializeCompleted, AddressOf _MoneyUnit_InitializeCompleted

        _Dataman.UpdateNow()

        KeylockMonitor.Disable()
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        Me.Close()
        ' The window closes first. Util.ExeTimer(10, ...) then defers the "MainCheck" notification
        ' to the window controller.
        Util.ExeTimer(10, Sub() WindowController.GetInstance.NotifyAction("MainCheck"))
    End Sub

    Private Sub ExitButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ExitButton.Click
        If ConfirmWindow.ShowConfirm("システムを終了してWindowsに戻りますか？", "はい", "いいえ") Then
            ' Carryover is saved only after daily closing and only when not open around the clock.
            ' The current counts string is wrapped in MoneyCountData, and its GetValue result is
            ' saved.
            If _Dataman.IsDailyClosingFinished AndAlso Not My.Settings.Open24Hrs Then
                Dim counts As MoneyUnit.MoneyCountData = New MoneyUnit.MoneyCountData(_MoneyUnit.GetCounts)
                DataManager.GetInstance.SaveCarryover(counts.GetValue)
            End If
            WindowController.GetInstance.CloseApplication()
        End If
    End Sub

    Private Sub PowerOffButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles PowerOffButton.Click
        If ConfirmWindow.ShowConfirm("システムを終了して電源を切りますか？", "はい", "いいえ") Then
            ' Uses the same carryover rule as ExitButton_Click. Util.Shutdown is called before the
            ' application closes.
            If _Dataman.IsDailyClosingFinished AndAlso Not My.Settings.Open24Hrs Then
                Dim counts As MoneyUnit.MoneyCountData = New MoneyUnit.MoneyCountData(_MoneyUnit.GetCounts)
                DataManager.GetInstance.SaveCarryover(counts.GetValue)
            End If
            Util.Shutdown()
            WindowController.GetInstance.CloseApplication()
        End If
    End Sub

    Private Sub DepositButton_Click(sender As Object, e As RoutedEventArgs) Handles DepositButton.Click
        ' Deposit is blocked while the money unit failed to initialize. History, config and report
        ' are not checked this way.
        If _MoneyUnit.InitFailure Then
            MessageWindow.ShowMessage("釣銭機との接続がされていません。")
            Return
        End If

        KeylockMonitor.ManagementMode()

        Dim win As MoneyManagementWindow = New MoneyManagementWindow
        win.ShowDialog()

        KeylockMonitor.Disable()
    End Sub

    Private Sub HistoryButton_Click(sender As Object, e As RoutedEventArgs) Handles HistoryButton.Click
        KeylockMonitor.ManagementMode()

        Dim win As HistoryWindow = New HistoryWindow
        ' ShowDialog waits until the history window closes, so Disable runs after it.
        win.ShowDialog()

        KeylockMonitor.Disable()
    End Sub

    Private Sub UpdateNotifications()
        ' UpdateStatus runs before any read so that each flag reflects fresh device state. The
        ' counts string is fetched once, so all four level checks judge the same snapshot.
        Dim moneyUnit As MoneyUnit = DeviceManager.GetMoneyUnit
        moneyUnit.UpdateStatus()
        Dim str As String = moneyUnit.GetCounts
        If moneyUnit.IsNearEnd(str) OrElse moneyUnit.IsEnd(str) Then
            Me.NearEmpty.Visibility = Windows.Visibility.Visible
        Else
            Me.NearEmpty.Visibility = Windows.Visibility.Collapsed
        End If

        If moneyUnit.IsNearFull(str) OrElse moneyUnit.IsFull(str) Then
            Me.NearFull.Visibility = Windows.Visibility.Visible
        Else
            Me.NearFull.Visibility = Windows.Visibility.Collapsed
        End If

        If moneyUnit.CleaningRequired Then
            Me.CleaningRequired.Visibility = Windows.Visibility.Visible
        Else
            Me.CleaningRequired.Visibility = Windows.Visibility.Collapsed
        End If

        If moneyUnit.RejectedBillExists Then
            Me.RejectExists.Visibility = Windows.Visibility.Visible
        Else
            Me.RejectExists.Visibility = Windows.Visibility.Collapsed
        End If

        If moneyUnit.ResetRequired Then
            Me.ErrorRecoveryBox.Visibility = Windows.Visibility.Visible
        Else
            Me.ErrorRecoveryBox.Visibility = Windows.Visibility.Collapsed
        End If

        Dim catDevice As CatDevice = DeviceManager.GetCreditTerminal
        catDevice.UpdateStatus()
        If catDevice.UpdateRequested Then
            Me.UpdateCAT.Visibility = Windows.Visibility.Visible
        Else
            Me.UpdateCAT.Visibility = Windows.Visibility.Collapsed
        End If

        Dim printer As ReceiptPrinter = DeviceManager.GetPrinter
        printer.UpdateStatus()
        ' Unlike the other panels, PaperEnd is Hidden rather than Collapsed, so its layout space
        ' is kept.
        If printer.PaperNearEnd OrElse printer.PaperEnd Then
            Me.PaperEnd.Visibility = Windows.Visibility.Visible
        Else
            Me.PaperEnd.Visibility = Windows.Visibility.Hidden
        End If

        ' This branch only disables the closing button and never re-enables it. Enabling happens
        ' in Loaded. With Open24Hrs the label text is replaced by the round-the-clock message.
        If _Dataman.IsDailyClosingFinished Then
            Me.DailyClosingButton.IsEnabled = False
            Me.AlreadyClosed.Visibility = Windows.Visibility.Visible
            If My.Settings.Open24Hrs Then
                AlreadyClosed.Text = "・締切済みです(24時を過ぎると" & vbCr & "　締切可能になります)"
            End If
        Else
            Me.AlreadyClosed.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub ConfigButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfigButton.Click
        KeylockMonitor.ManagementMode()
        Dim configWin As ConfigWindow = New ConfigWindow
        configWin.ShowDialog()
        UpdateNotifications()
        KeylockMonitor.Disable()
    End Sub

    Private Sub ReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ReportButton.Click
        KeylockMonitor.ManagementMode()
        Dim salesReport As SalesReportWindow = New SalesReportWindow
        salesReport.ShowDialog()
        UpdateNotifications()
        KeylockMonitor.Disable()
    End Sub

    Private Sub MoneyUnit_KeylockStatus(sender As Object, e As MoneyUnit.KeylockStatusEventArgs)
        ' The window closes only when it was opened from the keylock, is the active window and
        ' receives the Operation state. While a child dialog has focus, IsActive is false, so the
        ' window stays open.
        If _FromKeylock Then
            If Me.IsActive Then
                If e.LockState = KeylockState.Operation Then
                    Me.Close()
                End If
            End If
        End If

    End Sub

    Private Sub DailyClosingButton_Click(sender As Object, e As RoutedEventArgs) Handles DailyClosingButton.Click
        ' A zero-sales closing needs three things in order: a confirmation, a configured closing
        ' password and a PIN that matches it. Any refusal returns before ManagementMode, so the
        ' keylock state is never touched.
        If _Dataman.GetSalesReport.TotalSales = 0 Then
            If Not ConfirmWindow.ShowConfirm("売上が0円です。締切を行いますか？", "はい", "いいえ") Then
                Return
            End If

            If My.Settings.ClosingPassword = "" Then
                MessageWindow.ShowMessage("0円で締切するには0円締切用の暗証番号を設定してください。")
                Return
            End If

            If PinWindow.ShowPinInput("0円締切用の暗証番号を入力してください。") <> My.Settings.ClosingPassword Then
                MessageWindow.ShowMessage("暗証番号が一致しません。")
                Return
            End If
        End If

        KeylockMonitor.ManagementMode()

        ' DailyClosing = True puts the collect window into daily-closing mode. The cash check and
        ' notifications are refreshed after it closes because collection can change balances and
        ' the closing state.
        Dim dialog = New MoneyCollectWindow With {.DailyClosing = True}

        dialog.ShowDialog()
        CashDifferenceCheck()
        UpdateNotifications()

        KeylockMonitor.Disable()
    End Sub

    Private Sub CashDifferenceFixButton_Click(sender As Object, e As RoutedEventArgs) Handles CashDifferenceFixButton.Click
        KeylockMonitor.ManagementMode()
        ' The cash check is queued after Disable, so the panel's visibility changes only once this
        ' handler has finished.
        _MoneyUnit.CashDifferenceFix()
        UpdateNotifications()
        KeylockMonitor.Disable()
        CashDifferenceCheck()
    End Sub

    Private Sub CashDifferenceCheck()
        ' BeginInvoke returns at once and the lambda runs later on the UI thread. The panel shows
        ' if either abnormal flag is set or DifferenceCash is nonzero. For example, both flags
        ' false with DifferenceCash -500 shows it, while both false with 0 hides it.
        Me.Dispatcher.BeginInvoke(Sub()
                                      _AbnormalBill = _MoneyUnit.AbnormalBalanceBill
                                      _AbnormalCoin = _MoneyUnit.AbnormalBalanceCoin
                                      Dim data = _Dataman.GetSalesReport
                                      Logger.WriteTrace("Maintenance", "Abill={0}, Acoin={1}, Cash={2}, ExpectedCash={3}, DifferenceCash={4}", _AbnormalBill, _AbnormalCoin, data.Cash, data.ExpectedCash, data.DifferenceCash)
                                      If _AbnormalCoin OrElse _AbnormalBill OrElse data.DifferenceCash <> 0 Then
                                          Logger.WriteTrace("Maintenance", "CashDifferenceBox Visible")
                                          CashDifferenceBox.Visibility = Visibility.Visible
                                          ' When both flags are set, only the coin unit's
                                          ' detection is logged.
                                          If _AbnormalCoin Then
                                              Logger.WriteTrace("硬貨釣銭機", "在高異常検知")
                                          ElseIf _AbnormalBill Then
                                              Logger.WriteTrace("紙幣釣銭機", "在高異常検知")
                                          End If
                                      Else
                                          Logger.WriteTrace("Maintenance", "CashDifferenceBox Hidden")
                                          CashDifferenceBox.Visibility = Visibility.Hidden
                                      End If
                                  End Sub)
    End Sub

    Private Sub ErrorRecoveryButton_Click(sender As Object, e As RoutedEventArgs) Handles ErrorRecoveryButton.Click
        ' Guidance is shown only where the money unit supports it, but the reset confirmation
        ' appears either way. Only the first button triggers ResetDevices.
        If _MoneyUnit.CanUseErrorGuidance Then
            _MoneyUnit.ShowErrorGuidance()
        End If

        If ConfirmWindow.ShowConfirm("ガイダンスが表示された場合は操作手順にしたがって" & vbCrLf & "エラーの原因を取り除いてください。" & vbCrLf & "リセットボタンを押すと機器をリセットします。", "リセット", "閉じる") Then
            DeviceManager.ResetDevices()
        End If
    End Sub

    Private Sub _MoneyUnit_InitializeCompleted(sender As Object, e As EventArgs)
        ' Refreshes the panels once the money unit reports initialization complete, since its
        ' status and counts may have changed.
        UpdateNotifications()
    End Sub

    Private Sub InitFailureRecoverButton_Click(sender As Object, e As RoutedEventArgs) Handles InitFailureRecoverButton.Click
        Logger.WriteTrace("SELNOTIA", "InitFailureRecoveryButton Click")

        MessageWindow.ShowMessage("機器をリセットします。")
        ' InitFailure is re-read right after ResetDevices returns. On success the panel is hidden
        ' and both notifications and the cash check are refreshed. On failure the panel stays and
        ' the attempt is only logged.
        DeviceManager.ResetDevices()

        If Not _MoneyUnit.InitFailure Then
            Logger.WriteTrace("SELNOTIA", "MoneyUnit Init Recovery")
            MessageWindow.ShowMessage("復旧しました。")
            InitFailureBox.Visibility = Visibility.Hidden
            UpdateNotifications()
            CashDifferenceCheck()
        Else
            Logger.WriteTrace("SELNOTIA", "MoneyUnit Init Failure")
        End If

    End Sub

End Class
