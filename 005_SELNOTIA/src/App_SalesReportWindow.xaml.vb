' Shows the day's sales report from DataManager and lets the operator print it, reset it, or ask
' the credit terminal for its own totals or closing. On load, the window collapses grid rows for
' payment types that the terminal or settings don't offer. It also collapses offline rows when no
' offline transactions exist. A terminal request runs through events: a button handler sets
' _DoReport, disables both terminal buttons, shows the message panel, starts a 30-second timer and
' subscribes to the terminal's events. Whichever completion, error or cancel handler then fires
' stops the timer, shows the outcome, unsubscribes and re-enables the buttons.
Imports System.Windows
Imports System.Windows.Threading

Public Class SalesReportWindow
    ''' <summary>
    ''' Report bound as DataContext and printed; it is replaced after a reset so the binding shows
    ''' the new totals.
    ''' </summary>
    Private _Report As DataManager.SalesReportData
    Private _Dataman As DataManager
    ''' <summary>
    ''' Recreated by CreditTimerStart for each terminal request; it only shows a slow-progress
    ''' message and does not end the request.
    ''' </summary>
    Private _CreditMessageTimer As DispatcherTimer
    ''' <summary>
    ''' Terminal whose events are subscribed during a request, kept so CAT_EventRemove detaches the
    ''' handlers from the same object.
    ''' </summary>
    Private _CatDevice As CatDevice
    ''' <summary>
    ''' True while a terminal request is outstanding, so a second click cannot start another request
    ''' or attach the handlers twice.
    ''' </summary>
    Private _DoReport As Boolean = False

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        Me.Close()
    End Sub

    Private Sub SalesReportWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Me._Dataman = DataManager.GetInstance
        Me._Report = Me._Dataman.GetSalesReport
        Me.DataContext = Me._Report
        Me._DoReport = False

        'クレジットがセットアップされていない場合は行を削除
        'オフライン取引がない場合は行を削除
        Dim isCredit, isJDebit, isUnionPay As Boolean
        ' The three flags stay False unless both CAT and credit are enabled, so every card row is
        ' hidden in that case.
        If DeviceManager.IsCatEnabled AndAlso DeviceManager.IsCreditEnabled Then
            Dim methods = DeviceManager.GetCreditTerminal.GetSupportedPaymentMethods
            isCredit = methods.Contains(PaymentMethod.CreditCard)
            isJDebit = methods.Contains(PaymentMethod.DebitCard)
            isUnionPay = methods.Contains(PaymentMethod.UnionPay)
        End If
        ' Each payment type follows the same pattern: if it is unsupported, both its main and
        ' offline rows are hidden; if it is supported with zero offline transactions, only the
        ' offline row is hidden. Height 0 collapses a row without removing it from the grid.
        If Not isCredit Then
            Me.CreditRow.Height = New GridLength(0)
            Me.CreditOffRow.Height = New GridLength(0)
        ElseIf Me._Report.NumOfCreditTransOffline = 0 Then
            Me.CreditOffRow.Height = New GridLength(0)
        End If
        If Not isJDebit Then
            Me.JDebitRow.Height = New GridLength(0)
            Me.JDebitOffRow.Height = New GridLength(0)
        ElseIf Me._Report.NumOfJDebitTransOffline = 0 Then
            Me.JDebitOffRow.Height = New GridLength(0)
        End If
        If Not isUnionPay Then
            Me.UnionPayRow.Height = New GridLength(0)
            Me.UnionPayOffRow.Height = New GridLength(0)
        ElseIf Me._Report.NumOfUnionPayTransOffline = 0 Then
            Me.UnionPayOffRow.Height = New GridLength(0)
        End If
        If Not DeviceManager.IsEmoneyEnabled Then
            Me.EmoneyRow.Height = New GridLength(0)
            Me.EmoneyOffRow.Height = New GridLength(0)
        ElseIf Me._Report.NumOfEmoneyTransOffline = 0 Then
            Me.EmoneyOffRow.Height = New GridLength(0)
        End If
        If Not DeviceManager.IsMobileCodePaymentEnabled Then
            Me.CodePayRow.Height = New GridLength(0)
            Me.CodePayOffRow.Height = New GridLength(0)
        ElseIf Me._Report.NumOfCodePayTransOffline = 0 Then
            Me.CodePayOffRow.Height = New GridLength(0)
        End If

        '２４時間運用・手動閉店
        If My.Settings.DisableClosing AndAlso My.Settings.Open24Hrs Then
            ' The manual reset controls appear only when both DisableClosing and Open24Hrs are
            ' set.
            Me.ManualReset.Visibility = Visibility.Visible
            Me.ResetButton.Visibility = Visibility.Visible
        Else
            Me.ManualReset.Visibility = Visibility.Collapsed
            Me.ResetButton.Visibility = Visibility.Collapsed
        End If

        'クレジット端末の機能
        If DeviceManager.GetCreditTerminal.IsSupportCollect Then
            ' This is only ever made visible here; otherwise it keeps the visibility given in the
            ' XAML.
            Me.CATCollect.Visibility = Visibility.Visible
        End If

    End Sub

    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs) Handles PrintButton.Click
        DeviceManager.GetPrinter.PrintSalesReport(_Report)
    End Sub

    Private Sub ResetButton_Click(sender As Object, e As RoutedEventArgs) Handles ResetButton.Click
        ' The current report is printed before ResetSales, so the totals being cleared are on
        ' paper; the report is then reloaded and rebound.
        If ConfirmWindow.ShowConfirm("リセットしますか？", "はい", "いいえ") Then
            DeviceManager.GetPrinter.PrintSalesReport(_Report)
            _Dataman.ResetSales()
            Me._Report = _Dataman.GetSalesReport
            Me.DataContext = Me._Report
        End If
    End Sub

    Private Sub CATPrintButton_Click(sender As Object, e As RoutedEventArgs) Handles CATPrintButton.Click
        If Not _DoReport Then
            _DoReport = True
            Me.CATPrintButton.IsEnabled = False
            Me.CATResetButton.IsEnabled = False
            Me.CreditMessageGrid.Visibility = Visibility.Visible
            ' DoEvents pumps the message loop so the message panel is drawn before the terminal
            ' call, and the short sleep follows it.
            System.Windows.Forms.Application.DoEvents()

            System.Threading.Thread.Sleep(100)
            Me.CreditTimerStart()
            ' The print button passes 1, and the closing button passes 2 after confirmation.
            Me.GetCATSalesReport(1)
        End If
    End Sub

    Private Sub CATResetButton_Click(sender As Object, e As RoutedEventArgs) Handles CATResetButton.Click
        If Not _DoReport Then
            If ConfirmWindow.ShowConfirm("クレジット端末を締切しますか？", "はい", "いいえ") Then
                _DoReport = True
                Me.CATPrintButton.IsEnabled = False
                Me.CATResetButton.IsEnabled = False
                Me.CreditMessageGrid.Visibility = Visibility.Visible
                System.Windows.Forms.Application.DoEvents()

                System.Threading.Thread.Sleep(100)
                Me.CreditTimerStart()
                Me.GetCATSalesReport(2)
            Else
                ' Declining starts nothing, so the flag simply stays clear.
                _DoReport = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' When button is False, the close button's visibility is left as it is; the timer uses this so
    ''' its slow-progress text doesn't add a dismiss option.
    ''' </summary>
    Private Sub CreditNotifyMessage(m As String, Optional button As Boolean = True)
        Me.CreditMessageText.Text = m
        If button Then
            Me.CreditMessageButton.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Each call creates a new timer, which sets the same text every 30 seconds until
    ''' CreditTimerStop is called.
    ''' </summary>
    Private Sub CreditTimerStart()
        _CreditMessageTimer = New DispatcherTimer
        _CreditMessageTimer.Interval = TimeSpan.FromSeconds(30)
        AddHandler _CreditMessageTimer.Tick, Sub() CreditNotifyMessage("クレジット端末の処理に時間がかかっています。" & vbCr & "クレジット端末を確認し、画面のメッセージに従って操作してください。" & vbCr & "※この処理には数分程かかることがあります。", False)
        _CreditMessageTimer.Start()
    End Sub

    Private Sub CreditTimerStop()
        _CreditMessageTimer.Stop()
    End Sub

    Private Sub CreditMessageButton_Click(sender As Object, e As RoutedEventArgs) Handles CreditMessageButton.Click
        ' Dismissing hides the panel and restores the default processing text for the next
        ' request.
        Me.CreditMessageGrid.Visibility = Visibility.Hidden
        Me.CreditMessageButton.Visibility = Visibility.Hidden
        Me.CreditMessageText.Text = "クレジット端末処理中です..."
    End Sub

    '*************************************************************************
    ' クレジット端末 集計/締切
    '*************************************************************************
    Private Sub GetCATSalesReport(reportType As Integer)
        ' The handlers are attached before ReportSales, so events raised by that call reach this
        ' window.
        _CatDevice = DeviceManager.GetCreditTerminal
        AddHandler _CatDevice.ReportCompleted, AddressOf CAT_ReportCompleted
        AddHandler _CatDevice.ExecutionError, AddressOf CAT_ExecutionError
        AddHandler _CatDevice.CancelCompleted, AddressOf CAT_CancelCompleted

        _CatDevice.ReportSales(reportType)
    End Sub

    Private Sub CAT_ExecutionError(sender As Object, e As CatDevice.ErrorEventArgs)
        Me.CreditTimerStop()
        ' The message joins the code, its text from ErrorCodeManager, and the extended code only
        ' when it is present.
        Me.CreditNotifyMessage("エラーが発生しました。" & vbCr & "CODE:" & e.Code & ErrorCodeManager.GetErrorMessage(e.Code) & If(e.CodeExt IsNot Nothing, "Extended:" & e.CodeExt, ""), True)

        Me.CAT_EventRemove()
        Me._DoReport = False
    End Sub

    Private Sub CAT_CancelCompleted(sender As Object, e As CatDevice.CancelEventArgs)
        Me.CreditTimerStop()
        Me.CreditNotifyMessage("操作がキャンセルされました。")

        Me.CAT_EventRemove()
        Me._DoReport = False
    End Sub

    Private Sub CAT_EventRemove()
        ' Re-enables both buttons and detaches the three handlers, so the next request does not
        ' run each handler twice.
        Me.CATPrintButton.IsEnabled = True
        Me.CATResetButton.IsEnabled = True
        RemoveHandler _CatDevice.ReportCompleted, AddressOf CAT_ReportCompleted
        RemoveHandler _CatDevice.ExecutionError, AddressOf CAT_ExecutionError
        RemoveHandler _CatDevice.CancelCompleted, AddressOf CAT_CancelCompleted
        _DoReport = False
    End Sub

    Private Async Sub CAT_ReportCompleted(sender As Object, e As CatDevice.ReportEventArgs)
        ' The timer is stopped first so its slow-progress text cannot overwrite the result shown
        ' below.
        Me.CreditTimerStop()

        Await Task.Delay(100)
        If e.ReportData IsNot Nothing Then

            'ターミナルごとの合計を求める
            Dim r As Integer = 0
            For Each t In e.ReportData
                For j = 0 To t.CollectDatas.Count
                    For Each v In t.CollectDatas
                        r += v.SalesCount
                    Next
                Next
            Next

            System.Windows.Forms.Application.DoEvents()

            Await Task.Delay(100)
            ' The terminal report is printed only when there are sales, and the panel then hides
            ' with the default text restored. With no sales, the panel stays up with a message and
            ' its close button.
            If r > 0 Then
                DeviceManager.GetPrinter.CATPrintSalesReport(e.ReportData, False)

                System.Windows.Forms.Application.DoEvents()

                Await Task.Delay(100)
                Me.CreditMessageGrid.Visibility = Visibility.Hidden
                Me.CreditMessageText.Text = "クレジット端末処理中です..."
            Else
                Logger.WriteTrace("DEBUG", "新しい取引はありませんでした...")
                Me.CreditNotifyMessage("新しい取引はありませんでした...")
            End If
        Else
            Logger.WriteTrace("DEBUG", "集計結果が取得できませんでした！")
            Me.CreditNotifyMessage("集計結果が取得できませんでした！")
        End If
        ' Cleanup runs whether or not report data arrived.
        Me.CAT_EventRemove()
        Me._DoReport = False

    End Sub


End Class
