' Runs a cash-collection screen for a money unit, used both for ordinary collection and for the
' daily-closing flow. The per-denomination target fields start as "not handled" and are filled in
' on load from the unit's handled denominations and settings. The All, None and Spec buttons, or
' the keep-amount button, then change those targets, and each change ends in Update, which
' previews the amount to collect from live device counts. Collect starts the device collection on
' a dispatcher timer, and the CollectCompleted event builds the result text, logs or prints, and
' refreshes the preview. In daily closing, registration diffs the counts snapshot taken at load
' against the counts at that moment and hands the result to the printer, the device and the
' DataManager before closing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class MoneyCollectWindow

    ''' <summary>
    ''' Obtained from DeviceManager on Loaded; every other member uses it, so nothing on the device
    ''' should be touched before the window has loaded.
    ''' </summary>
    Dim MoneyUnit As MoneyUnit
    ''' <summary>
    ''' Target count per denomination: -9999 means the denomination is not handled, 9999 means
    ''' collect all, 0 means do not collect, any other negative value is a shortage left over from
    ''' the keep-amount calculation, and the rest is an exact count. CountToText maps these same
    ''' ranges to the label text.
    ''' </summary>
    Dim _C10000 As Integer = -9999
    Dim _C5000 As Integer = -9999
    Dim _C2000 As Integer = -9999
    Dim _C1000 As Integer = -9999
    Dim _C500 As Integer = -9999
    Dim _C100 As Integer = -9999
    Dim _C50 As Integer = -9999
    Dim _C10 As Integer = -9999
    Dim _C5 As Integer = -9999
    Dim _C1 As Integer = -9999
    Dim _Confirmed As Boolean
    ''' <summary>
    ''' One-shot timer that defers the device collect call so the progress overlay is shown before
    ''' the call runs.
    ''' </summary>
    Dim _Exe As DispatcherTimer
    Dim _TenkeyValue As Integer = 0
    ''' <summary>
    ''' Callback that receives the tenkey value when the operator confirms; each Spec button
    ''' replaces it with its own denomination setter.
    ''' </summary>
    Dim _TenkeyAction As Action(Of Integer)
    Dim _DailyClosing As Boolean
    ''' <summary>
    ''' Snapshot of the device counts taken on Loaded; registration subtracts the current counts
    ''' from it to get everything collected while the window was open.
    ''' </summary>
    Dim _CountsBeforeCollect As MoneyUnit.MoneyCountData
    Dim _CollectCount As New MoneyUnit.MoneyCountData
    Dim _CollectError As Boolean
    ''' <summary>
    ''' True only in daily closing when a residual amount is configured; in this mode the device's
    ''' linked collect replaces the per-denomination counts.
    ''' </summary>
    Dim _ClosingAndResidual As Boolean
    ''' <summary>
    ''' Total cash on hand computed by the latest Update; Loaded compares it with the residual
    ''' amount.
    ''' </summary>
    Dim _Balance As Integer
    Dim _SalesReport As DataManager.SalesReportData

    Public Property DailyClosing As Boolean
        Get
            Return _DailyClosing
        End Get
        Set(value As Boolean)
            _DailyClosing = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the preview from live device counts and the current targets, and sets which buttons
    ''' are enabled; every target change and every completed collection calls it.
    ''' </summary>
    Private Sub Update()
        Dim cashCountData = DeviceManager.GetMoneyUnit.GetCounts
        Dim totalAmount = 0
        ' Every denomination gets a default entry so that the binding and the lookups below work
        ' even when the device reports nothing for it; missing ones show an empty label and count
        ' as 0.
        Dim cashDisplayText = New Dictionary(Of Integer, String) From {{1, ""}, {5, ""}, {10, ""}, {50, ""}, {100, ""}, {500, ""}, {1000, ""}, {2000, ""}, {5000, ""}, {10000, ""}}
        Dim cashCounts = New Dictionary(Of Integer, Integer) From {{1, 0}, {5, 0}, {10, 0}, {50, 0}, {100, 0}, {500, 0}, {1000, 0}, {2000, 0}, {5000, 0}, {10000, 0}}

        ' The count string is parsed as "denomination:count" pairs split on commas or semicolons,
        ' e.g. "1000:3,500:2" gives 3枚 and 2枚 and a total of 3*1000 + 2*500 = 4,000. Integer.Parse
        ' throws on any malformed pair, and a denomination outside the ten keys throws on the
        ' dictionary lookup.
        If cashCountData <> "" Then
            For Each moneyData In cashCountData.Split({","c, ";"c})
                Dim tmp = moneyData.Split({":"c})
                Dim data = tmp.Select(Function(s, i) Integer.Parse(s)).ToArray
                cashDisplayText.Item(data(0)) = data(1) & "枚"
                cashCounts.Item(data(0)) = data(1)
                totalAmount += data(1) * data(0)
            Next
        End If
        Me.DataContext = New With {.X1 = cashDisplayText.Item(1), .X5 = cashDisplayText.Item(5), .X10 = cashDisplayText.Item(10), .X50 = cashDisplayText.Item(50), .X100 = cashDisplayText.Item(100), .X500 = cashDisplayText.Item(500), .X1000 = cashDisplayText.Item(1000), .X2000 = cashDisplayText.Item(2000), .X5000 = cashDisplayText.Item(5000), .X10000 = cashDisplayText.Item(10000)}
        CashBalance.Content = totalAmount.ToString("#,0") & "円"

        ' The amount to collect per denomination is the requested count capped at what is present
        ' and floored at 0. So 9999 (all) with 3 notes present takes 3, and -9999 (not handled) or
        ' a shortage such as -2 takes 0. Counts are passed in ascending denomination order.
        Dim collectTotal = MoneyUnit.CountToValue(
            Math.Max(0, Math.Min(cashCounts.Item(1), _C1)),
            Math.Max(0, Math.Min(cashCounts.Item(5), _C5)),
            Math.Max(0, Math.Min(cashCounts.Item(10), _C10)),
            Math.Max(0, Math.Min(cashCounts.Item(50), _C50)),
            Math.Max(0, Math.Min(cashCounts.Item(100), _C100)),
            Math.Max(0, Math.Min(cashCounts.Item(500), _C500)),
            Math.Max(0, Math.Min(cashCounts.Item(1000), _C1000)),
            Math.Max(0, Math.Min(cashCounts.Item(2000), _C2000)),
            Math.Max(0, Math.Min(cashCounts.Item(5000), _C5000)),
            Math.Max(0, Math.Min(cashCounts.Item(10000), _C10000)))
        Dim newBalance = totalAmount - collectTotal
        CollectAmount.Content = collectTotal.ToString("#,0") & "円"
        CashNewBalance.Content = newBalance.ToString("#,0") & "円"
        _Balance = totalAmount
        ' With nothing to collect the Collect button is disabled, except in residual mode, where
        ' the linked collect does not depend on these targets. In daily closing this is also the
        ' point that lets the operator register without collecting. Nothing here disables
        ' registration again.
        If collectTotal = 0 AndAlso Not _ClosingAndResidual Then
            CollectButton.IsEnabled = False
            If DailyClosing Then
                DailyClosingRegistButton.IsEnabled = True
            End If
        Else
            CollectButton.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Label text for a target count, by range: -9999 "対象外" (not handled), other negatives "不足 n枚"
    ''' with the shortage as a positive number (e.g. -2 gives 不足 2枚), 0 "回収しない", 1 to 9998 the
    ''' count, and 9999 or more "全回収" (collect all).
    ''' </summary>
    Private Function CountToText(count As Integer) As String
        If count = -9999 Then
            Return "対象外"
        ElseIf count < 0 Then
            Return "不足 " & (0 - count).ToString & "枚"
        ElseIf count = 0 Then
            Return "回収しない"
        ElseIf count < 9999 Then
            Return count.ToString & "枚"
        Else
            Return "全回収"
        End If

    End Function

    ''' <summary>
    ''' Sets the screen mode and the default targets, attaches the device events, and runs the first
    ''' Update; the residual check must come after Update because it reads _Balance.
    ''' </summary>
    Private Sub MoneyCollectWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        MoneyUnit = DeviceManager.GetMoneyUnit
        _SalesReport = DataManager.GetInstance.GetSalesReport
        _CountsBeforeCollect = New MoneyUnit.MoneyCountData(MoneyUnit.GetCounts)
        ' Bills use defCount/defText and coins use coinDefCount/coinDefText. The default is
        ' collect all for both, "None" makes both 0, and "Coins" sets only the bill default to 0,
        ' so coins are still collected in full while bills are left.
        Dim defCount = 9999
        Dim defText = "全回収"
        Dim coinDefCount = defCount
        Dim coinDefText = defText

        ' Daily closing hides columns 3 to 5, and residual mode also hides column 2 and narrows
        ' the grid. Registration starts disabled and is enabled later by Update, by the residual
        ' check, or by a completed collection.
        If DailyClosing Then
            Column3.Width = New GridLength(0)
            Column4.Width = New GridLength(0)
            Column5.Width = New GridLength(0)
            If My.Settings.MoneyLinkedResidualAmount > 0 Then
                _ClosingAndResidual = True
                Column2.Width = New GridLength(0)
                MinusLabel.Visibility = Visibility.Collapsed
                Grid.Width = 400
            End If
            DailyClosingRegistButton.Visibility = Visibility.Visible
            DailyClosingRegistButton.IsEnabled = False
            HeaderLabel.Content = "締切"
        Else
            DailyClosingRegistButton.Visibility = Visibility.Collapsed
            HeaderLabel.Content = "回収"

            If My.Settings.CollectDefault = "None" Then
                defCount = 0
                defText = "回収しない"
                coinDefCount = defCount
                coinDefText = defText
            End If
            If My.Settings.CollectDefault = "Coins" Then
                defCount = 0
                defText = "回収しない"
            End If
        End If
        ' Only denominations listed in the unit's HandleMoneyCaps get a default target and enabled
        ' buttons; any denomination not listed keeps -9999 and is never collected. A list entry
        ' that matches no case is ignored.
        For Each cap In MoneyUnit.HandleMoneyCaps.Split({","c})
            Select Case cap
                Case "10000"
                    _C10000 = defCount
                    M10000Text.Content = defText
                    M10000AllButton.IsEnabled = True
                    M10000SpecButton.IsEnabled = True
                    M10000NoneButton.IsEnabled = True
                Case "5000"
                    _C5000 = defCount
                    M5000Text.Content = defText
                    M5000AllButton.IsEnabled = True
                    M5000SpecButton.IsEnabled = True
                    M5000NoneButton.IsEnabled = True
                Case "2000"
                    _C2000 = defCount
                    M2000Text.Content = defText
                    M2000AllButton.IsEnabled = True
                    M2000SpecButton.IsEnabled = True
                    M2000NoneButton.IsEnabled = True
                Case "1000"
                    _C1000 = defCount
                    M1000Text.Content = defText
                    M1000AllButton.IsEnabled = True
                    M1000SpecButton.IsEnabled = True
                    M1000NoneButton.IsEnabled = True
                Case "500"
                    _C500 = coinDefCount
                    M500Text.Content = coinDefText
                    M500AllButton.IsEnabled = True
                    M500SpecButton.IsEnabled = True
                    M500NoneButton.IsEnabled = True
                Case "100"
                    _C100 = coinDefCount
                    M100Text.Content = coinDefText
                    M100AllButton.IsEnabled = True
                    M100SpecButton.IsEnabled = True
                    M100NoneButton.IsEnabled = True
                Case "50"
                    _C50 = coinDefCount
                    M50Text.Content = coinDefText
                    M50AllButton.IsEnabled = True
                    M50SpecButton.IsEnabled = True
                    M50NoneButton.IsEnabled = True
                Case "10"
                    _C10 = coinDefCount
                    M10Text.Content = coinDefText
                    M10AllButton.IsEnabled = True
                    M10SpecButton.IsEnabled = True
                    M10NoneButton.IsEnabled = True
                Case "5"
                    _C5 = coinDefCount
                    M5Text.Content = coinDefText
                    M5AllButton.IsEnabled = True
                    M5SpecButton.IsEnabled = True
                    M5NoneButton.IsEnabled = True
                Case "1"
                    _C1 = coinDefCount
                    M1Text.Content = coinDefText
                    M1AllButton.IsEnabled = True
                    M1SpecButton.IsEnabled = True
                    M1NoneButton.IsEnabled = True
            End Select
        Next
        ' Subscribed here and removed in Closed, which keeps the pair balanced for the window's
        ' lifetime.
        AddHandler MoneyUnit.OnError, AddressOf Me.MoneyUnit_OnError
        AddHandler MoneyUnit.CollectCompleted, AddressOf Me.MoneyUnit_CollectCompleted

        Update()

        ' The residual setting is in thousands of yen, e.g. 30 becomes 30,000. If cash on hand is
        ' at or below this, collection is blocked and the operator can only register. The message
        ' differs for below and for equal.
        Dim residualAmount As Integer = My.Settings.MoneyLinkedResidualAmount * 1000
        If _ClosingAndResidual AndAlso residualAmount >= _Balance Then
            CollectButton.IsEnabled = False
            DailyClosingRegistButton.IsEnabled = True
            If residualAmount > _Balance Then
                MessageWindow.ShowMessage(String.Format("残置金額は{0:#,0}円ですが、現金在高が残置金額に満たないため回収はできません。そのまま登録をするか、釣り銭の補充をしてください。", residualAmount))
            ElseIf residualAmount = _Balance Then
                MessageWindow.ShowMessage(String.Format("残置金額は{0:#,0}円ですが、現金在高＝残置金額のため、回収はできません。そのまま登録をしてください。", residualAmount))
            End If
        End If

        Logger.WriteTrace("SELNOTIA", "MoneyCollectWindowLoaded")
    End Sub

    ''' <summary>
    ''' Detaches from the shared unit so that its events no longer reach a closed window.
    ''' </summary>
    Private Sub MoneyCollectWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler MoneyUnit.OnError, AddressOf Me.MoneyUnit_OnError
        RemoveHandler MoneyUnit.CollectCompleted, AddressOf Me.MoneyUnit_CollectCompleted
    End Sub

    ''' <summary>
    ''' Asks for confirmation (showing the residual amount in residual mode), then shows the
    ''' progress overlay and starts the collection on the next timer tick.
    ''' </summary>
    Private Sub CollectButton_Click(sender As Object, e As RoutedEventArgs) Handles CollectButton.Click
        If Not ConfirmWindow.ShowConfirm("回収を実行しますか？" & If(_ClosingAndResidual, String.Format("{0}残置金額:{1:#,0}円", vbCr, My.Settings.MoneyLinkedResidualAmount * 1000), ""), "はい", "いいえ") Then
            Return
        End If

        _CollectError = False
        CollectButton.IsEnabled = False
        Message.Visibility = Visibility.Visible
        ProgressMessage.Visibility = Visibility.Visible

        ' Maps -9999 and shortage values to 0 so that the device is never asked for a negative
        ' count; 9999 passes through unchanged as the all request.
        Dim convert = Function(v As Integer) If(v < 0, 0, v)
        _Exe = New DispatcherTimer
        _Exe.Interval = New TimeSpan(0, 0, 0, 0, 100)
        ' The tick stops the timer first so that the collect runs once; the 100 ms delay lets the
        ' dispatcher render the overlay before the device call runs on the UI thread.
        AddHandler _Exe.Tick, Sub(e1, a3)
                                  _Exe.Stop()
                                  If _ClosingAndResidual Then
                                      ' Residual mode ignores the per-denomination targets and
                                      ' calls LinkedCollect on the unit cast to GloryMoneyUnit;
                                      ' the CType throws if the unit is some other type.
                                      CType(MoneyUnit, GloryMoneyUnit).LinkedCollect()
                                  Else
                                      MoneyUnit.Collect(convert(_C1), convert(_C5), convert(_C10), convert(_C50), convert(_C100), convert(_C500), convert(_C1000), convert(_C2000), convert(_C5000), convert(_C10000))
                                  End If
                              End Sub
        _Exe.Start()
    End Sub

    ''' <summary>
    ''' Handles the device's completion, logs the collected value outside daily closing, and builds
    ''' the result text with each handled denomination and the total.
    ''' </summary>
    Private Sub MoneyUnit_CollectCompleted(sender As Object, e As MoneyUnit.MoneyEventArgs)
        ProgressMessage.Visibility = Visibility.Collapsed
        CompletedMessage.Visibility = Visibility.Visible
        If DailyClosing Then
            DailyClosingRegistButton.IsEnabled = True
        Else
            DataManager.GetInstance.LogCollect(MoneyUnit.CountToValue(e.Count1, e.Count5, e.Count10, e.Count50, e.Count100, e.Count500, e.Count1000, e.Count2000, e.Count5000, e.Count10000))
        End If

        Dim texts As New Text.StringBuilder
        ' These three arrays are index-aligned from 10000 down to 1, so cashNames(ix),
        ' cashCounts(ix) and overs(ix) refer to the same denomination.
        Dim cashNames = {"10000", "5000", "2000", "1000", "500", "100", "50", "10", "5", "1"}
        Dim cashCounts = {e.Count10000, e.Count5000, e.Count2000, e.Count1000, e.Count500, e.Count100, e.Count50, e.Count10, e.Count5, e.Count1}
        Dim overs = {_C10000, _C5000, _C2000, _C1000, _C500, _C100, _C50, _C10, _C5, _C1}
        Dim collected As Boolean = False

        ' Flags a shortfall only for exact targets from 1 to 9998 where fewer came out than
        ' requested; all and none never trigger it. E.g. a target of 5 with 3 collected sets it.
        For ix = 0 To cashNames.Length - 1
            If overs(ix) > 0 AndAlso overs(ix) < 9999 Then
                If cashCounts(ix) < overs(ix) Then
                    collected = True
                End If
            End If
        Next

        Dim inlines As New List(Of Inline)
        inlines.AddRange({New Run("回収終了しました。"),
                          New LineBreak})
        If collected Then
            inlines.AddRange({New Run("指定枚数に満たない金種がありました。") With {.Foreground = Brushes.Red},
                              New LineBreak})
        End If
        ' In daily closing, an error flagged by MoneyUnit_OnError adds a retry-or-correct note and
        ' re-enables Collect. Otherwise the unit's CollectAlarm decides whether to show the retry
        ' message.
        If DailyClosing Then
            If _CollectError Then
                inlines.AddRange({New Run("回収中にエラーがありました。詰まりがないか確認して、再度回収実行するか登録後POSで訂正してください。")})
                CollectButton.IsEnabled = True
            End If
        Else
            If MoneyUnit.CollectAlarm IsNot Nothing AndAlso MoneyUnit.CollectAlarm.IsAlarm Then
                inlines.AddRange({New Run("回収中にエラーが発生しました。") With {.Foreground = Brushes.Red},
                                  New LineBreak})
                inlines.AddRange({New Run("もう一度回収を実行してください。") With {.Foreground = Brushes.Red},
                                  New LineBreak})

            End If
        End If
        ' Lists each denomination with a positive target: it is shown in plain text when the
        ' target was all or was met exactly, and in red with the planned count when it was not.
        For ix = 0 To cashNames.Length - 1
            If overs(ix) > 0 Then
                If cashCounts(ix) = overs(ix) OrElse overs(ix) = 9999 Then
                    inlines.AddRange({New Run($"{cashNames(ix)}円　{cashCounts(ix)}枚"),
                                      New LineBreak})
                Else
                    inlines.AddRange({New Run($"{cashNames(ix)}円　{cashCounts(ix)}枚 ({overs(ix)}枚予定)") With {.Foreground = Brushes.Red},
                                      New LineBreak})
                End If
            End If
        Next
        Dim cd = New MoneyUnit.MoneyCountData(e.Count1, e.Count5, e.Count10, e.Count50, e.Count100, e.Count500, e.Count1000, e.Count2000, e.Count5000, e.Count10000)

        inlines.AddRange({New LineBreak,
                          New Run($"合計金額 {cd.GetValue():#,0}円"),
                          New LineBreak})
        ResultText.Inlines.Clear()
        ResultText.Inlines.AddRange(inlines)
        ' Daily closing keeps the result and disables Cancel so the window can only end through
        ' registration. Ordinary collection prints a report with both the actual counts and the
        ' raw targets, including -9999 and 9999.
        If DailyClosing Then
            _CollectCount = cd
            CancelButton.IsEnabled = False
        Else
            DeviceManager.GetPrinter.PrintCollectReport(e.Count1, e.Count5, e.Count10, e.Count50, e.Count100, e.Count500, e.Count1000, e.Count2000, e.Count5000, e.Count10000, _C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
        End If
        ' Refreshes the balance and preview from the counts after collection, which can also
        ' enable registration in daily closing.
        Update()

    End Sub

    ''' <summary>
    ''' Ordinary collection just closes. In daily closing, any near-empty message from the unit is
    ''' shown (with a carriage-return separator) and printed (with "{LF}"); otherwise the overlay is
    ''' dismissed.
    ''' </summary>
    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfirmButton.Click
        If DailyClosing Then
            CompletedMessage.Visibility = Visibility.Hidden
            Dim nearEndMesseage = MoneyUnit.GetCollectAfterNearEndMessage(vbCr)
            If nearEndMesseage <> "" Then
                NearEmptyText.Text = nearEndMesseage
                NearEmptyMessage.Visibility = Visibility.Visible
                DeviceManager.GetPrinter.PrintMoneyCollectAfterNearEndMessage(MoneyUnit.GetCollectAfterNearEndMessage("{LF}"))
            Else
                Message.Visibility = Visibility.Hidden
            End If
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Dismisses the near-empty notice together with the shared overlay.
    ''' </summary>
    Private Sub NearEmptyConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles NearEmptyConfirmButton.Click
        NearEmptyMessage.Visibility = Visibility.Hidden
        Message.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Opens the tenkey with a fresh value of 0 and stores the callback that NumConfirmButton_Click
    ''' will invoke.
    ''' </summary>
    Private Sub ShowTenkey(finish As Action(Of Integer))
        TenkeyText.Text = "0枚"
        _TenkeyValue = 0
        Message.Visibility = Visibility.Visible
        Tenkey.Visibility = Visibility.Visible
        _TenkeyAction = finish
    End Sub

    Private Sub EndTenkey()
        Message.Visibility = Visibility.Hidden
        Tenkey.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Appends the pressed digit, read from the button's Content text, but only while the value is
    ''' below 1000, so the result stays at or under 9999. E.g. 999 followed by 9 gives 9999, which
    ''' Update and CountToText treat as collect all.
    ''' </summary>
    Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num1Button.Click, Num2Button.Click, Num3Button.Click, Num4Button.Click, Num5Button.Click, Num6Button.Click, Num7Button.Click, Num8Button.Click, Num9Button.Click, Num0Button.Click
        Dim b = CType(sender, Button)
        Dim v = Integer.Parse(CStr(b.Content))
        If _TenkeyValue < 1000 Then
            _TenkeyValue = _TenkeyValue * 10 + v
        End If
        TenkeyText.Text = _TenkeyValue.ToString & "枚"
    End Sub

    ''' <summary>
    ''' Closes the tenkey without invoking the callback, so the target stays as it was.
    ''' </summary>
    Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
        EndTenkey()
    End Sub

    ''' <summary>
    ''' Passes the entered value to the stored setter before hiding the tenkey, so Update runs with
    ''' the new target.
    ''' </summary>
    Private Sub NumConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles NumConfirmButton.Click
        _TenkeyAction.Invoke(_TenkeyValue)
        EndTenkey()
    End Sub


    ''' <summary>
    ''' In daily closing, records the error for CollectCompleted to report. In every case it offers
    ''' a device reset and removes the overlay so the screen can be used again.
    ''' </summary>
    Private Sub MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        If DailyClosing Then
            _CollectError = True
        End If

        If ConfirmWindow.ShowConfirm("操作はエラーになりました。", "リセット", "閉じる") Then
            DeviceManager.ResetDevices()
        End If
        Message.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Sets each handled denomination to the current count minus its configured keep amount, so
    ''' that the keep amount stays in the unit. E.g. 12 present with a keep of 5 gives 7, and 3
    ''' present with a keep of 5 gives -2, shown as 不足 2枚 and collected as 0. Denominations at -9999
    ''' are left alone.
    ''' </summary>
    Private Sub SetAmount2_Click(sender As Object, e As RoutedEventArgs) Handles SetAmount2.Click

        Dim mcd As New MoneyUnit.MoneyCountData(MoneyUnit.GetCounts)
        _C1 = If(_C1 <> -9999, mcd.C1 - My.Settings.MoneyKeep1, _C1)
        _C5 = If(_C5 <> -9999, mcd.C5 - My.Settings.MoneyKeep5, _C5)
        _C10 = If(_C10 <> -9999, mcd.C10 - My.Settings.MoneyKeep10, _C10)
        _C50 = If(_C50 <> -9999, mcd.C50 - My.Settings.MoneyKeep50, _C50)
        _C100 = If(_C100 <> -9999, mcd.C100 - My.Settings.MoneyKeep100, _C100)
        _C500 = If(_C500 <> -9999, mcd.C500 - My.Settings.MoneyKeep500, _C500)
        _C1000 = If(_C1000 <> -9999, mcd.C1000 - My.Settings.MoneyKeep1000, _C1000)
        _C2000 = If(_C2000 <> -9999, mcd.C2000 - My.Settings.MoneyKeep2000, _C2000)
        _C5000 = If(_C5000 <> -9999, mcd.C5000 - My.Settings.MoneyKeep5000, _C5000)
        _C10000 = If(_C10000 <> -9999, mcd.C10000 - My.Settings.MoneyKeep10000, _C10000)

        M1Text.Content = CountToText(_C1)
        M5Text.Content = CountToText(_C5)
        M10Text.Content = CountToText(_C10)
        M50Text.Content = CountToText(_C50)
        M100Text.Content = CountToText(_C100)
        M500Text.Content = CountToText(_C500)
        M1000Text.Content = CountToText(_C1000)
        M2000Text.Content = CountToText(_C2000)
        M5000Text.Content = CountToText(_C5000)
        M10000Text.Content = CountToText(_C10000)

        Update()

    End Sub

    ''' <summary>
    ''' Registers the daily closing. A clerk ID of 0 returns without doing anything. Otherwise it
    ''' prints the report, closes on the device with the expected and actual cash, and records the
    ''' closing in the DataManager.
    ''' </summary>
    Private Sub DailyClosingRegistButton_Click(sender As Object, e As RoutedEventArgs) Handles DailyClosingRegistButton.Click
        Dim clerkID = ClerkInputWindow.ShowInput
        If clerkID = 0 Then Return
        Logger.WriteTrace("SELNOTIA", "DoClosing")
        ' Carry-over counts as a deposit and collections as a withdrawal. The collected counts are
        ' the load-time snapshot minus the current counts, so they cover every collection run
        ' while the window was open.
        Dim _closingInfo As New PMHost.DailyClosingInfo With {
            .TotalDepositAmount = _SalesReport.TotalDeposit + _SalesReport.CarryOver,
            .TotalWithdrawAmount = _SalesReport.TotalWithdraw + _SalesReport.TotalCollect,
            .TotalSales = _SalesReport.TotalSales,
            .ExpectedCashAmount = _SalesReport.ExpectedCash,
            .ActualCashAmount = _SalesReport.Cash,
            .CollectCounts = (_CountsBeforeCollect - New MoneyUnit.MoneyCountData(MoneyUnit.GetCounts)).GetCountsString(1, False),
            .ClerkID = clerkID
        }
        DeviceManager.GetPrinter.PrintClosingReport(_SalesReport, _closingInfo)
        MoneyUnit.DoDailyClosing(_closingInfo.ExpectedCashAmount,
                            _closingInfo.ActualCashAmount)
        With DataManager.GetInstance
            .DailyClosing(_closingInfo)
            ' In 24-hour operation, the cash value remaining after closing is saved as the next
            ' carry-over before sales are reset.
            If My.Settings.Open24Hrs Then
                DataManager.GetInstance.SaveCarryover(New MoneyUnit.MoneyCountData(MoneyUnit.GetCounts).GetValue)
                .ResetSales()
            End If
        End With
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each All button sets its denomination to the 9999 collect-all value, refreshes its label and
    ''' re-runs the preview; the same pattern follows for every denomination.
    ''' </summary>
    Private Sub M10000AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M10000AllButton.Click
        _C10000 = 9999
        M10000Text.Content = CountToText(_C10000)
        Update()
    End Sub

    Private Sub M5000AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M5000AllButton.Click
        _C5000 = 9999
        M5000Text.Content = CountToText(_C5000)
        Update()
    End Sub

    Private Sub M2000AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M2000AllButton.Click
        _C2000 = 9999
        M2000Text.Content = CountToText(_C2000)
        Update()
    End Sub

    Private Sub M1000AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M1000AllButton.Click
        _C1000 = 9999
        M1000Text.Content = CountToText(_C1000)
        Update()
    End Sub

    Private Sub M500AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M500AllButton.Click
        _C500 = 9999
        M500Text.Content = CountToText(_C500)
        Update()
    End Sub

    Private Sub M100AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M100AllButton.Click
        _C100 = 9999
        M100Text.Content = CountToText(_C100)
        Update()
    End Sub

    Private Sub M50AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M50AllButton.Click
        _C50 = 9999
        M50Text.Content = CountToText(_C50)
        Update()
    End Sub

    Private Sub M10AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M10AllButton.Click
        _C10 = 9999
        M10Text.Content = CountToText(_C10)
        Update()
    End Sub

    Private Sub M5AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M5AllButton.Click
        _C5 = 9999
        M5Text.Content = CountToText(_C5)
        Update()
    End Sub

    ''' <summary>
    ''' Last of the All handlers; the 1 yen coin is still capped by Update at the count actually
    ''' present.
    ''' </summary>
    Private Sub M1AllButton_Click(sender As Object, e As RoutedEventArgs) Handles M1AllButton.Click
        _C1 = 9999
        M1Text.Content = CountToText(_C1)
        Update()
    End Sub

    ''' <summary>
    ''' Each None button sets its target to 0, which Update counts as nothing to collect for that
    ''' denomination and CollectCompleted leaves out of the result list.
    ''' </summary>
    Private Sub M10000NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M10000NoneButton.Click
        _C10000 = 0
        M10000Text.Content = CountToText(_C10000)
        Update()
    End Sub

    Private Sub M5000NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M5000NoneButton.Click
        _C5000 = 0
        M5000Text.Content = CountToText(_C5000)
        Update()
    End Sub

    Private Sub M2000NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M2000NoneButton.Click
        _C2000 = 0
        M2000Text.Content = CountToText(_C2000)
        Update()
    End Sub

    Private Sub M1000NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M1000NoneButton.Click
        _C1000 = 0
        M1000Text.Content = CountToText(_C1000)
        Update()
    End Sub

    Private Sub M500NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M500NoneButton.Click
        _C500 = 0
        M500Text.Content = CountToText(_C500)
        Update()
    End Sub

    Private Sub M100NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M100NoneButton.Click
        _C100 = 0
        M100Text.Content = CountToText(_C100)
        Update()
    End Sub

    Private Sub M50NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M50NoneButton.Click
        _C50 = 0
        M50Text.Content = CountToText(_C50)
        Update()
    End Sub

    Private Sub M10NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M10NoneButton.Click
        _C10 = 0
        M10Text.Content = CountToText(_C10)
        Update()
    End Sub

    Private Sub M5NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M5NoneButton.Click
        _C5 = 0
        M5Text.Content = CountToText(_C5)
        Update()
    End Sub

    ''' <summary>
    ''' Setting the last remaining denomination to 0 here can leave the collect total at 0, in which
    ''' case Update disables Collect.
    ''' </summary>
    Private Sub M1NoneButton_Click(sender As Object, e As RoutedEventArgs) Handles M1NoneButton.Click
        _C1 = 0
        M1Text.Content = CountToText(_C1)
        Update()
    End Sub

    ''' <summary>
    ''' Each Spec button opens the tenkey with a setter for its own denomination; the setter runs
    ''' only on tenkey confirmation and stores the entered count from 0 to 9999 directly.
    ''' </summary>
    Private Sub M10000SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M10000SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C10000 = v
                       M10000Text.Content = CountToText(_C10000)
                       Update()
                   End Sub)
    End Sub

    Private Sub M5000SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M5000SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C5000 = v
                       M5000Text.Content = CountToText(_C5000)
                       Update()
                   End Sub)
    End Sub

    Private Sub M2000SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M2000SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C2000 = v
                       M2000Text.Content = CountToText(_C2000)
                       Update()
                   End Sub)
    End Sub

    Private Sub M1000SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M1000SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C1000 = v
                       M1000Text.Content = CountToText(_C1000)
                       Update()
                   End Sub)
    End Sub

    Private Sub M500SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M500SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C500 = v
                       M500Text.Content = CountToText(_C500)
                       Update()
                   End Sub)
    End Sub

    Private Sub M100SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M100SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C100 = v
                       M100Text.Content = CountToText(_C100)
                       Update()
                   End Sub)
    End Sub

    Private Sub M50SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M50SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C50 = v
                       M50Text.Content = CountToText(_C50)
                       Update()
                   End Sub)
    End Sub

    Private Sub M10SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M10SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C10 = v
                       M10Text.Content = CountToText(_C10)
                       Update()
                   End Sub)
    End Sub

    Private Sub M5SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M5SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C5 = v
                       M5Text.Content = CountToText(_C5)
                       Update()
                   End Sub)
    End Sub

    ''' <summary>
    ''' Same tenkey flow for the 1 yen coin; entering 0 here has the same effect as the None button.
    ''' </summary>
    Private Sub M1SpecButton_Click(sender As Object, e As RoutedEventArgs) Handles M1SpecButton.Click
        ShowTenkey(Sub(v As Integer)
                       _C1 = v
                       M1Text.Content = CountToText(_C1)
                       Update()
                   End Sub)
    End Sub

End Class
