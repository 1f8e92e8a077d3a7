' Payment-method selection screen that reads the bill and point figures from the shared
' DataManager singleton and shows only the payment buttons that the settings and DeviceManager
' allow. Loading sets the point-button state, then calls UpdateView for amounts, layout and button
' visibility, then subscribes to the modal's button event, which Closed removes again. Each button
' reports a key string to the WindowController through NotifyClick. Cash and credit first store a
' PaymentMethod in the transaction data. Cancel, detail, modal answers and any mouse-down on the
' window send "Dummy" unless the cancel modal is confirmed.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class PaymentSelectWindow

    ''' <summary>
    ''' Receives every key string this window reports.
    ''' </summary>
    Private _WinCon As WindowController
    Private _DataMan As DataManager
    Private _UsePoint As Boolean = False

    Sub New(wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
    End Sub

    Private Sub PaymentSelectWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Must be assigned before UpdateView, which reads SummaryRoomInfo and UsePoint through it.
        _DataMan = DataManager.GetInstance

        ' A PointUsable of zero or less shows the disabled placeholder in place of the point
        ' button and balance.
        If _DataMan.SummaryRoomInfo.PointUsable > 0 Then
            PointButton.Visibility = Visibility.Visible
            PointText.Visibility = Visibility.Visible
            DisablePointButton.Visibility = Visibility.Hidden
        Else
            PointButton.Visibility = Visibility.Hidden
            PointText.Visibility = Visibility.Hidden
            DisablePointButton.Visibility = Visibility.Visible
        End If

        UpdateView()

        ' Attached on load and detached in Closed, so a closed window stops receiving modal
        ' clicks.
        AddHandler Modal.ModalButtonClick, AddressOf ModalButton_Click
    End Sub

    Private Sub PaymentSelectWindow_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        RemoveHandler Modal.ModalButtonClick, AddressOf ModalButton_Click
    End Sub

    Private Sub PaymentCancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        ' The type is set before UpdateModalType so the modal shows the cancel variant.
        ' Cancellation is only reported once the modal returns "PaymentCancel".
        Modal.ModalType = ModalControl.ModalTypes.PaymentCancel
        Modal.UpdateModalType()
        Modal.Visibility = Visibility.Visible
        _WinCon.NotifyClick(Me, "Dummy")
    End Sub
    Private Sub DetailButton_Click(sender As Object, e As RoutedEventArgs) Handles DetailButton.ButtonClick
        Detail.UpdateView()
        Detail.Visibility = Windows.Visibility.Visible
        _WinCon.NotifyClick(Me, "Dummy")
    End Sub

    Private Sub CashButton_Click(sender As Object, e As RoutedEventArgs) Handles CashButton.ButtonClick
        ' The method is stored before notifying, so the controller already sees it when it handles
        ' "Cash".
        DataManager.GetInstance.TransactionData.PaymentMethod = PaymentMethod.Cash
        _WinCon.NotifyClick(Me, "Cash")
    End Sub

    Private Sub CreditButton_Click(sender As Object, e As RoutedEventArgs) Handles CreditButton.ButtonClick
        DataManager.GetInstance.TransactionData.PaymentMethod = PaymentMethod.MultiIF
        _WinCon.NotifyClick(Me, "Credit")
    End Sub

    ''' <summary>
    ''' Unlike cash and credit, no PaymentMethod is set here; only the key is reported.
    ''' </summary>
    Private Sub EmoneyButton_Click(sender As Object, e As RoutedEventArgs) Handles EmoneyButton.ButtonClick
        _WinCon.NotifyClick(Me, "Emoney")
    End Sub

    Private Sub CodeButton_Click(sender As Object, e As RoutedEventArgs) Handles CodeButton.ButtonClick
        _WinCon.NotifyClick(Me, "Code")
    End Sub

    Private Sub PointButton_Click(sender As Object, e As RoutedEventArgs) Handles PointButton.ButtonClick
        _WinCon.NotifyClick(Me, "UsePoint")
    End Sub

    Private Sub UpdateView()
        Dim roomInfo As PMHost.RoomInfo = _DataMan.SummaryRoomInfo

        ' "N0" adds group separators and drops decimals, so 12345 shows as "12,345" under a
        ' comma-grouping culture.
        AmountText.Text = roomInfo.BilledAmount.ToString("N0")
        PointText.Text = String.Format("(所有ポイント : {0}pt)", roomInfo.PointUsable.ToString("N0"))
        UsePointText.Text = roomInfo.PointUse.ToString("N0")

        ' With points in use, the amount row grows from 194 to 302 to fit the used-point line, and
        ' the gap and button rows shrink.
        If _DataMan.UsePoint Then
            BackgroundImage.Source = New BitmapImage(New Uri("pack://application:,,,/res/bg_paymentselect_usepoint.jpg"))
            AmountRow.Height = New GridLength(302)
            Gap.Height = New GridLength(30)
            ButtonRow.Height = New GridLength(1181)
            UsePointText.Visibility = Visibility.Visible
        Else
            BackgroundImage.Source = New BitmapImage(New Uri("pack://application:,,,/res/bg_paymentselect.jpg"))
            AmountRow.Height = New GridLength(194)
            Gap.Height = New GridLength(70)
            ButtonRow.Height = New GridLength(1294)
            UsePointText.Visibility = Visibility.Hidden
        End If

        ' Only these two exact spellings hide cash; other casings leave it visible.
        If My.Settings.MoneyUnit = "None" OrElse My.Settings.MoneyUnit = "NONE" Then CashButton.Visibility = Visibility.Hidden

        ' A zero bill hides cash even when a money unit is configured.
        If roomInfo.BilledAmount = 0 Then CashButton.Visibility = Visibility.Hidden

        ' The card-type buttons need the device enabled and a positive bill, and each also needs
        ' its own flag. With a bill of 0, all three stay hidden whatever the flags say.
        If DeviceManager.IsCatEnabled AndAlso roomInfo.BilledAmount > 0 Then
            If DeviceManager.IsCreditEnabled Then
                CreditButton.Visibility = Visibility.Visible
            Else
                CreditButton.Visibility = Visibility.Hidden
            End If
            If DeviceManager.IsEmoneyEnabled Then
                EmoneyButton.Visibility = Visibility.Visible
            Else
                EmoneyButton.Visibility = Visibility.Hidden
            End If
            If DeviceManager.IsMobileCodePaymentEnabled Then
                CodeButton.Visibility = Visibility.Visible
            Else
                CodeButton.Visibility = Visibility.Hidden
            End If
        Else
            CreditButton.Visibility = Visibility.Hidden
            EmoneyButton.Visibility = Visibility.Hidden
            CodeButton.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' The modal is closed for any button before the type is checked.
    ''' </summary>
    Private Sub ModalButton_Click(ByVal sender As Object, ByVal e As ModalControl.ModalButtonEventArgs)
        Modal.Visibility = Windows.Visibility.Hidden

        If e.ButtonType = "PaymentCancel" Then
            Modal.Visibility = Windows.Visibility.Hidden
            _WinCon.NotifyClick(Me, "PaymentCancel")
        Else
            _WinCon.NotifyClick(Me, "Dummy")
        End If
    End Sub

    ''' <summary>
    ''' A press anywhere on the window reports "Dummy" to the controller.
    ''' </summary>
    Private Sub PaymentSelectWindow_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        _WinCon.NotifyClick(Me, "Dummy")
    End Sub

End Class
