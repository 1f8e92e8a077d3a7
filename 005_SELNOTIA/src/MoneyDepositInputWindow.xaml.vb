' Lets the operator enter a piece count for each coin and note denomination on an on-screen
' keypad, then deposits or withdraws that cash through the money unit, logs the amount and prints
' a report. On load the window takes the money unit from DeviceManager. It enables only the
' denominations the unit reports it handles, and reads the cassette counts into the _R fields and
' the bound labels. Each denomination button opens the keypad with a callback that stores the
' confirmed count in its _C field, refreshes its labels and recomputes the total. StartButton then
' hands all ten _C counts to the device, the log and the printer. The error handler is attached on
' load and detached on close.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class MoneyDepositInputWindow

    ''' <summary>
    ''' When True, each confirmed count is capped at the cassette count and Start withdraws;
    ''' otherwise Start deposits. It is read at confirm and start time, so it must be set before the
    ''' operator uses the window.
    ''' </summary>
    Public Property Withdrawal As Boolean

    Dim _MoneyUnit As MoneyUnit
    ''' <summary>
    ''' Counts entered by the operator, one per denomination. Every device, log and print call
    ''' passes them in the order 1, 5, 10, 50, 100, 500, 1000, 2000, 5000, 10000.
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

    ''' <summary>
    ''' Cassette counts parsed in UpdateCounts. A denomination the unit does not report stays 0, so
    ''' in withdrawal mode its entered count is capped to 0.
    ''' </summary>
    Dim _R10000 As Integer = 0
    Dim _R5000 As Integer = 0
    Dim _R2000 As Integer = 0
    Dim _R1000 As Integer = 0
    Dim _R500 As Integer = 0
    Dim _R100 As Integer = 0
    Dim _R50 As Integer = 0
    Dim _R10 As Integer = 0
    Dim _R5 As Integer = 0
    Dim _R1 As Integer = 0

    ''' <summary>
    ''' Digits typed so far on the keypad, and the callback of the denomination button that opened
    ''' it.
    ''' </summary>
    Dim _TenkeyValue As Integer = 0
    Dim _TenkeyAction As Action(Of Integer)


    Private Sub MoneyDepositInputWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _MoneyUnit = DeviceManager.GetMoneyUnit()

        ' These three arrays are matched by index, so their orders must stay aligned.
        Dim MoneyUnitKinds As String() = {"1", "5", "10", "50", "100", "500", "1000", "2000", "5000", "10000"}
        Dim MoneyUnitLabels As Label() = {P1, P5, P10, P50, P100, P500, P1000, P2000, P5000, P10000}
        Dim MoneyUnitButtons As Button() = {C1Button, C5Button, C10Button, C50Button, C100Button, C500Button, C1000Button, C2000Button, C5000Button, C10000Button}

        ' Denominations are matched as exact strings against the comma-separated list. For
        ' example, "1,10,100" enables only the 1, 10 and 100 rows, and an entry with a space such
        ' as " 10" would not match.
        Dim HandledMoneyUnit As String() = _MoneyUnit.HandleMoneyCaps.Split(","c)
        For i As Integer = 0 To MoneyUnitLabels.Length - 1
            If Array.IndexOf(HandledMoneyUnit, MoneyUnitKinds(i)) >= 0 Then ' Enabled
                MoneyUnitLabels(i).IsEnabled = True
                MoneyUnitButtons(i).IsEnabled = True
            Else ' Disabled
                MoneyUnitLabels(i).IsEnabled = False
                MoneyUnitButtons(i).IsEnabled = False
            End If
        Next

        ' Start stays disabled until UpdateTotal sees a nonzero total.
        StartButton.IsEnabled = False
        UpdateCounts()

        AddHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError

    End Sub

    ''' <summary>
    ''' Detaches the same handler attached on load, so a closed window no longer reacts to device
    ''' errors.
    ''' </summary>
    Private Sub MoneyDepositInputWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
    End Sub

    ''' <summary>
    ''' Parses "denomination:count" pairs separated by commas or semicolons. For example,
    ''' "1:20,5:3;10:0" shows "20枚", "3枚" and "0枚", and sets _R1=20, _R5=3 and _R10=0. Denominations
    ''' not listed keep an empty label, and an empty string leaves every label blank.
    ''' </summary>
    Private Sub UpdateCounts()
        Dim counts As String = _MoneyUnit.GetCounts()
        Dim countTexts = New Dictionary(Of Integer, String) From {
            {1, ""},
            {5, ""},
            {10, ""},
            {50, ""},
            {100, ""},
            {500, ""},
            {1000, ""},
            {2000, ""},
            {5000, ""},
            {10000, ""}
        }
        If counts <> "" Then
            Dim countPairs As String() = counts.Split(New Char() {","c, ";"c})
            For Each pairText As String In countPairs
                Dim parts = pairText.Split(":"c)
                ' Each pair needs both a denomination and a count, or nums(1) fails. Integer.Parse
                ' throws on a non-numeric part.
                Dim nums = parts.Select(Function(s, i) Integer.Parse(s)).ToArray()
                countTexts(nums(0)) = nums(1) & "枚"
                ' カセット内の枚数をセット
                Dim denomCount = pairText.Split(":"c)
                Select Case denomCount(0)
                    Case "1"
                        _R1 = Integer.Parse(denomCount(1))
                    Case "5"
                        _R5 = Integer.Parse(denomCount(1))
                    Case "10"
                        _R10 = Integer.Parse(denomCount(1))
                    Case "50"
                        _R50 = Integer.Parse(denomCount(1))
                    Case "100"
                        _R100 = Integer.Parse(denomCount(1))
                    Case "500"
                        _R500 = Integer.Parse(denomCount(1))
                    Case "1000"
                        _R1000 = Integer.Parse(denomCount(1))
                    Case "2000"
                        _R2000 = Integer.Parse(denomCount(1))
                    Case "5000"
                        _R5000 = Integer.Parse(denomCount(1))
                    Case "10000"
                        _R10000 = Integer.Parse(denomCount(1))
                End Select
            Next
        End If
        ' A new anonymous object replaces the DataContext, so the X1 to X10000 bindings refresh
        ' together.
        DataContext = New With {.X1 = countTexts(1), .X5 = countTexts(5), .X10 = countTexts(10), .X50 = countTexts(50), .X100 = countTexts(100), .X500 = countTexts(500), .X1000 = countTexts(1000), .X2000 = countTexts(2000), .X5000 = countTexts(5000), .X10000 = countTexts(10000)}
    End Sub

    Private Sub UpdateTotal()
        ' The total is recomputed from all ten _C counts on every confirm, not accumulated.
        Dim total As Integer = MoneyUnit.CountToValue(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
        ' For example, 12345 is shown as "12,345円".
        PTotal.Content = String.Format("{0:#,0}円", total)
        If total = 0 Then
            StartButton.IsEnabled = False
        Else
            StartButton.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Every denomination button follows this pattern. For example, in withdrawal mode with
    ''' _R10000=3, entering 5 stores 3, shows "3枚" and "30,000円".
    ''' </summary>
    Private Sub C10000Button_Click(sender As Object, e As RoutedEventArgs) Handles C10000Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R10000), v)
                       _C10000 = v
                       C10000Button.Content = String.Format("{0:#,0}枚", v)
                       P10000.Content = String.Format("{0:#,0}円", v * 10000)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C5000Button_Click(sender As Object, e As RoutedEventArgs) Handles C5000Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R5000), v)
                       _C5000 = v
                       C5000Button.Content = String.Format("{0:#,0}枚", v)
                       P5000.Content = String.Format("{0:#,0}円", v * 5000)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C2000Button_Click(sender As Object, e As RoutedEventArgs) Handles C2000Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R2000), v)
                       _C2000 = v
                       C2000Button.Content = String.Format("{0:#,0}枚", v)
                       P2000.Content = String.Format("{0:#,0}円", v * 2000)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C1000Button_Click(sender As Object, e As RoutedEventArgs) Handles C1000Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R1000), v)
                       _C1000 = v
                       C1000Button.Content = String.Format("{0:#,0}枚", v)
                       P1000.Content = String.Format("{0:#,0}円", v * 1000)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C500Button_Click(sender As Object, e As RoutedEventArgs) Handles C500Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R500), v)
                       _C500 = v
                       C500Button.Content = String.Format("{0:#,0}枚", v)
                       P500.Content = String.Format("{0:#,0}円", v * 500)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C100Button_Click(sender As Object, e As RoutedEventArgs) Handles C100Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R100), v)
                       _C100 = v
                       C100Button.Content = String.Format("{0:#,0}枚", v)
                       P100.Content = String.Format("{0:#,0}円", v * 100)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C50Button_Click(sender As Object, e As RoutedEventArgs) Handles C50Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R50), v)
                       _C50 = v
                       C50Button.Content = String.Format("{0:#,0}枚", v)
                       P50.Content = String.Format("{0:#,0}円", v * 50)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C10Button_Click(sender As Object, e As RoutedEventArgs) Handles C10Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R10), v)
                       _C10 = v
                       C10Button.Content = String.Format("{0:#,0}枚", v)
                       P10.Content = String.Format("{0:#,0}円", v * 10)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C5Button_Click(sender As Object, e As RoutedEventArgs) Handles C5Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R5), v)
                       _C5 = v
                       C5Button.Content = String.Format("{0:#,0}枚", v)
                       P5.Content = String.Format("{0:#,0}円", v * 5)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub C1Button_Click(sender As Object, e As RoutedEventArgs) Handles C1Button.Click
        ShowTenkey(Sub(v As Integer)
                       v = If(Withdrawal, Math.Min(v, _R1), v)
                       _C1 = v
                       C1Button.Content = String.Format("{0:#,0}枚", v)
                       ' For the 1-yen row the count is also the yen amount, so no multiplier is
                       ' needed.
                       P1.Content = String.Format("{0:#,0}円", v)
                       UpdateTotal()
                   End Sub)
    End Sub

    Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs) Handles StartButton.Click
        If Withdrawal Then
            ' If money is still left in the outlet, a message is shown and the window stays open
            ' without withdrawing.
            If _MoneyUnit.IsResidual Then
                MessageWindow.ShowMessage("出金口の貨幣を取り除いてください")
                Return
            Else
                If _MoneyUnit.SupportsReadCounts Then
                    ' The message is made visible first. The withdrawal is deferred through a 100
                    ' ms timer so the window can render the message before the device call runs.
                    Message.Visibility = Visibility.Visible
                    Dim timer As DispatcherTimer = New DispatcherTimer()
                    timer.Interval = New TimeSpan(0, 0, 0, 0, 100) '100ms間隔
                    AddHandler timer.Tick, Sub()
                                               ' The timer is stopped first so the tick runs only
                                               ' once.
                                               timer.Stop()
                                               _MoneyUnit.WithdrawInput(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
                                               DataManager.GetInstance().LogWithdraw(MoneyUnit.CountToValue(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000))
                                               ' Printing happens inside the tick. The Return below
                                               ' skips the shared print and close at the end of the
                                               ' method, so the report is printed once.
                                               DeviceManager.GetPrinter().PrintDepositAndWithdrawReport(Not Withdrawal, False, _C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
                                               ' This blocks the UI thread for 500 ms before the
                                               ' message is hidden.
                                               System.Threading.Thread.Sleep(500)
                                               Message.Visibility = Visibility.Collapsed
                                               ' Error guidance is offered only when the unit
                                               ' supports it, before the window closes.
                                               If _MoneyUnit.CanUseErrorGuidance() Then
                                                   _MoneyUnit.ShowErrorGuidance()
                                               End If
                                               Me.Close()
                                           End Sub
                    timer.Start()
                    Return
                Else
                    ' Without count reading, the withdrawal runs at once and falls through to the
                    ' shared print and close below.
                    _MoneyUnit.WithdrawInput(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
                    DataManager.GetInstance().LogWithdraw(MoneyUnit.CountToValue(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000))
                End If
            End If
        Else
            _MoneyUnit.DepositInput(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
            DataManager.GetInstance().LogDeposit(MoneyUnit.CountToValue(_C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000))
        End If
        ' The first argument is True for a deposit and False for a withdrawal.
        DeviceManager.GetPrinter().PrintDepositAndWithdrawReport(Not Withdrawal, False, _C1, _C5, _C10, _C50, _C100, _C500, _C1000, _C2000, _C5000, _C10000)
        Me.Close()
    End Sub


#Region "Tenkey"
    ''' <summary>
    ''' Each opening starts from 0, so a confirmed value replaces the previous count for that
    ''' denomination rather than adding to it. Focus is cleared so keyboard input does not go to
    ''' another control while the keypad is shown.
    ''' </summary>
    Private Sub ShowTenkey(ByVal finish As Action(Of Integer))
        System.Windows.Input.Keyboard.ClearFocus()
        TenkeyText.Text = "0枚"
        _TenkeyValue = 0
        Tenkey.Visibility = Visibility.Visible
        _TenkeyAction = finish
    End Sub

    Private Sub EndTenkey()
        Tenkey.Visibility = Visibility.Hidden
    End Sub

    Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num7Button.Click,
                                                                        Num8Button.Click,
                                                                        Num9Button.Click,
                                                                        Num4Button.Click,
                                                                        Num5Button.Click,
                                                                        Num6Button.Click,
                                                                        Num1Button.Click,
                                                                        Num2Button.Click,
                                                                        Num3Button.Click,
                                                                        Num0Button.Click
        ' The digit comes from the button's Content, which must be a single numeric string.
        Dim v As Integer = Integer.Parse(CStr(CType(sender, Button).Content))
        ' Digits are appended only while the value is below 1000, so at most four digits are kept.
        ' For example, 999 then 9 gives 9999, while 1000 followed by any digit stays 1000.
        If _TenkeyValue < 1000 Then
            _TenkeyValue = _TenkeyValue * 10 + v
        End If
        TenkeyText.Text = _TenkeyValue.ToString() & "枚"
    End Sub

    ''' <summary>
    ''' Hides the keypad without calling the callback, so the previous count and labels remain.
    ''' </summary>
    Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
        EndTenkey()
    End Sub

    ''' <summary>
    ''' Confirming with nothing typed passes 0, which clears that denomination's count.
    ''' </summary>
    Private Sub NumConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles NumConfirmButton.Click
        _TenkeyAction.Invoke(_TenkeyValue)
        EndTenkey()
    End Sub

#End Region

    ''' <summary>
    ''' Closes without any device, log or print call.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' On a device error the operator may choose to reset the devices. The window closes either
    ''' way, without completing the operation.
    ''' </summary>
    Private Sub _MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        If ConfirmWindow.ShowConfirm("操作はエラーになりました。", "リセット", "閉じる") Then
            DeviceManager.ResetDevices()
        End If
        Me.Close()
    End Sub

End Class
