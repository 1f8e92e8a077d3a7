' Collects a guest name through the on-screen keyboard OSK, mirrors it into NameText, and saves it
' to the shared check-in info only when Next is pressed with non-empty text.
Imports System.Windows
Imports System.Windows.Controls

Public Class GuestNameWindow
    Private _WinCon As WindowController

    Private Sub OSK_TextChanged(sender As Object, e As EventArgs) Handles OSK.TextChanged
        NameText.Content = OSK.Text
    End Sub

    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()

        _WinCon = wincon
        ' Preloads any earlier name; the setter raises TextChanged, so NameText is filled too.
        OSK.Text = DataManager.GetInstance.CheckinInfo.GuestName
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")

    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        If OSK.Text.Length > 0 Then
            DataManager.GetInstance.CheckinInfo.GuestName = OSK.Text
            _WinCon.NotifyClick(Me, "Next")
        End If
    End Sub
End Class
