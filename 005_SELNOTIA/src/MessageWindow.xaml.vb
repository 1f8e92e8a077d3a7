' Shows text in a modal window after logging it; ShowMessage blocks until the button closes the
' window.
Imports System.Windows

Public Class MessageWindow

    Public Shared Sub ShowMessage( message As String )
        Logger.WriteTrace( "SELNOTIA", "ShowMessageWindow {0}", message )
        Dim w As New MessageWindow()
        w.Message.Text = message
        w.ShowDialog()
    End Sub

    Private Sub ButtonA_Click(sender As Object, e As RoutedEventArgs) Handles ButtonA.Click
        Me.Close()
    End Sub

End Class
