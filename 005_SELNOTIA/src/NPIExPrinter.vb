' Drives a receipt printer through the NiiPrinterCLib library by name, turning the base class's
' formatted receipt and report text into printer byte commands. Every print entry point builds
' text with an inherited Format method, optionally prints the logo bitmap first, then hands the
' text to PrintText. PrintText replaces embedded command tokens with control sequences, encodes
' the result as Shift-JIS, sends it as a hex string, and then refreshes the cached status so that
' paper jam or paper end is reported as a print error. PaperEnd, PaperNearEnd and PollStatus all
' read or refresh that one cached status.
Imports NiiPrinterCLib


Public Class NPIExPrinter
    Inherits ReceiptPrinter

    ''' <summary>
    ''' One library instance per printer object; every call passes _PrinterName to pick the device.
    ''' </summary>
    Private _NII As New NiiPrinterCLib.NIIClassLib
    ''' <summary>
    ''' Control sequences spliced in by PrintText; the command token each one serves is chosen in
    ''' PrintText's translation lambda.
    ''' </summary>
    Private Const CMD_KANJISJIS As String = ChrW(28) & "C" & ChrW(1)
    Private Const CMD_LINEFEED As String = ControlChars.Lf
    Private Const CMD_CHAR_1X As String = ChrW(27) & "!" & ChrW(0)
    Private Const CMD_CHAR_V2X As String = ChrW(27) & "!" & ChrW(16)
    Private Const CMD_CHAR_H2X As String = ChrW(27) & "!" & " "
    Private Const CMD_CHAR_VH2X As String = ChrW(27) & "!" & "0"
    Private Const CMD_CHAR_SPACING As String = ChrW(27) & " "
    Private Const CMD_KANJI_1X As String = ChrW(28) & "!" & ChrW(0)
    Private Const CMD_KANJI_V2X As String = ChrW(28) & "!" & ChrW(8)
    Private Const CMD_KANJI_H2X As String = ChrW(28) & "!" & ChrW(4)
    Private Const CMD_KANJI_VH2X As String = ChrW(28) & "!" & ChrW(12)
    Private Const CMD_KANJI_SPACING As String = ChrW(28) & "S"
    Private Const CMD_NEWPAGE As String = ChrW(255)
    Private Const CMD_CUTFEED As String = ChrW(27) & "Jh"
    Private Const CMD_FULLCUT As String = ChrW(27) & "i"
    Private Const CMD_PARTIALCUT As String = ChrW(27) & "m"
    Private Const CMD_ALIGN_LEFT As String = ChrW(27) & "a" & ChrW(0)
    Private Const CMD_ALIGN_CENTER As String = ChrW(27) & "a" & ChrW(1)
    Private Const CMD_ALIGN_RIGHT As String = ChrW(27) & "a" & ChrW(2)
    Private Const CMD_LINE_MINIMUM As String = ChrW(27) & "3" & ChrW(0)
    Private Const CMD_LINE_NORMAL As String = ChrW(27) & "3" & ControlChars.Quote
    Private Const CMD_BARCODE_HEIGHT As String = ChrW(29) & "hZ"
    Private Const CMD_BARCODE_JAN8 As String = ChrW(29) & "k" & ChrW(3)
    Private Const CMD_BARCODE_JAN13 As String = ChrW(29) & "k" & ChrW(2)
    Private Const CMD_BARCODE_CODE39 As String = ChrW(29) & "k" & ChrW(4)
    Private Const CMD_BARCODE_WIDTH As String = ChrW(29) & "w" & ChrW(3)
    Private Const CMD_BARCODE_QR As String = ChrW(27) & "q" & ChrW(4) & ChrW(2) & ChrW(0) & ChrW(0)
    Private Const LOGNAME As String = "NPIExPrn"
    ''' <summary>
    ''' Code page 932 is the Windows Shift-JIS table; it is shared by all instances and used only to
    ''' turn the final text into bytes.
    ''' </summary>
    Private Shared SJIS As Text.Encoding = System.Text.Encoding.GetEncoding(932)
    ''' <summary>
    ''' Starts with all bits clear, so the paper properties read False until the first successful
    ''' status read.
    ''' </summary>
    Private _LastStatus As New StatusBits
    ''' <summary>
    ''' Left at its default minimum date until the first UpdateStatus, so the first PollStatus
    ''' always queries the printer.
    ''' </summary>
    Private _LastUpdate As Date
    Private _PrinterName As String

    Public Sub New(printerName As String)
        _PrinterName = printerName
        ' Marks this printer as using 80 mm paper for the inherited formatting code.
        Me._Paper80 = True
    End Sub

    ''' <summary>
    ''' Returns the library's print status, where 0 is success. Status errors are raised as events
    ''' rather than thrown, and the status is refreshed even when the print call fails.
    ''' </summary>
    Public Overrides Function PrintText(data As String) As Integer
        Dim sb As New System.Text.StringBuilder
        ' The Shift-JIS kanji mode command is sent at the start of every job, ahead of any
        ' translated text.
        Dim intro As String = CMD_KANJISJIS
        data = intro & TranslateCommands(data,
                                         Function(code)
                                             Dim ctrl As String
                                             ' Each token found by TranslateCommands maps to a
                                             ' control string here; an empty token resets both
                                             ' character and kanji sizing to normal width and
                                             ' height.
                                             Select Case code
                                                 Case "LF"
                                                     ctrl = CMD_LINEFEED
                                                 Case "V2"
                                                     ctrl = ""
                                                 Case "H2"
                                                     ctrl = CMD_CHAR_H2X & CMD_KANJI_H2X
                                                 Case "VH2"
                                                     ctrl = CMD_CHAR_VH2X & CMD_KANJI_VH2X
                                                 Case ""
                                                     ctrl = CMD_CHAR_1X & CMD_KANJI_1X
                                                 Case "CUT"
                                                     ' A feed before a partial cut, so the cut falls
                                                     ' below the printed text.
                                                     ctrl = CMD_CUTFEED & CMD_PARTIALCUT
                                                 Case "FEED0"
                                                     ctrl = CMD_LINE_MINIMUM
                                                 Case "FEED1"
                                                     ctrl = CMD_LINE_NORMAL
                                                 Case Else
                                                     ' Barcodes are centered and then set back to left
                                                     ' alignment so that the following text is not
                                                     ' centered. The data is ended with a NUL character.
                                                     If code.StartsWith("JAN:") Then
                                                         ' An 8-digit payload such as "JAN:49123456" selects
                                                         ' JAN-8; any other length, including 13 digits,
                                                         ' selects JAN-13.
                                                         If code.Substring(4).Length = 8 Then
                                                             ctrl = CMD_ALIGN_CENTER & CMD_BARCODE_JAN8 & code.Substring(4) & ChrW(0) & CMD_ALIGN_LEFT
                                                         Else
                                                             ctrl = CMD_ALIGN_CENTER & CMD_BARCODE_JAN13 & code.Substring(4) & ChrW(0) & CMD_ALIGN_LEFT
                                                         End If
                                                     ElseIf code.StartsWith("CODE39:") Then
                                                         ' An asterisk is added after the payload before the
                                                         ' NUL terminator.
                                                         ctrl = CMD_ALIGN_CENTER & CMD_BARCODE_CODE39 & code.Substring(7) & "*" & ChrW(0) & CMD_ALIGN_LEFT
                                                     ElseIf code.StartsWith("QR:") Then
                                                         ' The two characters after the QR command hold the
                                                         ' payload length, high part first, from the token
                                                         ' length minus the "QR:" prefix. For example, a
                                                         ' 300-character payload gives 1 and 44, and "QR:ABC"
                                                         ' gives 0 and 3.
                                                         ctrl = CMD_ALIGN_CENTER & CMD_BARCODE_QR & ChrW((code.Length - 3) \ 256) & ChrW((code.Length - 3) Mod 256) & code.Substring(3) & CMD_ALIGN_LEFT
                                                     ElseIf code.StartsWith("SP") Then
                                                         Dim num As Integer = 0
                                                         ' Spacing 0 to 32 is applied to both single-byte and
                                                         ' kanji characters. For example, "SP4" gives spacing
                                                         ' 4, while "SP40" or "SPx" falls back to 0.
                                                         If Integer.TryParse(code.Substring(2), num) AndAlso num >= 0 AndAlso num <= 32 Then
                                                             ctrl = CMD_CHAR_SPACING & ChrW(num) & CMD_KANJI_SPACING & ChrW(0) & ChrW(num)
                                                         Else
                                                             ctrl = CMD_CHAR_SPACING & ChrW(0) & CMD_KANJI_SPACING & ChrW(0) & ChrW(0)
                                                         End If
                                                     Else
                                                         ' Any token not recognised here is dropped from the
                                                         ' output.
                                                         ctrl = ""
                                                     End If
                                             End Select
                                             Return ctrl
                                         End Function)
        ' Each byte becomes two lowercase hex digits, so the length passed to NiiPrint is twice
        ' the byte count. For example, the kanji prefix bytes 1C 43 01 become "1c4301", length 6.
        Dim byteData As Byte() = SJIS.GetBytes(data)
        For ix As Integer = 0 To byteData.Length - 1
            sb.Append(byteData(ix).ToString("x2"))
        Next
        Logger.WriteTrace(LOGNAME, "Print data={0}", sb.ToString)
        Dim result As Long
        Dim stat As Integer = _NII.NiiPrint(_PrinterName, sb.ToString, sb.Length, result)
        ' A non-zero library status is reported as an unknown error, with the status number added
        ' as the detail number in the description.
        If stat <> 0 Then
            Logger.WriteTrace(LOGNAME, "Print result={0}", stat)
            RaisePrintError(Me, New PrintErrorEventArgs With {.ErrorCode = GENERR_UNKNOWN, .ErrorDescription = "詳細番号=" & stat.ToString})
        End If
        UpdateStatus()
        ' Only one paper error is raised per job, and a jam takes priority over paper end.
        If _LastStatus.PaperJam Then
            RaisePrintError(Me, New PrintErrorEventArgs With {.ErrorCode = GENERR_PAPERJAM})
        ElseIf _LastStatus.PaperEnd Then
            RaisePrintError(Me, New PrintErrorEventArgs With {.ErrorCode = GENERR_PAPEREND})
        End If
        Return stat
    End Function

    Public Overrides Function PrintBitmap(file As String) As Integer
        Dim result As Long
        ' Sends the image file directly through the library; the returned value is the library
        ' status.
        Return _NII.NiiBitImagePrintF(_PrinterName, file, result)
    End Function

    Public Overrides Sub PrintReceipt(str As String)
        Try
            ' The logo is printed only when a logo file has been set. Any exception from the logo
            ' or text is logged and swallowed, so callers never see a failure from this method.
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(str)
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString)
        End Try
    End Sub

    Public Overrides Sub PrintReceipt(ri As PMHost.RoomInfo, td As TransactionData)
        Try
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(Format(ri, td))
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reprinting a list of receipts does nothing on this printer.
    ''' </summary>
    Public Overrides Sub PrintReReceipt(list As System.Collections.Generic.List(Of String))
        'NOP
    End Sub

    Public Overrides Sub PrintRyoshusho(ri As PMHost.RoomInfo, td As TransactionData, ryi As PMHost.RyoshushoInfo)
        Try
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(FormatRyoshusho(ri, td, ryi))
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString)
        End Try
    End Sub

    Public Overrides Sub PrintEmoneyAndQRInfo(ri As PMHost.RoomInfo, td As TransactionData)
        Try
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(FormatEmoneyAndQRInfo(ri, td))
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString)
        End Try
    End Sub

    Public Overrides Sub PrintEmoneyReprint(ct As CreditTransactionData)
        Try
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(FormatEmoneyReprint(ct))
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString)
        End Try
    End Sub

    Public Overrides Sub PrintSummaryReceipt(sum As PMHost.RoomInfo, list As PMHost.RoomInfo(), td As TransactionData)
        Try
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(FormatSummaryReceipt(sum, list, td))
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString)
        End Try
    End Sub

    Public Overrides Function GetControl() As System.Windows.Forms.Control
        ' This printer has no on-screen control to show.
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the other receipt methods, this has no exception handler, so failures reach the
    ''' caller.
    ''' </summary>
    Public Overrides Sub PrintCreditReceipt(ctd As CreditTransactionData)
        ' When a signature is required, an extra copy made with FormatCredit(ctd, True) is printed
        ' before the normal copy, and each copy gets its own logo.
        If ctd.SignRequired Then
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(FormatCredit(ctd, True))
        End If
        If Not _LogoFile Is Nothing Then
            PrintBitmap(_LogoFile)
        End If
        PrintText(FormatCredit(ctd, False))
    End Sub

    Public Overrides Sub UpdateStatus()
        Dim result As Long
        ' Only the low 8 bits of the library result are decoded into StatusBits.
        Dim stat As Integer = _NII.NiiGetStatus(_PrinterName, result)
        ' If the query fails, the previous status is kept, but the time stamp below still
        ' advances, so PollStatus waits another minute before trying again.
        If stat = 0 Then
            _LastStatus = New StatusBits(CByte(result And &HFF))
        End If
        _LastUpdate = Date.Now
    End Sub

    Public Overrides Sub PollStatus()
        ' Limits status queries to at most one per minute; calls made sooner leave the cached
        ' status unchanged.
        If (Date.Now - _LastUpdate).TotalMinutes >= 1 Then
            UpdateStatus()
        End If
    End Sub

    Public Overrides Sub PrintMoneyReport()
        ' Reports print as plain text, with no logo.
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

    Public Overrides Sub PrintClosingReport(srd As DataManager.SalesReportData, dci As PMHost.DailyClosingInfo)
        PrintText(FormatClosingReport(srd, dci))
    End Sub

    ''' <summary>
    ''' Returns the status cached by the last successful UpdateStatus; it does not query the
    ''' printer.
    ''' </summary>
    Public Overrides ReadOnly Property PaperEnd As Boolean
        Get
            Return _LastStatus.PaperEnd
        End Get
    End Property

    Public Overrides ReadOnly Property PaperNearEnd As Boolean
        Get
            Return _LastStatus.PaperNearEnd
        End Get
    End Property

    ''' <summary>
    ''' Decodes the printer status byte. BitArray stores a byte least significant bit first, so bit
    ''' 0 means near end, bit 2 means paper end and bit 4 means jam. For example, 14 hex sets both
    ''' jam and paper end.
    ''' </summary>
    Private Class StatusBits
        Private _Bits As System.Collections.BitArray

        Public Sub New()
            ' Eight clear bits, so every flag reads False.
            _Bits = New System.Collections.BitArray(8)
        End Sub

        Public Sub New(bit As Byte)
            _Bits = New System.Collections.BitArray({bit})
        End Sub

        Public Property PaperJam As Boolean
            Get
                Return _Bits(4)
            End Get
            Set(value As Boolean)
                _Bits(4) = value
            End Set
        End Property

        Public Property PaperEnd As Boolean
            Get
                Return _Bits(2)
            End Get
            Set(value As Boolean)
                _Bits(2) = value
            End Set
        End Property

        Public Property PaperNearEnd As Boolean
            Get
                Return _Bits(0)
            End Get
            Set(value As Boolean)
                _Bits(0) = value
            End Set
        End Property
    End Class

    Public Overrides Sub CATPrintSalesReport(report As DataManager.CATSalesReportData(), Optional reprint As Boolean = False)
        PrintText(CATFormatSalesReport(report, reprint))
    End Sub

    Public Overrides Sub CATPrintReadValue(td As TransactionData)
        PrintText(CATFormatReadValue(td))
    End Sub

    Public Overrides Sub CATPrintError(td As TransactionData)
        PrintText(CATFormatError(td))
    End Sub

    Public Overrides Sub PrintGateHostTicket(list As IEnumerable(Of PMHost.RoomInfo))
        ' Prints one ticket per room in order, each with its own logo. There is no exception
        ' handler, so a failure stops the remaining tickets and reaches the caller.
        For Each ri As PMHost.RoomInfo In list
            If Not _LogoFile Is Nothing Then
                PrintBitmap(_LogoFile)
            End If
            PrintText(FormatGateHostTicket(ri))
        Next
    End Sub
End Class
