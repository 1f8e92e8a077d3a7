' Drives the cash payment screen. On Loaded it fetches the shared data manager, money unit and
' transaction controller, subscribes to room-info, deposit, cash-insert and window-controller
' events, and starts a half-second polling timer. Every event leads to UpdateData, which
' recomputes the billed, inserted, remaining and change amounts into the DataContext and shows the
' complete button once nothing remains. Buttons forward the user's choice to the window controller
' as a string name. Closing removes the handlers that Loaded added and stops the timer, so the two
' lists must stay paired.
Imports System.ComponentModel
Imports System.Threading.Thread
Imports System.Windows.Controls.Image
Imports Newtonsoft.Json
Imports SELNOTIA.PMHost
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Partial Public Class PaymentWindow
    Dim Dataman As DataManager
    Dim MoneyUnit As MoneyUnit
    Dim Tran As TransactionController
    Dim Timer As DispatcherTimer
    Dim _WinCon As WindowController
    ''' <summary>
    ''' Set while cash is going in, and cleared after the post-deposit delay or when room info
    ''' changes.
    ''' </summary>
    Dim _Waiting As Boolean
    ''' <summary>
    ''' Last "fully paid" state, so the button swap and sound happen only when that state changes.
    ''' </summary>
    Dim _LastAmountSatisfied As Boolean
    Dim _Scanner As BarcodeScanner

    ''' <summary>
    ''' Dataman, MoneyUnit and Tran are assigned only in Loaded, so UpdateData must not run before
    ''' then.
    ''' </summary>
    Public Sub New(wincon As WindowController)



        InitializeComponent()
        Me._WinCon = wincon
        Me._Scanner = DeviceManager.GetScanner()
        TestButton.Visibility = Visibility.Hidden
    End Sub

    Private Sub UpdateData(Optional isFirst As Boolean = False, Optional PlayGuidance As Boolean = False)
        ' Any exception is logged, and a failed read leaves the previous figures on screen.
        Try
            Dim summary = Dataman.SummaryRoomInfo
            Dim TransactionData = Dataman.TransactionData
            If summary.RoomCourseID > 0 Then
                ' Finds the course whose comma-separated CourseData contains the ID, e.g.
                ' CourseData "3,7" matches RoomCourseID 7.
                Dim roomname As String = RoomCourse.GetAll()?.FirstOrDefault(Function(c As RoomCourse) c.CourseData.Split(","c).Any(Function(s) summary.RoomCourseID.ToString() = s))?.Name
                If roomname = "" Then
                    Dim name As String = summary.RoomCourseName
                End If
            End If

            Dim bill As Integer = Math.Max(0, summary.BilledAmount)

            ' On first display, or when cash is unavailable, the inserted amount counts as 0.
            Dim insert As Integer = If(isFirst OrElse Not Dataman.CashAvailable, 0, MoneyUnit.GetDepositAmount())
            ' Example: bill 1000 with 1500 inserted gives remain 0 and change 500; with 300
            ' inserted it gives remain 700 and change 0.
            Dim remain As Integer = Math.Max(0, bill - insert)
            Dim change As Integer = Math.Max(0, insert - summary.BilledAmount)

            ' The XAML bindings read these anonymous property names, so renaming one silently
            ' breaks its binding.
            Me.DataContext = New With {.BilledAmount = bill, .TotalInput = insert, .AmountLeft = remain, .ChangeAmount = change}

            If Not isFirst Then
                Dim satisfied As Boolean = (remain = 0)
                ' PlayGuidance forces this block even when the paid state has not changed.
                If _LastAmountSatisfied <> satisfied OrElse PlayGuidance Then
                    If satisfied Then
                        CompleteButtonDisabled.Visibility = Visibility.Collapsed
                        CompleteButton.Visibility = Visibility.Visible
                        ' The confirm sound plays only when auto-finish is off.
                        If My.Settings.CashAutoFinish = False Then
                            Util.PlayMedia(Util.WavPath & "payment_cash_confirm.wav")
                        End If
                    Else
                        If PlayGuidance Then
                            DeviceManager.IsCatEnabled()
                        End If
                    End If
                End If
                _LastAmountSatisfied = satisfied
            End If
        Catch ex As Exception
            Logger.WriteTrace("ERROR", "PaymentWindow.UpdateData failed: {0}", ex.ToString())
        End Try
    End Sub

    Private Sub PaymentWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Dataman = DataManager.GetInstance()
        MoneyUnit = DeviceManager.GetMoneyUnit()
        Tran = TransactionController.GetInstance()

        ' isFirst shows the insert as 0 and skips the button logic, so the paid state is first
        ' judged on a later update.
        UpdateData(True)

        AddHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction


        AddHandler Dataman.RoomInfoUpdated, AddressOf RoomInfoUpdated

        AddHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
        AddHandler MoneyUnit.InsertCash, AddressOf MoneyUnit_InsertCash
        Timer = New DispatcherTimer()
        ' 5,000,000 ticks of 100 ns each gives 0.5 seconds.
        Timer.Interval = New TimeSpan(5000000)
        AddHandler Timer.Tick, AddressOf Timer_Tick
        Timer.Start()
    End Sub

    Private Sub RoomInfoUpdated(sender As Object, e As EventArgs)
        ' The event may arrive off the UI thread, so the work is queued on the dispatcher before
        ' it touches controls.
        Dispatcher.BeginInvoke(Sub()
                                   _Waiting = False


                                   UpdateData(, True)
                               End Sub)
    End Sub

    Private Sub DepositUpdated(sender As Object, e As EventArgs)
        Dispatcher.BeginInvoke(Sub()
                                   UpdateData()
                               End Sub)
    End Sub

    ''' <summary>
    ''' The publishers come from shared accessors, so any handler left attached would keep calling
    ''' into the closed window.
    ''' </summary>
    Private Sub PaymentWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing

        RemoveHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction

        RemoveHandler Dataman.RoomInfoUpdated, AddressOf RoomInfoUpdated

        RemoveHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
        RemoveHandler MoneyUnit.InsertCash, AddressOf MoneyUnit_InsertCash
        Timer.Stop()
        RemoveHandler Timer.Tick, AddressOf Timer_Tick

        ' The discount code is cleared so that it does not carry over to the next payment.
        Dataman.DiscountCode = 0
    End Sub

    Private Sub PaymentCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick

        ' The single modal is reused, so its type must be set and applied before it is shown.
        Modal.ModalType = ModalControl.ModalTypes.PaymentCancel
        Modal.UpdateModalType()
        Modal.Visibility = Visibility.Visible
    End Sub

    Private Sub ChangePaymentMethodButton_Click(sender As Object, e As RoutedEventArgs) Handles ChangePaymentMethodButton.ButtonClick
        _WinCon.NotifyClick(Me, "Back")
    End Sub

    Private Sub CompleteButton_Click(sender As Object, e As RoutedEventArgs) Handles CompleteButton.ButtonClick
        _WinCon.NotifyClick(Me, "Complete")
    End Sub

    Private Sub ModalContinueButton_Click(sender As Object, e As ModalControl.ModalButtonEventArgs) Handles Modal.ModalButtonClick
        Modal.Visibility = Visibility.Collapsed

        ' Only the PaymentCancel button forwards a notice; other modal buttons just hide the
        ' modal.
        If e.ButtonType = "PaymentCancel" Then
            _WinCon.NotifyClick(Me, "PaymentCancel")
        End If
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)

        ' Polls the money unit every half second, which can raise deposit events.
        MoneyUnit.TimerUpdate()

        Dim x = Dataman.SummaryRoomInfo

    End Sub

    '外部からの通知
    Private Sub WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        ' These action names must match the strings that the window controller's senders use.
        Select Case e.ActionName
            'I/Oからのイベント通知
            Case "UpdateData"
                UpdateData()
                Return
            Case "CashStarted"
                ' The cash start forces the guidance pass in UpdateData.
                UpdateData(, True)
                Return
            Case "CompButtonVisible"
                If My.Settings.CashAutoFinish = True Then
                    Dim bill As Integer = Dataman.SummaryRoomInfo.BilledAmount
                End If
                Return
            Case "CompButtonHidden"
                Return
        End Select
    End Sub

    Private Sub MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs)

        Dispatcher.BeginInvoke(Sub()
                                   UpdateData()
                               End Sub)
    End Sub

    Private Sub MoneyUnit_InsertCash(sender As Object, e As MoneyUnit.InsertEventArgs)
        ' While depositing, the complete button is disabled; it is re-enabled 1.5 seconds after
        ' depositing stops.
        If e.Depositing Then
            _Waiting = True
            CompleteButton.IsEnabled = False
            UpdateData()
        Else
            ' A new one-shot timer is made per event and stops itself on its first tick.
            Dim delayTimer = New DispatcherTimer()
            AddHandler delayTimer.Tick, Sub()
                                            delayTimer.Stop()
                                            _Waiting = False
                                            CompleteButton.IsEnabled = True
                                            UpdateData()
                                        End Sub
            delayTimer.Interval = TimeSpan.FromMilliseconds(1500)
            delayTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Hidden by the constructor, so it is clickable only if made visible elsewhere.
    ''' </summary>
    Private Sub TestButton_Click(sender As Object, e As RoutedEventArgs) Handles TestButton.Click

        _WinCon.NotifyClick(Me, "Test")
    End Sub
End Class
