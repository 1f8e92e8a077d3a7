' Shows the time as hours and minutes, set once on load and then refreshed by a one-second
' dispatcher timer that is detached and stopped on unload.
Imports System.Threading.Thread

Public Class ClockControl
    Private _Timer As Windows.Threading.DispatcherTimer

    Private Sub UpdateClock(sender As Object, e As EventArgs)
        ClockText.Text = DateTime.Now.ToString("HH:mm")
    End Sub

    Private Sub ClockControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Filled in at once so the text is not blank until the first tick.
        ClockText.Text = DateTime.Now.ToString("HH:mm")

        _Timer = New Windows.Threading.DispatcherTimer()
        _Timer.Interval = TimeSpan.FromSeconds(1)
        AddHandler _Timer.Tick, AddressOf UpdateClock
        _Timer.Start()
    End Sub

    Private Sub ClockControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler _Timer.Tick, AddressOf UpdateClock
        _Timer.Stop()
    End Sub
End Class
