' Reconciles the cash held in a money unit at the end of the day. On load it snapshots the unit's
' per-denomination counts as a baseline and enables only the denominations the unit reports it can
' handle. Collected counts then build up in the _C fields, either typed in with the on-screen
' keypad or added from the unit's collect-completed event. UpdateCounts rebinds the whole display
' after each change. Finishing asks for a clerk number, prints the closing report, tells the unit
' to close, and records the closing through DataManager.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class DailyClosingWindow
    Dim _MoneyUnit As MoneyUnit

    ''' <summary>
    ''' Collected count per denomination; a keypad entry replaces a value, while a collect
    ''' completion adds to it.
    ''' </summary>
    Dim _C10000 As Integer = 0
    Dim _C5000 As Integer = 0
    Dim _C2000 As Integer = 0
    Dim _C1000 As Integer = 0
    Dim _C500 As Integer = 0
    Dim _C100 As Integer = 0
    Dim _C50 As Integer = 0
    Dim _C10 As Integer = 0
    Dim _C5 As Integer = 0
    Dim _C1 As Integer = 0
    Dim _Sales As DataManager.SalesReportData
    ''' <summary>
    ''' Baseline taken once on load; every difference column and the expected cash amount are
    ''' measured against it.
    ''' </summary>
    Dim _StartCounts As MoneyUnit.MoneyCountData
    Dim _Exe As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Keypad state: the number being typed and the callback that receives it when the user
    ''' confirms.
    ''' </summary>
    Dim _TenkeyValue As Integer = 0
    Dim _TenkeyAction As Action(Of Integer)
    ''' <summary>
    ''' Set by OnError, cleared when a collect starts and checked when it completes, so it reflects
    ''' only the latest collect.
    ''' </summary>
    Dim _UnitError As String

    Private Sub DailyClosingWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _Sales = DataManager.GetInstance.GetSalesReport
        _MoneyUnit = DeviceManager.GetMoneyUnit
        AddHandler _MoneyUnit.CollectCompleted, AddressOf MoneyUnit_CollectCompleted
        AddHandler _MoneyUnit.OnError, AddressOf MoneyUnit_OnError

        ' The three arrays are parallel, so index i must refer to the same denomination in each of
        ' them.
        Dim denomination = {"1", "5", "10", "50", "100", "500", "1000", "2000", "5000", "10000"}
        Dim labels = {P1, P5, P10, P50, P100, P500, P1000, P2000, P5000, P10000}
        Dim buttons = {C1Button, C5Button, C10Button, C50Button, C100Button, C500Button, C1000Button, C2000Button, C5000Button, C10000Button}
        ' Matching is by exact string, so a caps value of "1,5,10" enables only those three rows
        ' and disables the other seven.
        Dim caps = _MoneyUnit.HandleMoneyCaps.Split(","c)
        For i = 0 To labels.Length - 1
            If Array.IndexOf(caps, denomination(i)) >= 0 Then
                labels(i).IsEnabled = True
                buttons(i).IsEnabled = True
            Else
                labels(i).IsEnabled = False
                buttons(i).IsEnabled = False
            End If
        Next

        ' Only the coin buttons (1 to 500) are hidden; the bill buttons keep whatever enabled
        ' state the loop above gave them.
        If Not _MoneyUnit.SupportsReadCounts Then
            C1Button.Visibility = Visibility.Hidden
            C5Button.Visibility = Visibility.Hidden
            C10Button.Visibility = Visibility.Hidden
            C50Button.Visibility = Visibility.Hidden
            C100Button.Visibility = Visibility.Hidden
            C500Button.Visibility = Visibility.Hidden
        End If

        ' Must run before UpdateCounts, which reads _StartCounts on every call.
        _StartCounts = New MoneyUnit.MoneyCountData(_MoneyUnit.GetCounts())
        UpdateCounts()
    End Sub

    ''' <summary>
    ''' Detaches the unit's events so that a later collect or error no longer calls into this closed
    ''' window.
    ''' </summary>
    Private Sub DailyClosingWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        RemoveHandler _MoneyUnit.CollectCompleted, AddressOf MoneyUnit_CollectCompleted
        RemoveHandler _MoneyUnit.OnError, AddressOf MoneyUnit_OnError
    End Sub

    ''' <summary>
    ''' Rebuilds an anonymous DataContext: X holds the start counts and V their values, C the
    ''' current counts and P their values, and D the signed difference per denomination. For
    ''' example, a start C100 of 3 and a current _C100 of 5 gives D100 = (5-3)*100 = "+200円", and an
    ''' equal pair shows "0円".
    ''' </summary>
    Private Sub UpdateCounts()
        'DataContext使って
        Dim n = Function(c As Integer) As String
                    Return c & "枚"
                End Function
        Dim y = Function(v As Integer) As String
                    Return v.ToString("#,0") & "円"
                End Function
        Dim d = Function(v As Integer) As String
                    Return v.ToString("+#,0;-#,0;0") & "円"
                End Function

        Me.DataContext = New With {
            .X1 = n(_StartCounts.C1),
            .X5 = n(_StartCounts.C5),
            .X10 = n(_StartCounts.C10),
            .X50 = n(_StartCounts.C50),
            .X100 = n(_StartCounts.C100),
            .X500 = n(_StartCounts.C500),
            .X1000 = n(_StartCounts.C1000),
            .X2000 = n(_StartCounts.C2000),
            .X5000 = n(_StartCounts.C5000),
            .X10000 = n(_StartCounts.C10000),
            .V1 = y(_StartCounts.C1 * 1),
            .V5 = y(_StartCounts.C5 * 5),
            .V10 = y(_StartCounts.C10 * 10),
            .V50 = y(_StartCounts.C50 * 50),
            .V100 = y(_StartCounts.C100 * 100),
            .V500 = y(_StartCounts.C500 * 500),
            .V1000 = y(_StartCounts.C1000 * 1000),
            .V2000 = y(_StartCounts.C2000 * 2000),
            .V5000 = y(_StartCounts.C5000 * 5000),
            .V10000 = y(_StartCounts.C10000 * 10000),
            .C1 = n(_C1),
            .C5 = n(_C5),
            .C10 = n(_C10),
            .C50 = n(_C50),
            .C100 = n(_C100),
            .C500 = n(_C500),
            .C1000 = n(_C1000),
            .C2000 = n(_C2000),
            .C5000 = n(_C5000),
            .C10000 = n(_C10000),
            .P1 = y(_C1 * 1),
            .P5 = y(_C5 * 5),
            .P10 = y(_C10 * 10),
            .P50 = y(_C50 * 50),
            .P100 = y(_C100 * 100),
            .P500 = y(_C500 * 500),
            .P1000 = y(_C1000 * 1000),
            .P2000 = y(_C2000 * 2000),
            .P5000 = y(_C5000 * 5000),
            .P10000 = y(_C10000 * 10000),
            .D1 = d((_C1 - _StartCounts.C1) * 1),
            .D5 = d((_C5 - _StartCounts.C5) * 5),
            .D10 = d((_C10 - _StartCounts.C10) * 10),
            .D50 = d((_C50 - _StartCounts.C50) * 50),
            .D100 = d((_C100 - _StartCounts.C100) * 100),
            .D500 = d((_C500 - _StartCounts.C500) * 500),
            .D1000 = d((_C1000 - _StartCounts.C1000) * 1000),
            .D2000 = d((_C2000 - _StartCounts.C2000) * 2000),
            .D5000 = d((_C5000 - _StartCounts.C5000) * 5000),
            .D10000 = d((_C10000 - _StartCounts.C10000) * 10000)
        }

        Dim total As Integer
        total = MoneyUnit.CountToValue(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
        PTotal.Content = String.Format("{0:#,0}円", total)
        ' Overall difference: the current total minus the value of the baseline, shown with the
        ' same sign format as the D columns.
        DTotal.Content = String.Format("{0:+#,0;-#,0;0}円", total - _StartCounts.GetValue())
    End Sub

    ''' <summary>
    ''' Each denomination button opens the keypad with a callback that overwrites that one count and
    ''' refreshes the display.
    ''' </summary>
    Private Sub C10000Button_Click(sender As Object, e As RoutedEventArgs) Handles C10000Button.Click
        ShowTenkey(
            Sub(v)
                _C10000 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C5000Button_Click(sender As Object, e As RoutedEventArgs) Handles C5000Button.Click
        ShowTenkey(
            Sub(v)
                _C5000 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C2000Button_Click(sender As Object, e As RoutedEventArgs) Handles C2000Button.Click
        ShowTenkey(
            Sub(v)
                _C2000 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C1000Button_Click(sender As Object, e As RoutedEventArgs) Handles C1000Button.Click
        ShowTenkey(
            Sub(v)
                _C1000 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C500Button_Click(sender As Object, e As RoutedEventArgs) Handles C500Button.Click
        ShowTenkey(
            Sub(v)
                _C500 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C100Button_Click(sender As Object, e As RoutedEventArgs) Handles C100Button.Click
        ShowTenkey(
            Sub(v)
                _C100 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C50Button_Click(sender As Object, e As RoutedEventArgs) Handles C50Button.Click
        ShowTenkey(
            Sub(v)
                _C50 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C10Button_Click(sender As Object, e As RoutedEventArgs) Handles C10Button.Click
        ShowTenkey(
            Sub(v)
                _C10 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C5Button_Click(sender As Object, e As RoutedEventArgs) Handles C5Button.Click
        ShowTenkey(
            Sub(v)
                _C5 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub C1Button_Click(sender As Object, e As RoutedEventArgs) Handles C1Button.Click
        ShowTenkey(
            Sub(v)
                _C1 = v
                UpdateCounts()
            End Sub)
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Locks Cancel and Collect while the unit works. The collect call is deferred through a
    ''' one-shot 100 ms timer, so it runs on a later dispatcher tick, after the progress message has
    ''' had a chance to appear.
    ''' </summary>
    Private Sub CollectButton_Click(sender As Object, e As RoutedEventArgs) Handles CollectButton.Click
        CancelButton.IsEnabled = False
        CollectButton.IsEnabled = False
        ProgressMessage.Visibility = Visibility.Visible
        _UnitError = Nothing

        _Exe = New System.Windows.Threading.DispatcherTimer()
        _Exe.Interval = New TimeSpan(0, 0, 0, 0, 100)
        AddHandler _Exe.Tick, Sub()
                                  ' Stopping on the first tick makes the timer fire only once.
                                  _Exe.Stop()
                                  ' Takes the linked path only for a GloryMoneyUnit when the
                                  ' residual-amount setting is positive; any other unit gets
                                  ' Collect with the same 9999 for all ten denominations.
                                  If TypeOf _MoneyUnit Is GloryMoneyUnit AndAlso My.Settings.MoneyLinkedResidualAmount > 0 Then
                                      CType(_MoneyUnit, GloryMoneyUnit).LinkedCollect()
                                  Else
                                      _MoneyUnit.Collect(9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999)
                                  End If
                              End Sub
        _Exe.Start()
    End Sub

    Private Sub MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        ' Only stores the error text; the user is told about it when the collect completes.
        _UnitError = "コード: " & e.Code & ", " & e.AdditionalInformation
    End Sub

    ''' <summary>
    ''' Completion handler; counts are added, so a keypad value of 2 for _C1000 plus 5 collected
    ''' gives 7.
    ''' </summary>
    Private Sub MoneyUnit_CollectCompleted(sender As Object, e As MoneyUnit.MoneyEventArgs)
        ProgressMessage.Visibility = Visibility.Collapsed

        _C1 += e.Count1
        _C5 += e.Count5
        _C10 += e.Count10
        _C50 += e.Count50
        _C100 += e.Count100
        _C500 += e.Count500
        _C1000 += e.Count1000
        _C2000 += e.Count2000
        _C5000 += e.Count5000
        _C10000 += e.Count10000

        UpdateCounts()

        ' Finish becomes available after any completion. On an error, Collect is re-enabled so the
        ' user can retry, but Cancel stays disabled.
        FinishButton.IsEnabled = True
        If _UnitError IsNot Nothing Then
            MessageWindow.ShowMessage("回収中にエラーがありました。詰まりがないか確認して、再度回収実行するか登録後POSで訂正してください。")
            CollectButton.IsEnabled = True
        End If
    End Sub

    Private Sub FinishButton_Click(sender As Object, e As RoutedEventArgs) Handles FinishButton.Click
        ' A clerk number of 0 abandons finishing and leaves the window open with nothing recorded.
        Dim clerkNo = ClerkInputWindow.ShowInput()
        If clerkNo <> 0 Then
            ' Built from the current _C fields, so it includes both keypad entries and collected
            ' amounts.
            Dim currentCounts = New MoneyUnit.MoneyCountData(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
            Dim closeInfo = New PMHost.DailyClosingInfo With {
                .TotalDepositAmount = _Sales.TotalDeposit,
                .TotalWithdrawAmount = _Sales.TotalWithdraw + _Sales.TotalCollect,
                .TotalSales = _Sales.TotalSales,
                .ExpectedCashAmount = _StartCounts.GetValue(),
                .ActualCashAmount = currentCounts.GetValue(),
                .CollectCounts = currentCounts.GetCountsString(1, False),
                .ClerkID = clerkNo}

            ' The steps run in this order: print, close the unit, record the closing in
            ' DataManager, then reset sales only when the Open24Hrs setting is on.
            DeviceManager.GetPrinter().PrintClosingReport(_Sales, closeInfo)
            _MoneyUnit.DoDailyClosing(closeInfo.ExpectedCashAmount, closeInfo.ActualCashAmount)
            Dim data = DataManager.GetInstance
            data.DailyClosing(closeInfo)
            If My.Settings.Open24Hrs Then
                data.ResetSales()
            End If
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each opening starts from 0 and replaces any earlier callback, so a keypad left open is
    ''' retargeted by the next denomination button.
    ''' </summary>
    Private Sub ShowTenkey(finish As Action(Of Integer))
        TenkeyText.Text = "0枚"
        _TenkeyValue = 0
        Tenkey.Visibility = Visibility.Visible
        _TenkeyAction = finish
    End Sub
    Private Sub EndTenkey()
        Tenkey.Visibility = Visibility.Hidden
    End Sub
    Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num0Button.Click, Num1Button.Click, Num2Button.Click, Num3Button.Click, Num4Button.Click, Num5Button.Click, Num6Button.Click, Num7Button.Click, Num8Button.Click, Num9Button.Click
        ' The digit comes from the button's Content text, so each digit button's caption must be a
        ' single number.
        Dim n As Integer = Integer.Parse(CStr(CType(sender, Button).Content))

        ' New digits are appended only while the value is below 1000, which caps entry at four
        ' digits: 999 followed by 9 gives 9999, and any further digit is ignored.
        If (_TenkeyValue < 1000) Then
            _TenkeyValue = _TenkeyValue * 10 + n
        End If

        TenkeyText.Text = _TenkeyValue.ToString() & "枚"
    End Sub
    ''' <summary>
    ''' Cancel hides the keypad without calling the callback, so the count stays unchanged.
    ''' </summary>
    Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
        EndTenkey()
    End Sub
    Private Sub NumConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles NumConfirmButton.Click
        ' The value is passed even when it is 0, so confirming without typing sets that
        ' denomination's count to zero.
        _TenkeyAction(_TenkeyValue)
        EndTenkey()
    End Sub
End Class
