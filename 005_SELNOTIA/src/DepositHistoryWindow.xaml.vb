' Shows the deposit history for the last 30 days in a list when the window loads, and closes when
' the cancel button is pressed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class DepositHistoryWindow

    Private Sub DepositHistoryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The range starts exactly 30 days before the moment of loading, so a load at noon begins
        ' the range at noon 30 days earlier.
        Dim dt1 = DateTime.Now.AddDays( -30 )
        Dim dt2 = DateTime.Now
        HistoryList.ItemsSource = DataManager.GetInstance.GetDepositHistory( dt1, dt2 )

    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
           Me.Close()
    End Sub

    Private Sub ListView_ManipulationBoundaryFeedBack(sender As Object, e As ManipulationBoundaryFeedbackEventArgs)
        ' Marking the event handled stops the window from being pushed when a touch scroll reaches
        ' the end of the list.
        e.Handled = True
    End Sub

End Class
