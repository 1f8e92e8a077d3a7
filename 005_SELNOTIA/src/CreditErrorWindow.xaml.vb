Imports System.ComponentModel
Imports System.Windows

Public Class CreditErrorWindow

    ' Windows Controler
    Private _WinCon As WindowController

    ' Devices
    Private _MoneyUnit As MoneyUnit
    Private _Scanner As BarcodeScanner
    Private _Dataman As DataManager
    Private _Printer As ReceiptPrinter

    ''' <summary>
    ''' Set when the window is activated while a scanner is still held, and cleared on deactivation;
    ''' the one-second timer in the Activated handler only starts the scanner if this is still True
    ''' when it fires.
    ''' </summary>
    Private _ActivateScanner As Boolean
    ''' <summary>
    ''' Records that the scanner has been started at least once, so deactivation only calls
    ''' Scanner_Stop after a start has happened.
    ''' </summary>
    Private _ScannerEnabled As Boolean

    ''' <summary>
    ''' The code given to ErrorCodeManager to find a guidance folder, and passed on to the guidance
    ''' window; it must be set before staff mode is entered.
    ''' </summary>
    Private _ErrorCode As String

    Sub New(ByVal wincon As WindowController)
        InitializeComponent()

        _WinCon = wincon
        _MoneyUnit = DeviceManager.GetMoneyUnit()
        _Scanner = DeviceManager.GetScanner()
        _Dataman = DataManager.GetInstance()
        _Printer = DeviceManager.GetPrinter

    End Sub

    ' エラーコード
    Property ErrorCode() As String
        Get
            Return _ErrorCode
        End Get
        Set(ByVal value As String)
            _ErrorCode = value
        End Set
    End Property

    Private Sub ButtonA_Click(sender As Object, e As RoutedEventArgs) Handles ButtonA.Click
        Command("A")
    End Sub

    Private Sub ButtonB_Click(sender As Object, e As RoutedEventArgs) Handles ButtonB.Click
        Command("B")
    End Sub

    ''' <summary>
    ''' Holds the last few A/B button presses as a sliding window used to detect the hidden staff
    ''' sequence.
    ''' </summary>
    Dim _Cmd As New Text.StringBuilder
    ''' <summary>
    ''' Appends one press and trims the buffer to its last four characters, so only the most recent
    ''' four presses are compared. For example, presses A,A,B,A,B give "AABAB", which is trimmed to
    ''' "ABAB" and matches.
    ''' </summary>
    Private Sub Command(ByVal c As String)

        _Cmd.Append(c)

        If _Cmd.Length > 4 Then
            _Cmd.Remove(0, 1)
        End If

        Select Case _Cmd.ToString
            Case Is = "ABAB"    ' 係員
                Switch()
                Scanner_Stop()
                ' Clears the buffer after a match, so the same presses cannot trigger again.
                _Cmd.Length = 0
        End Select

    End Sub

    ''' <summary>
    ''' Switches the screen to staff mode. This is reached from the ABAB button sequence, the
    ''' "Admin" window action, a "9999" scan or the Management keylock position. It undoes the
    ''' buzzer and the error report that were set on load.
    ''' </summary>
    Private Sub Switch()
        Modal.Visibility = Visibility.Collapsed
        Message.Visibility = Visibility.Collapsed
        StaffArea.Visibility = Visibility.Visible
        _MoneyUnit.BuzzerOff()
        With _Dataman
            .ReportError = False
            .UpdateNow()
        End With
        Dim tran As TransactionData = _Dataman.TransactionData
        ' The null-conditional chain yields Nothing when there is no transaction or no credit
        ' transaction, and If treats Nothing as False, so nothing is printed in that case.
        If tran?.CreditTran?.PrintHelpDesc Then
            _Printer.CATPrintError(tran)
        End If
        Dim name As String = ErrorCodeManager.GetExistGuidance(ErrorCode)
        ' An empty name means there is no guidance for this code, so the guidance button stays
        ' hidden and no dialog opens.
        If name <> "" Then
            GuidanceButton.Visibility = Visibility.Visible
            Dim ErrorGuidanceWin As New ErrorGuidanceWindow
            ' code and folder are Shared properties, so they are set on the class; the new window
            ' reads them when it loads.
            ErrorGuidanceWindow.code = ErrorCode
            ErrorGuidanceWindow.folder = name
            Util.ExeTimer(10, Sub()
                                  ErrorGuidanceWin.ShowDialog()
                              End Sub)
        End If
    End Sub

    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        If e.ActionName = "Admin" Then
            Switch()
            Scanner_Stop()
        End If
    End Sub

    ''' <summary>
    ''' Event subscriptions made here must match the RemoveHandler calls in Closing, or the devices
    ''' keep calling into a closed window.
    ''' </summary>
    Private Sub CreditErrorWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        AddHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        AddHandler _Scanner.ScanData, AddressOf Scanner_ScanData
        AddHandler _Printer.PrintError, AddressOf Printer_PrintError
        ' Starts the error state: the buzzer sounds and ReportError is set to True, then pushed
        ' out with UpdateNow. Switch and Closing clear both again.
        KeylockMonitor.Disable()
        Modal.ModalType = 3
        Modal.TitleText = "エラーが発生しました。"
        Modal.MessageText = "恐れ入りますが" & vbNewLine & "係員をお呼びください"
        Modal.UpdateModalType()
        _MoneyUnit.BuzzerOn()
        With _Dataman
            .ReportError = True
            .UpdateNow()
        End With
    End Sub

    Private Sub CreditErrorWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        RemoveHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        RemoveHandler _Scanner.ScanData, AddressOf Scanner_ScanData
        RemoveHandler _Printer.PrintError, AddressOf Printer_PrintError
        _MoneyUnit.BuzzerOff()
        Scanner_Stop()
        ' Clearing the scanner here stops a later Activated event from scheduling a scanner start.
        _Scanner = Nothing

        _Dataman.ReportError = False
    End Sub

    Private Sub CreditErrorWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If _Scanner IsNot Nothing Then
            _ActivateScanner = True
        End If

        ' The scanner starts only after a one-second delay, and only if no Deactivated event has
        ' cleared _ActivateScanner in the meantime.
        Dim timer As New System.Windows.Threading.DispatcherTimer
        timer.Interval = New TimeSpan(0, 0, 0, 1)
        timer.Start()
        ' The timer stops itself on its first tick, so the lambda runs once per activation.
        AddHandler timer.Tick, Sub(so, eo)
                                   timer.Stop()
                                   If _ActivateScanner Then
                                       _ScannerEnabled = True
                                       _Scanner.Start()
                                   End If
                               End Sub

    End Sub

    Private Sub CreditErrorWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        _ActivateScanner = False
        If _ScannerEnabled Then
            Scanner_Stop()
        End If
    End Sub

    Private Sub Scanner_Stop()

        If _Scanner IsNot Nothing Then
            _Scanner.Stop()
        End If
    End Sub

    Private Sub Scanner_ScanData(ByVal sender As Object, ByVal e As BarcodeScanner.ScanDataEventArgs)
        ' A scanned "9999", with surrounding spaces trimmed, enters staff mode, and StopReading
        ' tells the scanner to stop reading further data.
        If e.Data.Trim = "9999" Then
            Switch()
            e.StopReading = True
        End If
    End Sub

    Private Sub MoneyUnit_KeylockStatus(ByVal sender As Object, ByVal e As MoneyUnit.KeylockStatusEventArgs)
        If e.LockState = KeylockState.Management Then
            Switch()
            Scanner_Stop()
        End If
    End Sub

    'リカバリボタン
    Private Sub RecoverButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RecoverButton.Click
        ' The recovery action is not handled in this window; it is passed to the WindowController
        ' under the name "Recover".
        _WinCon.NotifyClick(Me, "Recover")
    End Sub

    Private Sub PrintErrorButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PrintErrorButton.Click
        _WinCon.NotifyClick(Me, "PrintError")
    End Sub

    Private Sub GuidanceButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles GuidanceButton.Click
        ' Reopens the same guidance dialog that Switch showed. The button is only made visible
        ' when a guidance name was found.
        Dim ErrorGuidanceWin As New ErrorGuidanceWindow
        Dim name As String = ErrorCodeManager.GetExistGuidance(ErrorCode)
        ErrorGuidanceWindow.code = ErrorCode
        ErrorGuidanceWindow.folder = name
        Util.ExeTimer(10, Sub()
                              ErrorGuidanceWin.ShowDialog()
                          End Sub)
    End Sub

    Private Sub Printer_PrintError(ByVal sender As Object, ByVal e As ReceiptPrinter.PrintErrorEventArgs)
    End Sub
End Class
