' Shows the end-of-transaction screen, choosing a card or cash layout from the shared transaction
' data. The constructor sets the background, the change label and the return button's position.
' Loaded and Closing attach and detach the controller's WindowAction handler, and the return
' button reports "Back" to the controller.
Imports System.ComponentModel
Imports System.Windows

Public Class CompletedWindow

    Dim _Credit As Boolean
    Dim _UseReceiptButton As Boolean
    Dim _WinCon As WindowController

    Public Sub New(ByVal wincon As WindowController)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        _WinCon = wincon
        Dim dataM As DataManager = DataManager.GetInstance()

        Dim bgImageUri As String = "pack://application:,,,/res/bg_completed_cash.jpg"
        Dim margin As Thickness = New Thickness(100, -350, 0, 0)

        Change.Visibility = Windows.Visibility.Visible
        _Credit = False
        ' A CreditTran that is not Nothing selects the card layout: the change label is hidden,
        ' another background is used, and the button's top margin moves from -350 to 260.
        If dataM.TransactionData.CreditTran IsNot Nothing Then
            Change.Visibility = Windows.Visibility.Hidden
            bgImageUri = "pack://application:,,,/res/bg_completed.jpg"
            margin = New Thickness(100, 260, 0, 0)
            _Credit = True
        Else
            Change.Content = dataM.TransactionData.ChangedCash
        End If

        ReturnButton.Margin = margin
        BackgroundImage.Source = Windows.Media.Imaging.BitmapFrame.Create(New Uri(bgImageUri))
    End Sub

    Private Sub CompletedWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Subscribing on Loaded and unsubscribing on Closing ties the handler to the time the
        ' window is shown.
        AddHandler _WinCon.WindowAction, New WindowController.WindowActionEventHandler(AddressOf _WinCon_WindowAction)
    End Sub

    Private Sub CompletedWindow_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        RemoveHandler _WinCon.WindowAction, New WindowController.WindowActionEventHandler(AddressOf _WinCon_WindowAction)
    End Sub


    Private Sub _WinCon_WindowAction(ByVal sender As System.Object, ByVal e As WindowController.WindowActionEventArgs)

    End Sub


    Private Sub ReturnButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ReturnButton.ButtonClick
        ' The window does not close itself here; it passes itself and "Back" to the controller.
        _WinCon.NotifyClick(Me, "Back")
    End Sub
End Class
