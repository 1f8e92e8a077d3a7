' Builds a grid of payment-method buttons from what the credit terminal reports, stores the chosen
' method in the shared transaction data, and forwards each user choice to WindowController as a
' named click. On Loaded it sets up either balance-check mode or normal mode, filters the
' supported methods by value range, and creates one ImageButton2 for each method that has an image
' name. It then places the buttons with margins and shrinks the grid for small counts. The
' _Buttons map links this setup to the click handler and to the Closed cleanup.
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Media

Public Class ChoosePaymentWindow

    Private _WinCon As WindowController

    ''' <summary>
    ''' Maps each created button to its payment method's integer value. It is filled in Loaded and
    ''' read by the click and Closed handlers.
    ''' </summary>
    Private _Buttons As Dictionary(Of Object, Integer)

    ''' <summary>
    ''' This property is read only in Loaded, so it must be set before the window loads to have any
    ''' effect.
    ''' </summary>
    Public Property CheckBalanceMode As Boolean

    Public Sub New(wincon As WindowController)
        Me.InitializeComponent()
        Me._WinCon = wincon
    End Sub

    Private Sub ChoosePaymentWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If Me.CheckBalanceMode = True Then
            Me.BackgroundImage.Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/res/bg_readvalue.jpg"))
            Me.BackButton.Visibility = Windows.Visibility.Visible
            Me.ReadValueButton.Visibility = Windows.Visibility.Hidden
            Me.ChangePaymentMethodButton.Visibility = Windows.Visibility.Hidden
        Else
            Me.BackButton.Visibility = Windows.Visibility.Hidden
            If My.Settings.EnableReadValue Then
                Me.ReadValueButton.Visibility = Windows.Visibility.Visible
            Else
                Me.ReadValueButton.Visibility = Windows.Visibility.Hidden
            End If
        End If

        Dim availmethods As New List(Of PaymentMethod)
        Dim terminal As CatDevice = DeviceManager.GetCreditTerminal()
        ' A NullCatDevice is treated as no terminal, which leaves availmethods empty so that no
        ' buttons are created.
        If TypeOf terminal Is NullCatDevice Then
            terminal = Nothing
        End If
        If terminal IsNot Nothing Then
            If Me.CheckBalanceMode = True Then
                ' Balance-check mode keeps values 6 through 9, while normal mode keeps 4 through
                ' 9. Distinct drops any method the terminal reports twice.
                availmethods.AddRange((From pm As PaymentMethod In terminal.GetSupportedPaymentMethods() Where CInt(pm) >= 6 AndAlso Not CInt(pm) > 9).Distinct().ToList())
            Else
                availmethods.AddRange((From pm As PaymentMethod In terminal.GetSupportedPaymentMethods() Where CInt(pm) >= 4 AndAlso Not CInt(pm) > 9).Distinct().ToList())
            End If
        End If

        ' Only methods with an entry here get a button. Other in-range methods are logged and
        ' skipped.
        Dim methodtoresourcename As New Dictionary(Of Integer, String)
        methodtoresourcename.Add(PaymentMethod.EPayQuicPay, "obj_emoney_quicpay")
        methodtoresourcename.Add(PaymentMethod.EPayId, "obj_emoney_id")
        methodtoresourcename.Add(PaymentMethod.EPayTransitIC, "obj_emoney_transitic")
        methodtoresourcename.Add(PaymentMethod.EPayEdy, "obj_emoney_edy")
        methodtoresourcename.Add(PaymentMethod.EPayWaon, "obj_emoney_waon")
        methodtoresourcename.Add(PaymentMethod.EPayNanaco, "obj_emoney_nanaco")

        Dim buttons As New Dictionary(Of Object, Integer)

        For Each method As PaymentMethod In availmethods
            If methodtoresourcename.ContainsKey(method) Then
                Dim btn As New ImageButton2
                btn.Width = 492
                btn.Height = 342
                ' If either image fails to load, the catch falls back to a text button showing the
                ' method name, and ButtonMargin is left unset.
                Try
                    Dim resname As String = "pack://siteoforigin:,,,/res/" & methodtoresourcename.Item(method) & ".png"
                    btn.ImageSource = System.Windows.Media.Imaging.BitmapFrame.Create(New Uri(WindowController.GetTranslatedUri(resname)))
                    Dim resname2 As String = "pack://siteoforigin:,,,/res/" & methodtoresourcename.Item(method) & "_pressed.png"
                    btn.HoverImageSource = System.Windows.Media.Imaging.BitmapFrame.Create(New Uri(WindowController.GetTranslatedUri(resname2)))
                    btn.ButtonMargin = New Thickness(18, 10, 18, 26)
                Catch ex As Exception
                    btn.Content = PaymentMethodUtil.GetName(method)
                End Try

                Dim left As Integer = 0
                Dim up As Integer = 0
                Dim right As Integer = 0
                Dim down As Integer = 0

                ' buttons.Count is this button's index, because the button is added to the map
                ' only after its margins are set. Even indexes form the left column with a gap on
                ' the right, and odd indexes form the right column. For example, with 3 methods,
                ' buttons 0 and 1 get down=2, and button 2 gets up=2.
                If buttons.Count = 0 OrElse buttons.Count = 2 OrElse buttons.Count = 4 Then
                    right = 2
                Else
                    left = 2
                End If
                If (buttons.Count < 2 AndAlso availmethods.Count >= 3) _
                    OrElse (buttons.Count < 4 AndAlso availmethods.Count >= 5) Then
                    down = 2
                End If
                If buttons.Count >= 2 AndAlso buttons.Count <= 5 Then
                    up = 2
                End If
                btn.Margin = New Thickness(left, up, right, down)


                btn.HorizontalAlignment = Windows.HorizontalAlignment.Left
                btn.VerticalAlignment = Windows.VerticalAlignment.Top
                Me.ButtonsGrid.Children.Add(btn)

                ' The handler is removed again in the Closed handler.
                AddHandler btn.ButtonClick, AddressOf PaymentButtons_Click

                buttons(btn) = CInt(method)
            Else
                Logger.WriteTrace("DEBUG", "ChoosePaymenyWindow: unknown type {0}", method)
            End If
        Next

        _Buttons = buttons

        ' For 1 or 2 buttons, two rows are removed and one button-height row remains. For 3 or 4
        ' buttons, one row is removed. For 5 or 6 buttons, the grid is unchanged.
        Select Case _Buttons.Count
            Case 1, 2
                Me.ButtonsGrid.Rows -= 2
                Me.ButtonRow.Height = New GridLength(342)
            Case 3, 4
                Me.ButtonsGrid.Rows -= 1
                Me.ButtonRow.Height = New GridLength(668)
        End Select

    End Sub

    Private Sub ChoosePaymentWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        For Each button As KeyValuePair(Of Object, Integer) In _Buttons
            ' Every key is an ImageButton2 added in Loaded, so the cast finds the same button.
            RemoveHandler TryCast(button.Key, ImageButton2).ButtonClick, AddressOf PaymentButtons_Click
        Next
    End Sub

    Private Sub PaymentButtons_Click(sender As Object, e As RoutedEventArgs)
        ' The sender is a button registered in Loaded, so this lookup returns its method value.
        Dim id As Integer = _Buttons(sender)
        ' The choice is stored before notifying, so the controller can read it when handling
        ' "TypeSelect".
        DataManager.GetInstance.TransactionData.PaymentMethod = CType(id, PaymentMethod)

        _WinCon.NotifyClick(Me, "TypeSelect")
    End Sub

    Private Sub PaymentCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        ' This only opens a confirmation modal. "PaymentCancel" is sent later, when
        ' ModalButton_Click reports that button.
        Modal.ModalType = ModalControl.ModalTypes.PaymentCancel

        Modal.UpdateModalType()
        Modal.Visibility = Windows.Visibility.Visible

        _WinCon.NotifyClick(Me, "Dummy")
    End Sub

    Private Sub ReadValueButton_Click(sender As Object, e As RoutedEventArgs) Handles ReadValueButton.ButtonClick
        _WinCon.NotifyClick(Me, "ReadValue")
    End Sub

    Private Sub ChangePaymentMethodButton_Click(sender As Object, e As RoutedEventArgs) Handles ChangePaymentMethodButton.ButtonClick
        _WinCon.NotifyClick(Me, "ChangePaymentMethod")
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.ButtonClick
        _WinCon.NotifyClick(Me, "Back")
    End Sub

    Private Sub ModalButton_Click(sender As Object, e As ModalControl.ModalButtonEventArgs) Handles Modal.ModalButtonClick
        ' The modal is hidden for any button. Any button other than "PaymentCancel" sends "Dummy",
        ' as opening the modal did.
        Modal.Visibility = Windows.Visibility.Hidden

        If e.ButtonType = "PaymentCancel" Then
            _WinCon.NotifyClick(Me, "PaymentCancel")
        Else
            _WinCon.NotifyClick(Me, "Dummy")
        End If
    End Sub
End Class
