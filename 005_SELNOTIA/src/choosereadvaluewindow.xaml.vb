' Screen on which the user picks which e-money type to read. On load it asks the credit terminal
' for its supported payment methods in the TRANSITIC to NANACO range. It then builds one image
' button per method that has a known image, and shrinks the button grid to fit the count. A click
' stores the chosen PaymentMethod in the shared TransactionData and reports "TypeSelect" to the
' WindowController. Back and cancel (through the modal) report their own keys instead. _Buttons
' links each button to its method for the click lookup and for detaching handlers on close.
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class ChooseReadValueWindow
    Inherits Window

    Private _WinCon As WindowController
    ''' <summary>
    ''' Key is the ImageButton2 instance that arrives as the click sender; value is its
    ''' PaymentMethod as Integer. It is filled at the end of Loaded.
    ''' </summary>
    Private _Buttons As Dictionary(Of Object, Integer)
    Public Property CheckBalanceMode As Boolean

    ''' <summary>
    ''' Initialisiert eine neue ChooseReadValueWindow Instanz
    ''' </summary>
    ''' <param name="wincon">Der WindowController der dieses Window verwaltet</param>
    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
    End Sub

    ''' <summary>
    ''' Wird bei laden des Windows ausgeführt
    ''' </summary>
    ''' <param name="sender">Der Auslöser des Events</param>
    ''' <param name="e">Eventargumente</param>
    Private Sub ChooseReadValueWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        BackgroundImage.Source = New BitmapImage(New Uri("pack://application:,,,/res/bg_readvalue.jpg"))
        BackButton.Visibility = Windows.Visibility.Visible

        Dim currencies As New List(Of PaymentMethod)

        Dim device As CatDevice = DeviceManager.GetCreditTerminal
        ' A NullCatDevice is treated like no terminal at all, leaving the currency list empty and
        ' no payment buttons built.
        If TypeOf device Is NullCatDevice Then
            device = Nothing
        End If
        If device IsNot Nothing Then
            ' The range filter relies on the enum order of PaymentMethod. Distinct ensures a
            ' method reported twice yields only one button.
            currencies.AddRange(device.GetSupportedPaymentMethods.Where(Function(pm) pm >= PaymentMethod.TRANSITIC AndAlso pm <= PaymentMethod.NANACO).Distinct.ToList)
        End If

        ' Methods that pass the range filter but have no entry here get no button and are only
        ' logged.
        Dim imagefilenames = New Dictionary(Of Integer, String) From {
            {PaymentMethod.QUICPAY, "obj_emoney_quicpay"},
            {PaymentMethod.ID, "obj_emoney_id"},
            {PaymentMethod.TRANSITIC, "obj_emoney_transitic"},
            {PaymentMethod.EDY, "obj_emoney_edy"},
            {PaymentMethod.WAON, "obj_emoney_waon"},
            {PaymentMethod.NANACO, "obj_emoney_nanaco"}
        }

        Dim buttons = New Dictionary(Of Object, Integer)

        For Each cur In currencies
            If imagefilenames.ContainsKey(cur) Then
                Dim button = New ImageButton2
                button.Width = 492
                button.Height = 342
                Try
                    Dim imgpath = "pack://siteoforigin:,,,/res/" & imagefilenames(cur) & ".png"
                    button.ImageSource = BitmapFrame.Create(New Uri(WindowController.GetTranslatedUri(imgpath)))
                    Dim hoverpath = "pack://siteoforigin:,,,/res/" & imagefilenames(cur) & "_pressed.png"
                    button.HoverImageSource = BitmapFrame.Create(New Uri(WindowController.GetTranslatedUri(hoverpath)))
                    button.ButtonMargin = New Thickness(18, 10, 18, 26)
                Catch ex As Exception
                    button.Content = PaymentMethodUtil.GetName(cur)
                End Try

                '' Buttonmargin berechnen
                Dim left As Integer = 0
                Dim top As Integer = 0
                Dim right As Integer = 0
                Dim bottom As Integer = 0

                ' buttons.Count is the zero-based index of the button being placed. Even indexes
                ' sit in the left column and get a right margin, odd ones a left margin, giving a
                ' 4-pixel gap between columns.
                If buttons.Count = 0 OrElse buttons.Count = 2 OrElse buttons.Count = 4 Then
                    right = 2
                Else
                    left = 2
                End If
                ' Rows with another row below get a bottom margin. With 3 or more currencies that
                ' is indexes 0 and 1, and with 5 or more it is indexes 0 to 3. For example, with 4
                ' currencies, index 2 gets top 2 and bottom 0. The test uses currencies.Count, not
                ' the final button count.
                If (buttons.Count < 2 AndAlso currencies.Count >= 3) OrElse (buttons.Count < 4 AndAlso currencies.Count >= 5) Then
                    bottom = 2
                End If
                ' Indexes 2 to 5 sit in the second or third row and get a top margin.
                If buttons.Count >= 2 AndAlso buttons.Count <= 5 Then
                    top = 2
                End If
                button.Margin = New Thickness(left, top, right, bottom)
                button.HorizontalAlignment = Windows.HorizontalAlignment.Left
                button.VerticalAlignment = Windows.VerticalAlignment.Top

                ButtonsGrid.Children.Add(button)
                AddHandler button.ButtonClick, AddressOf PaymentButtons_Click
                ' This entry is what PaymentButtons_Click uses to map the sender back to its
                ' payment method.
                buttons(button) = cur
            Else
                Logger.WriteTrace("DEBUG", "ReadValueWindow: unknown type {0}", cur)
            End If
        Next
        _Buttons = buttons

        ' One or two buttons drop two grid rows, and three or four drop one; any other count
        ' leaves the grid unchanged.
        Select Case _Buttons.Count
            Case 1, 2
                ButtonsGrid.Rows -= 2
                ButtonRow.Height = New GridLength(342)
            Case 3, 4
                ButtonsGrid.Rows -= 1
                ButtonRow.Height = New GridLength(668)
        End Select
    End Sub

    Private Sub ChooseReadValueWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        For Each button In _Buttons
            ' Detaches each handler attached in Loaded, using the stored keys.
            RemoveHandler TryCast(button.Key, ImageButton2).ButtonClick, AddressOf PaymentButtons_Click
        Next
    End Sub
    ''' <summary>
    ''' Wird bei klick auf einen der PayButton ausgewertet
    ''' </summary>
    ''' <param name="sender">Der Auslöser des Events</param>
    ''' <param name="e">Eventargumente</param>
    Private Sub PaymentButtons_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Only buttons registered in _Buttons have this handler attached, so the lookup by sender
        ' finds its method.
        Dim id As Integer = _Buttons(sender)
        DataManager.GetInstance.TransactionData.PaymentMethod = CType(id, PaymentMethod)
        _WinCon.NotifyClick(Me, "TypeSelect")
    End Sub

    ''' <summary>
    ''' Wird bei klick auf den Payment Cancel Button ausgewertet
    ''' </summary>
    ''' <param name="sender">Der Auslöser des Events</param>
    ''' <param name="e">Eventargumente</param>
    Private Sub PaymentCancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        ' Shows the cancel confirmation modal. The "Dummy" notification is sent while it is open,
        ' and the real decision arrives later through ModalButton_Click.
        Modal.ModalType = 1
        Modal.UpdateModalType()
        Modal.Visibility = Windows.Visibility.Visible
        _WinCon.NotifyClick(Me, "Dummy")
    End Sub

    ''' <summary>
    ''' Wird bei Klick des Zurück Buttons aufgerufen
    ''' </summary>
    ''' <param name="sender">Der Auslöser des Events</param>
    ''' <param name="e">EventParameter</param>
    Private Sub BackButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackButton.ButtonClick
        _WinCon.NotifyClick(Me, "Back")
    End Sub

    ''' <summary>
    ''' Wird bei betätigung des Modal-Buttons ausgeführt
    ''' </summary>
    ''' <param name="sender">Der Auslöser des Events</param>
    ''' <param name="e">Eventargumente</param>
    Private Sub ModalButton_Click(ByVal sender As Object, ByVal e As ModalControl.ModalButtonEventArgs) Handles Modal.ModalButtonClick
        Modal.Visibility = Windows.Visibility.Hidden
        ' Only the "PaymentCancel" modal button cancels; any other modal button just hides the
        ' modal and reports "Dummy".
        If e.ButtonType = "PaymentCancel" Then
            _WinCon.NotifyClick(Me, "PaymentCancel")
        Else
            _WinCon.NotifyClick(Me, "Dummy")
        End If
    End Sub
End Class
