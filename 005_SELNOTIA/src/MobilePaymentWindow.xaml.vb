' Mobile payment screen that picks a logo from the payment methods the mobile payment device
' supports when it loads. It then listens to the window controller's action events while it is
' open.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class MobilePaymentWindow

    Private _WinCon As WindowController
    Private _CAT As CatDevice
    Private _First As Boolean

    Sub New(wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
        _CAT = DeviceManager.GetMobilePayment
    End Sub

    Private Sub MobilePaymentWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim PMs = DeviceManager.GetMobilePayment.GetSupportedPaymentMethods

        ' The combined logo needs both methods, so it is tested first; a single-method logo is
        ' used only when the other method is missing.
        If PMs.Contains(PaymentMethod.Merpay) AndAlso PMs.Contains(PaymentMethod.RakutenPay) Then
            LogoImage.Source = New BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_all.png"))
        ElseIf PMs.Contains(PaymentMethod.Merpay) Then
            LogoImage.Source = New BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_merpay.png"))
        ElseIf PMs.Contains(PaymentMethod.RakutenPay) Then
            LogoImage.Source = New BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_rakutenpay.png"))
        Else
            LogoImage.Source = New BitmapImage(New Uri("pack://application:,,,/res/obj_mobile_logo_default.png"))
        End If

        ' Subscribing on load pairs with the removal in Closing, so the handler is attached only
        ' while the window is shown.
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction

    End Sub

    Private Sub MobilePaymentWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Without this, the controller keeps a reference to the closed window and keeps calling
        ' its handler.
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)

        Select Case e.ActionName
            Case "Initialize"
        End Select

    End Sub

End Class
