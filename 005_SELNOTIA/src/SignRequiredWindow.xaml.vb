Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' Shows a signature-required notice and keeps the money unit buzzer sounding until staff release
''' the screen by one of four routes: tapping ButtonA and ButtonB as A,B,A,B, scanning a 9999
''' barcode, turning the keylock to Management, or an Admin action from the WindowController. Each
''' route calls Switch, which silences the buzzer and notifies the controller to continue one second
''' later. Handlers are attached on Loaded and detached on Closing, and the scanner runs only while
''' the window is active.
''' </summary>
Public Class SignRequiredWindow

    Private _WinCon As WindowController
    Private _MoneyUnit As MoneyUnit
    Private _Scanner As BarcodeScanner
    Private _ActivateScanner As Boolean
    Private _ScannerEnabled As Boolean

    ''' <summary>
    ''' Holds at most the last four taps.
    ''' </summary>
    Private _Cmd As New StringBuilder()

    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
        _MoneyUnit = DeviceManager.GetMoneyUnit()
        _Scanner = DeviceManager.GetScanner()

        Modal.TitleText = "お客様のサインが必要です"
        Modal.MessageText = "店員をお呼びください" & vbCrLf &
                            "クレジット加盟店控え下部に" & vbCrLf &
                            "署名欄が印字されているため" & vbCrLf &
                            "お客様へサインをいただいてください"


    End Sub

    Private Sub ButtonA_Click(sender As Object, e As RoutedEventArgs) Handles ButtonA.Click
        Command("A")
    End Sub

    Private Sub ButtonB_Click(sender As Object, e As RoutedEventArgs) Handles ButtonB.Click
        Command("B")
    End Sub

    Private Sub Command(ByVal c As String)
        _Cmd.Append(c)
        ' Example: taps A,A,B,A,B make AABAB, and dropping the oldest leaves ABAB, which matches.
        If _Cmd.Length > 4 Then
            _Cmd.Remove(0, 1)
        End If
        Select Case _Cmd.ToString()
            Case "ABAB"
                Switch()
                Scanner_Stop()
                ' Cleared so the next match needs four fresh taps.
                _Cmd.Length = 0
        End Select
    End Sub

    Private Sub Switch()
        _MoneyUnit.BuzzerOff()
        Dim timer As New System.Windows.Threading.DispatcherTimer()
        timer.Interval = New TimeSpan(0, 0, 0, 1)
        timer.Start()
        ' The timer stops itself on its first tick, so each Switch call sends Continue once, one
        ' second after the buzzer stops.
        AddHandler timer.Tick, Sub(so, eo)
                                   timer.Stop()
                                   _WinCon.NotifyClick(Me, "Continue")
                               End Sub

    End Sub


    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        If e.ActionName = "Admin" Then
            Switch()
            Scanner_Stop()
        End If
    End Sub

    Private Sub SignRequiredWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        AddHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        AddHandler _Scanner.ScanData, AddressOf Scanner_ScanData

        KeylockMonitor.Disable()
        _MoneyUnit.BuzzerOn()
    End Sub

    Private Sub SignRequiredWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        RemoveHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        RemoveHandler _Scanner.ScanData, AddressOf Scanner_ScanData

        _MoneyUnit.BuzzerOff()
        Scanner_Stop()

        ' With the scanner cleared, a later Activated no longer arms it and Scanner_Stop does
        ' nothing.
        _Scanner = Nothing

    End Sub

    Private Sub SignRequiredWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If _Scanner IsNot Nothing Then
            _ActivateScanner = True
        End If
        ' The scanner starts one second after activation, and only if the window was not
        ' deactivated in between, because Deactivated clears _ActivateScanner.
        Dim timer As New System.Windows.Threading.DispatcherTimer()
        timer.Interval = New TimeSpan(0, 0, 0, 1)
        timer.Start()

        AddHandler timer.Tick, Sub(so, eo)
                                   timer.Stop()
                                   If _ActivateScanner Then
                                       _ScannerEnabled = True
                                       _Scanner.Start()
                                   End If
                               End Sub
    End Sub

    Private Sub SignRequiredWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        _ActivateScanner = False
        ' _ScannerEnabled is only set once the scanner has been started, so the stop is skipped if
        ' it never ran.
        If _ScannerEnabled Then
            Scanner_Stop()
        End If
    End Sub

    Private Sub Scanner_Stop()
        If _Scanner IsNot Nothing Then
            _Scanner.Stop()
        End If
    End Sub

    Private Sub Scanner_ScanData(sender As Object, e As BarcodeScanner.ScanDataEventArgs)
        ' Surrounding whitespace is trimmed before the data is compared with the release code.
        If e.Data.Trim() = "9999" Then
            Switch()
            e.StopReading = True
        End If
    End Sub


    Private Sub MoneyUnit_KeylockStatus(sender As Object, e As MoneyUnit.KeylockStatusEventArgs)
        If e.LockState = KeylockState.Management Then
            Switch()
            Scanner_Stop()
        End If
    End Sub

End Class
