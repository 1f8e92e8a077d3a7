' Creates and hands out one shared instance for each kind of device: cash unit, receipt printer,
' scanner, payment terminal, mobile payment, status display and IC reader. The concrete class is
' chosen from a My.Settings value the first time each getter runs, and the result is cached in a
' Shared field, so later setting changes are ignored by that getter. Unrecognized values fall back
' to a do-nothing or base-class instance, except mobile payment, which stays Nothing. The status,
' warning and shutdown routines read only the fields, so they touch just the devices some getter
' has already created; ResetDevices goes through the getters for the cash unit and terminal and so
' creates them itself.
Imports System.ServiceModel

Public Class DeviceManager
    Private Shared _MoneyUnit As MoneyUnit
    Private Shared _Printer As ReceiptPrinter
    Private Shared _Scanner As BarcodeScanner
    Private Shared _Cat As CatDevice
    Private Shared _Mobile As CatDevice
    Private Shared _Disp As StatusDisplay
    Private Shared _ICReader As ICReader

    Public Shared Function GetMoneyUnit() As MoneyUnit
        If _MoneyUnit Is Nothing Then
            ' The setting is upper-cased before matching, so "demo" and "Demo" both pick the demo
            ' unit; the other getters compare case-sensitively.
            Select Case My.Settings.MoneyUnit.ToUpper()
                Case "GLORY"
                    _MoneyUnit = New GloryMoneyUnit()
                Case "DEMO"
                    _MoneyUnit = New DemoMoneyUnit()
                Case Else
                    _MoneyUnit = New NullMoneyUnit()
            End Select
        End If
        Return _MoneyUnit
    End Function

    Public Shared Function GetPrinter() As ReceiptPrinter
        If _Printer Is Nothing Then
            ' Two setting values build the same printer class and differ only in the driver name
            ' string passed to it; any unlisted value gets the no-op printer.
            If My.Settings.ReceiptPrinter = "NEC" Then
                _Printer = New NPIExPrinter("NII ExD NP-3411")
            ElseIf My.Settings.ReceiptPrinter = "NECT4" Then
                _Printer = New NPIExPrinter("NPI Integration Driver")
            ElseIf My.Settings.ReceiptPrinter = "Fujitsu" Then
                _Printer = New FujitsuPrinter()
            ElseIf My.Settings.ReceiptPrinter = "TEC" Then
                _Printer = New TecPrinter()
            ElseIf My.Settings.ReceiptPrinter = "EPSON" Then
                _Printer = New EpsonPrinter()
            ElseIf My.Settings.ReceiptPrinter = "IMU" Then
                _Printer = New IMUPrinter()
            Else
                _Printer = New NullPrinter()
            End If
        End If
        Return _Printer
    End Function

    Public Shared Function GetScanner() As BarcodeScanner
        If _Scanner Is Nothing Then
            If My.Settings.Scanner = "Fujitsu" Then
                _Scanner = New FujitsuScanner()
            ElseIf My.Settings.Scanner = "TEC" Then
                _Scanner = New TecScanner()
            Else
                _Scanner = New NullScanner()
            End If
        End If
        Return _Scanner
    End Function

    Public Shared Function GetCreditTerminal() As CatDevice

        If _Cat Is Nothing Then

            ' Matching is case-sensitive, which is why one case lists three capitalizations for
            ' the same class. Any other value, such as "Debug", yields NullCatDevice, which
            ' IsCatEnabled treats specially.
            Select Case My.Settings.CAT
                Case "NEC"
                    _Cat = New NECCatDevice()
                Case "ALMEX"
                    _Cat = New ALMEXCatDevice()

                Case "J-Mups"
                    _Cat = New J_MupsDevice()

                Case "Panasonic", "panasonic", "PANASONIC"
                    _Cat = New GCATCOMMDevice()
                Case "DEMO"
                    _Cat = New DemoCatDevice()

                Case Else
                    _Cat = New NullCatDevice()
            End Select
        End If

        Return _Cat
    End Function

    Public Shared Function GetMobilePayment() As CatDevice
        If _Mobile Is Nothing Then
            Select Case My.Settings.MobilePayment
                Case "MineRel"
                    _Mobile = New MineRelCatDevice()
                Case Else
                    ' Because the field stays Nothing, the setting is re-read on every call and
                    ' callers must check the result for Nothing; IsMobileCodePaymentEnabled relies
                    ' on this.
                    _Mobile = Nothing
            End Select
        End If
        Return _Mobile
    End Function

    Public Shared Function GetStatusDisplay() As StatusDisplay
        If _Disp Is Nothing Then
            If My.Settings.StatusDisplay = "COM" Then

                _Disp = New SerialStatusDisplay()
            ElseIf My.Settings.StatusDisplay = "LAN" Then
                _Disp = New TcpStatusDisplay()
            Else
                ' Unrecognized values get the base StatusDisplay itself rather than a separate
                ' null class; GetICReader does the same with ICReader.
                _Disp = New StatusDisplay()
            End If

        End If
        Return _Disp
    End Function

    Public Shared Function GetICReader() As ICReader
        If _ICReader Is Nothing Then
            If My.Settings.ICReader = "Debug" Then
                _ICReader = New TestICReader()
            ElseIf My.Settings.ICReader = "WINSCARD" Then
                _ICReader = New WscICReader()
            ElseIf My.Settings.ICReader = "Toppan" Then
                _ICReader = New ToppanNfcReader()
            ElseIf My.Settings.ICReader = "NEC" Then
                _ICReader = New NecICReader()
            Else
                _ICReader = New ICReader()
            End If
        End If
        Return _ICReader
    End Function

    ''' <summary>
    ''' Null checks skip fields that are still Nothing instead of creating devices just to close
    ''' them; the scanner and status display are not touched here.
    ''' </summary>
    Public Shared Sub Shutdown()
        _Printer?.TerminateLibrary()
        _MoneyUnit?.TerminateLibrary()
        ' TypeOf is False for Nothing, so a reader that was never created is skipped as well.
        If TypeOf _ICReader Is IDisposable Then
            DirectCast(_ICReader, IDisposable).Dispose()
        End If
        If _Cat IsNot Nothing Then
            _Cat.TerminateLibrary()
        End If
        If _Mobile IsNot Nothing Then
            _Mobile.TerminateLibrary()
        End If
    End Sub

    Public Shared Sub ResetDevices()
        ' The cash unit and terminal are fetched through their getters and so are created if
        ' needed, but the mobile device is read from its field and is only checked once
        ' GetMobilePayment has built it. All three are checked before deciding, and at most one
        ' InitWindow is shown.
        Dim resetNeeded As Boolean = False

        If GetMoneyUnit.ResetRequired Then
            resetNeeded = True
        End If
        If GetCreditTerminal.ResetRequired Then
            resetNeeded = True
        End If
        ' With no mobile device, _Mobile?.ResetRequired is Nothing, which If treats as False.
        If _Mobile?.ResetRequired Then
            resetNeeded = True
        End If
        If resetNeeded Then
            Dim win As InitWindow = New InitWindow
            win.Show()
        End If
    End Sub

    Public Shared Function IsWarningExist() As Boolean
        ' Polling first refreshes the flags read below. Checks return at the first warning: cash
        ' unit near end or near full (both queried with Nothing), then a terminal update request,
        ' then printer paper near end or out.
        PollDeviceStatus()
        If _MoneyUnit IsNot Nothing Then
            If _MoneyUnit.IsNearEnd(Nothing) OrElse _MoneyUnit.IsNearFull(Nothing) Then
                Return True
            End If
        End If
        If _Cat IsNot Nothing Then
            If _Cat.UpdateRequested Then
                Return True
            End If
        End If

        If _Printer IsNot Nothing Then
            If _Printer.PaperNearEnd OrElse _Printer.PaperEnd Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Covers the same three devices as PollDeviceStatus; the scanner, mobile payment, IC reader
    ''' and display are not updated.
    ''' </summary>
    Public Shared Sub UpdateDeviceStatus()
        If _MoneyUnit IsNot Nothing Then
            _MoneyUnit.UpdateStatus()
        End If
        If _Cat IsNot Nothing Then
            _Cat.UpdateStatus()
        End If
        If _Printer IsNot Nothing Then
            _Printer.UpdateStatus()
        End If
    End Sub

    Public Shared Sub PollDeviceStatus()
        If _MoneyUnit IsNot Nothing Then
            _MoneyUnit.PollStatus()
        End If
        If _Cat IsNot Nothing Then
            _Cat.PollStatus()
        End If
        If _Printer IsNot Nothing Then
            _Printer.PollStatus()
        End If
    End Sub

    Public Shared Function IsCatEnabled() As Boolean
        ' AndAlso binds tighter than OrElse, so this reads (terminal exists and (not the null
        ' device or CAT is "Debug")) or mobile exists. Example: with CAT = "Debug",
        ' GetCreditTerminal builds NullCatDevice, yet this returns True; with mobile payment
        ' configured it is True even while _Cat is Nothing.
        Return _Cat IsNot Nothing AndAlso
            (Not TypeOf _Cat Is NullCatDevice OrElse My.Settings.CAT = "Debug") OrElse _Mobile IsNot Nothing
    End Function

    ''' <summary>
    ''' Unlike IsCatEnabled, the null device gives False even under the "Debug" setting, and so does
    ''' calling this before GetCreditTerminal.
    ''' </summary>
    Public Shared Function IsCreditEnabled() As Boolean
        Return _Cat IsNot Nothing AndAlso
            Not TypeOf _Cat Is NullCatDevice
    End Function


    Public Shared Function IsEmoneyEnabled() As Boolean
        ' The guard ensures _Cat is a real terminal before it is asked for payment methods; the
        ' result is True only if at least one method counts as contactless e-money.
        If Not IsCreditEnabled() Then
            Return False
        End If
        Dim s = _Cat.GetSupportedPaymentMethods()
        Return s.Any(Function(p) PaymentMethodUtil.IsContactlessEmoneyPayment(p))
    End Function

    Public Shared Function IsMobileCodePaymentEnabled() As Boolean
        Return _Mobile IsNot Nothing
    End Function

End Class
