Imports System.Windows

Public Class RevenueStampAffixWindow

    Private _WinCon As WindowController
    Private _MoneyUnit As MoneyUnit
    Private _Scanner As BarcodeScanner
    ''' <summary>
    ''' _ActivateScanner is true while a scanner start is pending after activation. _ScannerEnabled
    ''' becomes true once the scanner has actually been started.
    ''' </summary>
    Private _ActivateScanner As Boolean
    Private _ScannerEnabled As Boolean
    ''' <summary>
    ''' Holds at most the last four ButtonA/ButtonB letters, used to detect the staff unlock
    ''' sequence.
    ''' </summary>
    Private _Cmd As New System.Text.StringBuilder

    Public Sub New(ByVal wincon As WindowController)
        Me.InitializeComponent()
        Me._WinCon = wincon
        Me._MoneyUnit = DeviceManager.GetMoneyUnit
        Me._Scanner = DeviceManager.GetScanner
        Me.Modal.TitleText = "収入印紙の貼り付けが必要です"
        Me.Modal.MessageText = "店員をお呼びください。"
    End Sub

    Private Sub ButtonA_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonA.Click
        Me.Command("A")
    End Sub

    Private Sub ButtonB_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonB.Click
        Me.Command("B")
    End Sub

    ''' <summary>
    ''' Keeps a sliding window of four presses: after appending, the oldest letter is dropped. For
    ''' example, presses A, A, B, A, B give "AABAB", which trims to "ABAB" and matches. The buffer
    ''' is then cleared so the next sequence starts empty.
    ''' </summary>
    Private Sub Command(ByVal c As String)
        Me._Cmd.Append(c)
        If Me._Cmd.Length > 4 Then Me._Cmd.Remove(0, 1)
        Dim parameter As String = Me._Cmd.ToString
        Select Case parameter
            Case "ABAB"
                Me.Switch()
                Me.Scanner_Stop()
                Me._Cmd.Length = 0
        End Select
    End Sub

    ''' <summary>
    ''' Silences the buzzer at once, but tells the controller "Continue" only after one second. The
    ''' timer stops itself on its first tick, so the notification is sent once per call.
    ''' </summary>
    Private Sub Switch()
        Me._MoneyUnit.BuzzerOff()
        Dim timer As System.Windows.Threading.DispatcherTimer
        timer = New System.Windows.Threading.DispatcherTimer
        timer.Interval = New System.TimeSpan(0, 0, 0, 1)
        timer.Start()
        AddHandler timer.Tick,
            Sub(so As Object, eo As EventArgs)
                timer.Stop()
                Me._WinCon.NotifyClick(Me, "Continue")
            End Sub
    End Sub

    ''' <summary>
    ''' The admin action, the management keylock position, the ABAB button sequence and the "9999"
    ''' scan all lead to Switch.
    ''' </summary>
    Private Sub _WinCon_WindowAction(ByVal sender As Object, ByVal e As WindowController.WindowActionEventArgs)
        If e.ActionName = "Admin" Then
            Me.Switch()
            Me.Scanner_Stop()
        End If
    End Sub

    ''' <summary>
    ''' Subscriptions are made on Loaded and removed on Closing, so the window stops receiving
    ''' controller, keylock and scanner events once it closes. The buzzer sounds while the window is
    ''' shown.
    ''' </summary>
    Private Sub RevenueStampAffixedWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        AddHandler Me._MoneyUnit.KeylockStatus, AddressOf Me.MoneyUnit_KeylockStatus
        AddHandler Me._Scanner.ScanData, AddressOf Me.Scanner_ScanData
        KeylockMonitor.Disable()
        Me._MoneyUnit.BuzzerOn()
    End Sub
    Private Sub RevenueStampAffixedWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        RemoveHandler Me._MoneyUnit.KeylockStatus, AddressOf Me.MoneyUnit_KeylockStatus
        RemoveHandler Me._Scanner.ScanData, AddressOf Me.Scanner_ScanData
        Me._MoneyUnit.BuzzerOff()
        Scanner_Stop()
        ' With the scanner cleared, a later Activated no longer schedules a scanner start.
        Me._Scanner = Nothing

    End Sub
    ''' <summary>
    ''' The scanner start is delayed by one second. If Deactivated runs first, it sets
    ''' _ActivateScanner to False, so the tick skips the start.
    ''' </summary>
    Private Sub RevenueStampAffixedWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If Me._Scanner IsNot Nothing Then
            Me._ActivateScanner = True
        End If
        Dim timer As New System.Windows.Threading.DispatcherTimer
        timer.Interval = New TimeSpan(0, 0, 0, 1)
        timer.Start()
        AddHandler timer.Tick, Sub(so As Object, eo As EventArgs)
                                   timer.Stop()
                                   If Me._ActivateScanner Then
                                       Me._ScannerEnabled = True
                                       Me._Scanner.Start()
                                   End If
                               End Sub

    End Sub

    ''' <summary>
    ''' Stops the scanner only if the Activated timer had started it.
    ''' </summary>
    Private Sub RevenueStampAffixedWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        Me._ActivateScanner = False
        If Me._ScannerEnabled Then
            Me.Scanner_Stop()
        End If
    End Sub
    Private Sub Scanner_Stop()
        If Me._Scanner IsNot Nothing Then
            Me._Scanner.Stop()
        End If
    End Sub
    ''' <summary>
    ''' A scan reading "9999", ignoring surrounding whitespace, triggers Switch and asks the scanner
    ''' to stop reading.
    ''' </summary>
    Private Sub Scanner_ScanData(sender As Object, e As SELNOTIA.BarcodeScanner.ScanDataEventArgs)
        If e.Data.Trim = "9999" Then
            Me.Switch()
            e.StopReading = True
        End If
    End Sub
    Private Sub MoneyUnit_KeylockStatus(ByVal sender As Object, ByVal e As MoneyUnit.KeylockStatusEventArgs)
        If e.LockState = KeylockState.Management Then
            Me.Switch()
            Me.Scanner_Stop()
        End If
    End Sub
End Class
