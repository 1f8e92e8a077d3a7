' Shows a full-screen OK modal telling the customer that inserted cash is being returned, driven
' by WindowController's WindowAction event. It subscribes on Loaded and unsubscribes on Closing,
' so actions reach it only while it is open. The "CashPaymentAborting" and "SwitchingToCashless"
' actions each set their own message and show the window.
Imports System.ServiceModel
Imports System.Windows

Public Class CashPaymentAbortingWindow
    Private _WinCon As WindowController

    Public Sub New(wincon As WindowController)
        Me.InitializeComponent()
        Me._WinCon = wincon
    End Sub

    Private Sub CashPaymentAbortingWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction

        ' The window starts hidden and becomes visible only when a matching action arrives.
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub CashPaymentAbortingWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Removing the handler keeps the controller from calling into a closed window.
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        ' The message is cleared on every action, including names that match no case below.
        Modal.Message.Text = ""

        Select Case e.ActionName
            Case "CashPaymentAborting"
                Modal.ModalType = ModalControl.ModalTypes.OK
                Modal.Title.Text = "精算を中止しました" & vbCr & "返却されたお金を" & vbCr & "お取りください"
                Modal.UpdateModalType()

                Me.WindowState = Windows.WindowState.Maximized
                Me.Visibility = Windows.Visibility.Visible

            ' This case only clears the message and leaves visibility unchanged.
            Case "SwitchingToReadValue"

            Case "SwitchingToCashless"
                Modal.ModalType = ModalControl.ModalTypes.OK
                Modal.Title.Text = "「支払い方法を変更する」が" & vbCr & "選択されたため" & vbCr & "投入いただいたお金を" & vbCr & _
                    "返却します" & vbCr & "お金をお取りください"
                Modal.UpdateModalType()

                Me.WindowState = Windows.WindowState.Maximized
                Me.Visibility = Windows.Visibility.Visible
        End Select

    End Sub
End Class
