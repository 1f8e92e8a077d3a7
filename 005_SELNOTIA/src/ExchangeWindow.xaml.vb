' Shows deposited money during an exchange and works out whether it can be completed, recomputing
' that state whenever the money unit reports a deposit change. On load the window fetches the
' money unit, fills the DataContext once and starts a half-second timer that drives the unit's
' TimerUpdate, while deposit events queue UpdateData onto the dispatcher. Buttons and controller
' actions go through the WindowController, and closing stops the timer and drops both event links.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class ExchangeWindow
    ''' <summary>
    ''' Set in the Loaded handler; because the field is WithEvents, that assignment attaches
    ''' MoneyUnit_DepositAmountChanged.
    ''' </summary>
    Private WithEvents MoneyUnit As MoneyUnit
    Private WithEvents Timer As DispatcherTimer
    Private WithEvents _WinCon As WindowController

    Public Sub New(wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
    End Sub

    ''' <summary>
    ''' Builds an anonymous DataContext from two "denomination:count" lists split on commas or
    ''' semicolons. The c1..c1000 tallies come from GetCounts, and any key that is absent stays
    ''' zero. Each deposited denomination is turned into how many smaller units breaking it would
    ''' need. For example, depositing one 500 and two 100s gives requires100 = 5 and requires10 =
    ''' 20.
    ''' </summary>
    Private Sub UpdateData()
        Dim c1 As Integer
        Dim c5 As Integer
        Dim c10 As Integer
        Dim c100 As Integer
        Dim c1000 As Integer
        For Each m1 In MoneyUnit.GetCounts().Split(","c, ";"c)
            Dim m = m1.Split(":")
            Select Case m(0)
                Case "1"
                    c1 = Integer.Parse(m(1))
                Case "5"
                    c5 = Integer.Parse(m(1))
                Case "10"
                    c10 = Integer.Parse(m(1))
                Case "100"
                    c100 = Integer.Parse(m(1))
                Case "1000"
                    c1000 = Integer.Parse(m(1))
            End Select
        Next
        Dim requires1 As Integer
        Dim requires5 As Integer
        Dim requires10 As Integer
        Dim requires100 As Integer
        Dim requires1000 As Integer
        For Each m1 In MoneyUnit.GetDepositCounts().Split(","c, ";"c)
            Dim m = m1.Split(":")
            Select Case m(0)
                Case "1"
                    requires1 += Integer.Parse(m(1))
                Case "5"
                    requires5 += Integer.Parse(m(1))
                Case "10"
                    requires10 += Integer.Parse(m(1))
                Case "50"
                    requires10 += Integer.Parse(m(1)) * 5
                Case "100"
                    requires10 += Integer.Parse(m(1)) * 10
                Case "500"
                    requires100 += Integer.Parse(m(1)) * 5
                Case "1000"
                    requires100 += Integer.Parse(m(1)) * 10
                Case "2000"
                    requires1000 += Integer.Parse(m(1)) * 2
                Case "5000"
                    requires1000 += Integer.Parse(m(1)) * 5
                Case "10000"
                    requires1000 += Integer.Parse(m(1)) * 10
            End Select
        Next
        ' AmountSatisfied needs at least 50 deposited and every GetCounts tally to cover its
        ' requirement. CountsShortage is true when any tally falls short, whatever the amount.
        Dim depositAmount As Integer = MoneyUnit.GetDepositAmount
        DataContext = New With {
            .TotalInput = depositAmount,
            .AmountSatisfied = depositAmount >= 50 AndAlso
            c1 >= requires1 AndAlso
            c5 >= requires5 AndAlso
            c10 >= requires10 AndAlso
            c100 >= requires100 AndAlso
            Not c1000 < requires1000,
            .CountsShortage = (c1 < requires1 OrElse
            c5 < requires5 OrElse
            c10 < requires10 OrElse
            c100 < requires100 OrElse
            c1000 < requires1000)}
    End Sub

    Private Sub PaymentWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Assigning the WithEvents field hooks DepositAmountChanged, and it must come before
        ' UpdateData, which reads MoneyUnit.
        MoneyUnit = DeviceManager.GetMoneyUnit()
        Call UpdateData()
        ' Each 500 ms tick calls MoneyUnit.TimerUpdate, and because this is a DispatcherTimer the
        ' tick runs on the UI thread.
        Timer = New DispatcherTimer()
        Timer.Interval = TimeSpan.FromMilliseconds(500)
        Timer.Start()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub CompleteButton_Click(sender As Object, e As RoutedEventArgs) Handles CompleteButton.Click
        _WinCon.NotifyClick(Me, "Complete")
    End Sub

    Private Sub MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs) Handles MoneyUnit.DepositAmountChanged
        ' BeginInvoke queues the refresh on the window's dispatcher, so DataContext is assigned on
        ' the UI thread whichever thread raised the event.
        Dispatcher.BeginInvoke(Sub()
                                   UpdateData()
                               End Sub)
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        MoneyUnit.TimerUpdate()
    End Sub

    Private Sub ExchangeWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' The null checks cover a window closed before Loaded ran, and assigning Nothing to the
        ' WithEvents controller also detaches the WindowAction handler.
        If Timer IsNot Nothing Then Timer.Stop()
        If MoneyUnit IsNot Nothing Then RemoveHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
        _WinCon = Nothing
    End Sub

    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs) Handles _WinCon.WindowAction
        ' Completed hides the input and both buttons and swaps in a translated completion
        ' background. CompletedAndBack closes the window, and other action names are ignored.
        If e.ActionName = "Completed" Then
            CancelButton.Visibility = Visibility.Collapsed
            CompleteButton.Visibility = Visibility.Collapsed
            InputAmount.Visibility = Visibility.Collapsed
            Dim url = WindowController.GetTranslatedUri("pack://application:,,,/res/bg_completed_exchange.jpg")
            Background1.Source = BitmapFrame.Create(New Uri(url))
        ElseIf e.ActionName = "CompletedAndBack" Then
            Me.Close()
        End If
    End Sub
End Class
