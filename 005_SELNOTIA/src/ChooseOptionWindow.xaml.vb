' Presents a three-way choice and reports the pressed button to the WindowController as "Yes",
' "No" or "Cancel", leaving any reaction to the controller.
Imports System.Windows
Imports System.Windows.Controls

Public Class ChooseOptionWindow
    ''' <summary>
    ''' Receives every button result; set once in the constructor.
    ''' </summary>
    Private _WinCon As WindowController
    Public Sub New(wincon As WindowController)
        InitializeComponent()

        _WinCon = wincon
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub YesButton_Click(sender As Object, e As RoutedEventArgs) Handles YesButton.Click
        _WinCon.NotifyClick(Me, "Yes")
    End Sub

    Private Sub NoButton_Click(sender As Object, e As RoutedEventArgs) Handles NoButton.Click
        _WinCon.NotifyClick(Me, "No")
    End Sub
End Class
