' Window whose buttons each forward one call to a status display taken from the device manager,
' passing the Room text where a room is needed.
Imports System.Windows

Public Class StatDispTestWindow
    Dim _Disp As SELNOTIA.StatusDisplay

    ''' <summary>
    ''' Initialized fires before any click, so every handler can rely on _Disp being set and its
    ''' library initialised.
    ''' </summary>
    Private Sub StatDispTestWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        _Disp = SELNOTIA.DeviceManager.GetStatusDisplay
        _Disp.InitLibrary
    End Sub

    Private Sub InitButton_Click(sender As Object, e As RoutedEventArgs)
        _Disp.InitMachine
    End Sub

    Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs)
        _Disp.ShowPaymentStart(Room.Text)
    End Sub

    Private Sub CompletedButton_Click(sender As Object, e As RoutedEventArgs)
        _Disp.ShowPaymentCompleted(Room.Text)
    End Sub

    Private Sub AbortButton_Click(sender As Object, e As RoutedEventArgs)
        _Disp.ShowPaymentAbort(Room.Text)
    End Sub

    ''' <summary>
    ''' Unlike the other payment screens, the error screen takes no room text.
    ''' </summary>
    Private Sub ErrorButton_Click(sender As Object, e As RoutedEventArgs)
        _Disp.ShowPaymentError
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        _Disp.Clear
    End Sub
End Class
