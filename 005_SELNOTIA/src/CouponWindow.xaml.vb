' Takes a discount coupon code from the barcode scanner or from a text box. It looks the code up
' and then either shows the coupon name and stores its ID in the shared check-in info, or shows an
' error popup that hides itself after 3 seconds. The scanner runs and is subscribed only while
' this window is active. Next and Back just report to the window controller.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class CouponWindow
    Private _WinCon As WindowController
    Private _Scanner As BarcodeScanner
    Private _CloseToken As Long

    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
        _Scanner = DeviceManager.GetScanner
    End Sub

    Private Sub CouponWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Each activation pairs with one deactivation, so the handler is never attached twice and
        ' scans only reach this window while it is active.
        _Scanner.Start()
        AddHandler _Scanner.ScanData, AddressOf Scanner_ScanData
    End Sub

    Private Sub CouponWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        _Scanner.Stop()
        RemoveHandler _Scanner.ScanData, AddressOf Scanner_ScanData
    End Sub

    Private Sub Scanner_ScanData(ByVal sender As Object, ByVal e As BarcodeScanner.ScanDataEventArgs)
        If e.Data = "" Then
            Return ' empty data recived while timed out wait, no data recived
        End If
        Logger.WriteTrace("WIN", "Received: ", e.Data)
        CheckCode(e.Data.Trim)
    End Sub

    Private Sub BarcodeBox_KeyDown(sender As Object, e As KeyEventArgs) Handles BarcodeBox.KeyDown
        If e.Key = Key.Enter AndAlso BarcodeBox.Text <> "" Then
            CheckCode(BarcodeBox.Text)
            BarcodeBox.Text = ""
        End If
    End Sub

    Private Sub CheckCode(ByVal code As String)
        ' The lookup tries the code first and falls back to reading numeric input as a coupon ID.
        Dim coupon = DiscountCoupon.FindCode(code)
        Dim id As Integer
        If coupon Is Nothing AndAlso Integer.TryParse(code, id) Then
            coupon = DiscountCoupon.FromID(id)
        End If
        If coupon IsNot Nothing Then
            ' An expiry at the minimum date literal is treated as no expiry. The strict comparison
            ' with Today means a coupon is still accepted on its expiry day.
            If coupon.Expiry > #12:00:00 AM# AndAlso coupon.Expiry < Today Then
                PopupText.Text = "この割引券はご使用になれません。" + vbNewLine + "[有効期限を過ぎています]"
                PopupBox.Visibility = Windows.Visibility.Visible
                DelayClose()
            Else
                CouponText.Text = coupon.Name + "  x 1"
                ' Only the last accepted coupon is kept, so a new scan replaces the earlier one.
                DataManager.GetInstance.CheckinInfo.CouponCode = coupon.ID.ToString
            End If
        Else
            PopupText.Text = "有効な割引券ではありません。"
            PopupBox.Visibility = Windows.Visibility.Visible
            DelayClose()
        End If
    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        _WinCon.NotifyClick(Me, "Next")
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub CouponWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' Sends any key press to the barcode box, so keyboard input from a scanner or a person
        ' always lands there.
        If Not BarcodeBox.IsFocused Then
            BarcodeBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Each call stamps a new token. A timer hides the popup only if its token is still the latest,
    ''' so an older timer cannot hide a popup that was shown again within its 3 seconds. Each timer
    ''' stops after its first tick.
    ''' </summary>
    Private Sub DelayClose()
        Dim timer As New DispatcherTimer
        Dim token As Long
        token = Date.Now.Ticks
        _CloseToken = token
        timer.Interval = New TimeSpan(0, 0, 3)
        AddHandler timer.Tick,
            Sub()
                If _CloseToken = token Then
                    PopupBox.Visibility = Windows.Visibility.Hidden
                End If
                timer.Stop()
            End Sub
        timer.Start()
    End Sub
End Class
