' Modal dialog that shows the booking time as hours and minutes and returns True when the user
' goes on with the next button and False when they go back.
Imports System.Windows

Public Class BookingWarning
    Inherits Window

    Public Shared Function ShowBookingWaring() As Boolean
        Dim bw = New BookingWarning()
        Return bw.ShowDialog()
    End Function

    Private Sub BookingWarning_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' The booking time is padded to four digits and split into two pairs, so 930 becomes
        ' "0930" and is shown as "09:30".
        Dim t As String = DataManager.GetInstance.GetBookingTime.ToString("D4")
        Time.Content = t.Substring(0, 2) + ":" + t.Substring(2, 2)
    End Sub

    Private Sub BackButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackButton.Click
        DialogResult = False
        Me.Close()
    End Sub

    Private Sub NexButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles NexButton.Click
        DialogResult = True
        Me.Close()
    End Sub
End Class
