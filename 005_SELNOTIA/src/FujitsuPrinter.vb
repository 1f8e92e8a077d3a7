''' <summary>
''' Drives the receipt printer through a PrinterContainer control. Each print request opens and
''' claims the device on first use, turns inline markup names into the printer's escape sequences,
''' and sends the text line by line, with barcode segments split out and printed separately. The
''' receipt methods format their content with inherited formatting functions and pass it to
''' PrintText, printing the logo bitmap first when _LogoFile is set. PrintText stops at the first
''' nonzero result code and returns it; the receipt and report methods discard that code.
''' </summary>
Public Class FujitsuPrinter
    Inherits ReceiptPrinter

    Private Const DEVICE_NAME As String = "FujitsuFP7PPR11_1"

    Private Const PTR_S_RECEIPT As Integer = 2
    Private Const PTR_BM_ASIS As Integer = -11
    Private Const PTR_BM_CENTER As Integer = -2
    Private Const PTR_BC_CENTER As Integer = -2
    Private Const PTR_BC_TEXT_NONE = -11

    ''' <summary>
    ''' These escape sequences replace markup names in PrintText; the empty name maps to normal
    ''' character size.
    ''' </summary>
    Private Const CMD_LINEFEED As String = vbEsc + "|lF"
    Private Const CMD_FEEDPARTIALCUT As String = vbEsc + "|90fP"
    Private Const CMD_CHAR_1X As String = vbEsc + "|1C"
    Private Const CMD_CHAR_H2X As String = vbEsc + "|2C"
    Private Const CMD_CHAR_V2X As String = vbEsc + "|3C"
    Private Const CMD_CHAR_VH2X As String = vbEsc + "|4C"

    Private Const PTR_BCS_JAN8 As Integer = 103
    Private Const PTR_BCS_JAN13 As Integer = 104
    Private Const PTR_BCS_Code39 As Integer = 108

    ''' <summary>
    ''' A tab separates ordinary text from barcode segments; PrintText splits on it after
    ''' translation.
    ''' </summary>
    Private Const SEPARATOR As String = vbTab

    ''' <summary>
    ''' Created together with the printer object but opened only by CheckInit on the first print.
    ''' </summary>
    Private _Prn As PrinterContainer = New PrinterContainer()

    Public Sub New()
        ' Clears the inherited _Paper80 flag for this printer.
        _Paper80 = False
    End Sub

    ''' <summary>
    ''' Tries twice: if the first claim does not take, the device is closed, then opened, claimed
    ''' and enabled again. The second attempt's outcome is not checked here, so later print calls
    ''' report any failure through their result codes.
    ''' </summary>
    Private Sub CheckInit()
        If Not _Prn.Claimed Then
            _Prn.Open(DEVICE_NAME)
            _Prn.ClaimDevice(1000)
            _Prn.DeviceEnabled = True
            If Not _Prn.Claimed Then
                _Prn.Close()
                _Prn.Open(DEVICE_NAME)
                _Prn.ClaimDevice(1000)
                _Prn.DeviceEnabled = True
            End If
            _Prn.RecLetterQuality = True
        End If
    End Sub

    Public Overloads Overrides Function PrintText(ByVal data As String) As Integer
        Dim result As Integer

        CheckInit()

        ' The lambda maps each markup name to its replacement, and names it does not know become
        ' empty. A barcode name is wrapped in tabs, e.g. JAN:4901234567894 becomes tab +
        ' "BC:JAN:4901234567894" + tab, so after the split it is a line of its own.
        data = TranslateCommands(data,
            Function(n)
                Select Case n
                    Case "LF"
                        Return CMD_LINEFEED
                    Case "V2"
                        Return CMD_CHAR_V2X
                    Case "H2"
                        Return CMD_CHAR_H2X
                    Case "VH2"
                        Return CMD_CHAR_VH2X
                    Case ""
                        Return CMD_CHAR_1X
                    Case "CUT"
                        Return CMD_FEEDPARTIALCUT
                    Case Else
                        If n.StartsWith("JAN:") Then
                            Return SEPARATOR + "BC:" + n + SEPARATOR
                        ElseIf n.StartsWith("CODE39:") Then
                            Return SEPARATOR + "BC:" + n + SEPARATOR
                        Else
                            Return ""
                        End If
                End Select
            End Function)

        Using WindowController.EnsureDefaultCulture()
            ' RemoveEmptyEntries drops the empty pieces left by back-to-back tabs, for example
            ' when a barcode starts the text or two barcodes follow each other.
            For Each line In data.Split(New String() {SEPARATOR}, StringSplitOptions.RemoveEmptyEntries)
                If line.StartsWith("BC:") Then
                    ' For "BC:JAN:4901234567894", parts(1) is "JAN" and parts(2) is the digits;
                    ' anything after a further colon is not printed. JAN data is always printed
                    ' with the PTR_BCS_JAN13 type.
                    Dim parts = line.Split(":")
                    Dim barcodetype As Integer = 0
                    Dim text = parts(2)
                    If parts(1) = "JAN" Then
                        barcodetype = PTR_BCS_JAN13
                    ElseIf parts(1) = "CODE39" Then
                        barcodetype = PTR_BCS_Code39
                    End If
                    If Not barcodetype = 0 Then
                        result = _Prn.PrintBarcode(PTR_S_RECEIPT, text, barcodetype, 120, 200, PTR_BC_CENTER, PTR_BC_TEXT_NONE)
                        Logger.WriteTrace("Printer", "PrintBarcode={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
                    End If
                Else
                    result = _Prn.PrintNormal(PTR_S_RECEIPT, line)
                    Logger.WriteTrace("Printer", "PrintNormal={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
                End If

                ' A nonzero code ends the loop, so later lines are not printed and that code is
                ' returned; result starts at 0, so text with no lines returns 0.
                If Not result = 0 Then
                    Exit For
                End If
            Next
            PrintText = result
        End Using
    End Function

    Public Overrides Function PrintBitmap(ByVal file As String) As Integer
        CheckInit()
        ' The path is made absolute before it reaches the control, so a relative logo path
        ' resolves against the current directory.
        Dim result As Integer = _Prn.PrintBitmap(PTR_S_RECEIPT, IO.Path.GetFullPath(file), PTR_BM_ASIS, PTR_BM_CENTER)
        Logger.WriteTrace("Printer", "PrintBitmap={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
        Return result
    End Function

    Public Overrides Function GetControl() As Control
        ' Returns the same container instance this class prints through.
        Return _Prn
    End Function

    Public Overrides Sub PrintReceipt(ByVal str As String)
        ' The logo and the text are separate print calls; the logo's result is ignored, so a
        ' failed logo does not stop the text.
        If _LogoFile IsNot Nothing Then
            PrintBitmap(_LogoFile)
        End If
        PrintText(str)
    End Sub

    Public Overrides Sub PrintReceipt(ri As PMHost.RoomInfo, td As TransactionData)
        If _LogoFile IsNot Nothing Then
            PrintBitmap(_LogoFile)
        End If
        PrintText(Format(ri, td))
    End Sub

    Public Overrides Sub PrintReReceipt(list As List(Of String))
    End Sub

    Public Overrides Sub PrintRyoshusho(ri As PMHost.RoomInfo, td As TransactionData, ryi As PMHost.RyoshushoInfo)
        If _LogoFile IsNot Nothing Then
            PrintBitmap(_LogoFile)
        End If
        PrintText(FormatRyoshusho(ri, td, ryi))
    End Sub

    Public Overrides Sub PrintEmoneyAndQRInfo(ri As PMHost.RoomInfo, td As TransactionData)
        If _LogoFile IsNot Nothing Then
            PrintBitmap(_LogoFile)
        End If
        PrintText(FormatEmoneyAndQRInfo(ri, td))
    End Sub

    Public Overrides Sub PrintEmoneyReprint(ct As CreditTransactionData)
        If _LogoFile IsNot Nothing Then
            PrintBitmap(_LogoFile)
        End If
        PrintText(FormatEmoneyReprint(ct))
    End Sub

    Public Overrides Sub PrintCreditReceipt(ctd As CreditTransactionData)
        ' When a signature is required, a copy formatted with the flag True is printed first; the
        ' copy with False is printed in every case.
        If ctd.SignRequired Then
            PrintText(FormatCredit(ctd, True))
        End If
        PrintText(FormatCredit(ctd, False))
    End Sub

    Public Overrides Sub PrintMoneyReport()
        ' The report methods from here on print no logo, unlike the receipt methods above.
        PrintText(FormatMoneyReport())
    End Sub

    Public Overrides Sub PrintSalesReport(report As DataManager.SalesReportData)
        PrintText(FormatSalesReport(report))
    End Sub

    Public Overrides Sub PrintDepositAndWithdrawReport(deposit As Boolean, fixDifference As Boolean, cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
        PrintText(FormatDepositReport(deposit, fixDifference, cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000))
    End Sub

    Public Overrides Sub PrintCollectReport(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer, req1 As Integer, req5 As Integer, req10 As Integer, req50 As Integer, req100 As Integer, req500 As Integer, req1000 As Integer, req2000 As Integer, req5000 As Integer, req10000 As Integer)
        PrintText(FormatCollectReport(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000, req1, req5, req10, req50, req100, req500, req1000, req2000, req5000, req10000))
    End Sub

    Public Overrides Sub PrintCheckinReceipt(cr As PMHost.CheckinResult)
        PrintText(FormatCheckinReceipt(cr))
    End Sub

    Public Overrides Sub CATPrintSalesReport(report() As DataManager.CATSalesReportData, Optional reprint As Boolean = False)
        PrintText(CATFormatSalesReport(report, reprint))
    End Sub

    Public Overrides Sub CATPrintReadValue(td As TransactionData)
        PrintText(CATFormatReadValue(td))
    End Sub

    Public Overrides Sub CATPrintError(td As TransactionData)
        PrintText(CATFormatError(td))
    End Sub

End Class
