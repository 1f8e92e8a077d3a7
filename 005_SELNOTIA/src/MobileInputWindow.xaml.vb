' Collects a mobile-payment code from either a barcode scanner device or keystrokes typed into
' CodeArea. It stores the code in the payment device's UserInputData, shows a waiting modal, and
' about one second later reports "Code" to the window controller. On load it picks a logo from the
' device's supported payment methods and starts a one-second timeout timer. Each activation starts
' the scanner a second later, and deactivation or closing stops it. While Alt-key input is in
' progress, the cancel, back and modal buttons are ignored until a code is submitted or five
' seconds pass without a key.
Imports System.Windows.Input
Imports System.Windows.Media
Public Class MobileInputWindow

    Private _WinCon As WindowController
    Private _Scanner As BarcodeScanner
    Private _CAT As CatDevice
    Private _ActivateScanner As Boolean
    Private _ScannerEnabled As Boolean

    Private _Timer As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Sequence state: 1 is idle, 2 follows NumPad1, 3 follows NumPad3. Any other system key sets
    ''' it to 0, which blocks the sequence until a key without a system key resets it to 1.
    ''' </summary>
    Private _AltEnterCounter As Integer = 1
    ''' <summary>
    ''' Set by the first system key. It is cleared only in ClickCode or by the five-second timeout
    ''' in Timer_Tick.
    ''' </summary>
    Private _ScannerInput As Boolean = False
    Private _ScannerLastTime As DateTime

    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()

        _WinCon = wincon
        _Scanner = DeviceManager.GetScanner()
        _CAT = DeviceManager.GetMobilePayment()

    End Sub

    Private Sub MobileInputWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim methods() As PaymentMethod = DeviceManager.GetMobilePayment().GetSupportedPaymentMethods()
        ' Both methods select the combined logo, one method selects its own logo, and neither
        ' selects the default.
        If methods.Contains(PaymentMethod.Merpay) AndAlso methods.Contains(PaymentMethod.RakutenPay) Then
            LogoImage.Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_all.png"))
        ElseIf methods.Contains(PaymentMethod.Merpay) Then
            LogoImage.Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_merpay.png"))
        ElseIf methods.Contains(PaymentMethod.RakutenPay) Then
            LogoImage.Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_rakutenpay.png"))
        Else
            LogoImage.Source = New Imaging.BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_default.png"))
        End If

        ' Ticks every second only to check for the scanner-input timeout.
        _Timer = New System.Windows.Threading.DispatcherTimer()
        _Timer.Interval = New TimeSpan(0, 0, 1)

        AddHandler _Timer.Tick, AddressOf Timer_Tick
        _Timer.Start()

        AddHandler _Scanner.ScanData, AddressOf Scanner_ScanData

    End Sub

    Private Sub MobileInputWindow_Closing(sender As Object, e As System.EventArgs) Handles Me.Closing
        RemoveHandler _Scanner.ScanData, AddressOf Scanner_ScanData

        RemoveHandler _Timer.Tick, AddressOf Timer_Tick
        _Timer.Stop()
        Scanner_Stop()

        _Scanner = Nothing
    End Sub

    Private Sub MobileInputWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If _Scanner IsNot Nothing Then
            _ActivateScanner = True
        End If
        ' A new one-shot timer is created on each activation, and Scanner_Start stops it on its
        ' first tick. The scanner starts only if the window is still active then, since
        ' deactivation clears _ActivateScanner.
        Dim timer1 = New System.Windows.Threading.DispatcherTimer()
        timer1.Interval = New TimeSpan(0, 0, 0, 1)
        timer1.Start()
        AddHandler timer1.Tick, AddressOf Me.Scanner_Start
    End Sub

    Private Sub MobileInputWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        _ActivateScanner = False
        ' _ScannerEnabled is set only in Scanner_Start, so this stops the scanner only if it was
        ' started.
        If _ScannerEnabled Then
            Scanner_Stop()
        End If
    End Sub

    Private Sub Scanner_Stop()
        If _Scanner IsNot Nothing Then
            _Scanner.Stop()
        End If

    End Sub

    Private Sub Scanner_Start(ByVal so As Object, ByVal eo As EventArgs)
        ' The sender is the one-shot timer from Activated, and stopping it makes this run once.
        Dim tm As System.Windows.Threading.DispatcherTimer = CType(so, System.Windows.Threading.DispatcherTimer)
        tm.Stop()

        If _ActivateScanner Then
            _ScannerEnabled = True
            _Scanner.Start()
        End If
    End Sub

    Private Sub Scanner_ScanData(ByVal sender As Object, ByVal e As BarcodeScanner.ScanDataEventArgs)
        Dim code As String = e.Data.Trim()

        ' A scan that is blank after trimming is ignored and reading continues. A non-blank scan
        ' is submitted and ends reading.
        If code <> "" Then
            CheckCode(code)
            e.StopReading = True
        End If
    End Sub

    ''' <summary>
    ''' Handles KeyUp. Every key refreshes _ScannerLastTime, which Timer_Tick compares against.
    ''' </summary>
    Private Sub CodeArea_KeyDown(sender As Object, e As KeyEventArgs) Handles CodeArea.KeyUp
        _ScannerLastTime = DateTime.Now
        If e.SystemKey <> Key.None AndAlso _ScannerInput = False Then
            _ScannerInput = True
            Logger.WriteTrace("Mobile", "AltMode _ScannerInput=True")
        End If

        Dim enterPress As Boolean = False
        ' Example: NumPad1 with Alt moves the counter 1→2, NumPad3 moves it 2→3, then the next key
        ' with no system key sees 3, counts as Enter, and resets the counter to 1.
        If e.SystemKey = Key.None Then
            If _AltEnterCounter = 3 Then
                enterPress = True
                Logger.WriteTrace("Mobile", "AltMode Input None _AltEnterCounter=3->1 enterPress")
            End If
            _AltEnterCounter = 1
        ElseIf e.SystemKey = Key.NumPad1 AndAlso _AltEnterCounter = 1 Then
            _AltEnterCounter = 2
            Logger.WriteTrace("Mobile", "AltMode Input NumPad1 _AltEnterCounter=1->2")
        ElseIf e.SystemKey = Key.NumPad3 AndAlso _AltEnterCounter = 2 Then
            _AltEnterCounter = 3
            Logger.WriteTrace("Mobile", "AltMode Input NumPad3 _AltEnterCounter=2->3")
        Else
            _AltEnterCounter = 0
        End If

        If e.Key = Key.Enter OrElse enterPress Then
            ' Empty text is not submitted. The box is cleared after a submit so the next code
            ' starts fresh.
            If CodeArea.Text <> "" Then
                CheckCode(CodeArea.Text)
                CodeArea.Text = ""
            End If
        End If
    End Sub

    Private Sub CheckCode(ByVal code As String)

        ' The holding modal appears immediately, before the delayed notification.
        Modal.ModalType = ModalControl.ModalTypes.Holding
        Modal.TitleText = "お待ちください"
        Modal.MessageText = ""
        Modal.UpdateModalType()
        Modal.Visibility = Windows.Visibility.Visible

        _CAT.UserInputData = code

        ' The notification happens about one second later in ClickCode, using the same one-shot
        ' timer pattern as Activated.
        Dim timer1 = New System.Windows.Threading.DispatcherTimer()
        timer1.Interval = New TimeSpan(0, 0, 0, 1)
        timer1.Start()
        AddHandler timer1.Tick, AddressOf Me.ClickCode
    End Sub

    Private Sub ClickCode(ByVal so As Object, ByVal eo As EventArgs)
        Dim tm As System.Windows.Threading.DispatcherTimer = CType(so, System.Windows.Threading.DispatcherTimer)
        tm.Stop()

        _WinCon.NotifyClick(Me, "Code")

        ' Resetting the counter and flag re-enables the buttons and readies the Alt sequence for
        ' the next code.
        _AltEnterCounter = 1
        _ScannerInput = False
        Logger.WriteTrace("Mobile", "AltMode _ScannerInput=False")

    End Sub

    Private Sub PaymentCancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        ' Ignored while Alt-key input is in progress.
        If _ScannerInput = False Then
            Modal.ModalType = ModalControl.ModalTypes.PaymentCancel
            Modal.UpdateModalType()
            Modal.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub ChangePaymentMethodButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ChangePaymentMethodButton.ButtonClick
        If _ScannerInput = False Then
            _WinCon.NotifyClick(Me, "Back")
        End If
    End Sub

    Private Sub ModalContinueButton_Click(sender As Object, e As ModalControl.ModalButtonEventArgs) Handles Modal.ModalButtonClick
        If _ScannerInput = False Then
            Modal.Visibility = Windows.Visibility.Collapsed
            ' Only the PaymentCancel button type is forwarded to the controller. Any other button
            ' type just hides the modal.
            If e.ButtonType = "PaymentCancel" Then
                _WinCon.NotifyClick(Me, "PaymentCancel")
            End If
        End If
    End Sub

    Private Sub Timer_Tick(sender As Object, e As System.EventArgs)
        If _ScannerInput Then
            ' Example: if the last key was 5.4 seconds ago, the floor gives 5, so the partial text
            ' is discarded and the flag is cleared.
            Dim elapsed As Integer = CInt(Math.Floor((DateTime.Now - _ScannerLastTime).TotalSeconds))
            If elapsed >= 5 Then
                CodeArea.Text = ""
                _ScannerInput = False
                Logger.WriteTrace("Mobile", "AltMode Timeout _ScannerInput=False")
            End If
        End If
    End Sub

End Class
