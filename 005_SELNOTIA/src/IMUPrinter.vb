' Drives an OPOS receipt printer control on behalf of the ReceiptPrinter base class. Text built by
' the base class's Format methods goes through PrintText, which rewrites {…} tags into escape
' sequences or tab-delimited markers, then splits on tabs and sends each piece to PrintNormal,
' PrintBarcode or PrintBitmap, or sets the line spacing. CheckInit opens, claims and enables the
' device on demand, with _Open recording whether Open succeeded, and Release undoes those steps in
' reverse. The _LogoPrint flag is shared by PrintText and the string overload of PrintReceipt so
' that a logo is printed before the first segment and after each segment ending in the "|sP"
' sequence. Paper-end state is refreshed by CheckHealth, often through CheckHealthAndRaiseError,
' and failures reach RaisePrintError with codes built by GetErrorCode.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports OposPOSPrinter_CCOLib
Imports SLCS

Public Class IMUPrinter : Inherits ReceiptPrinter

#Region "定数"
    Private Const TAG As String = "Printer"
    ''' <summary>
    ''' Default logical device name passed to Open. The "name" entry in the printer settings
    ''' replaces it in the constructor.
    ''' </summary>
    Private Const DEVICE_NAME As String = "WSP-CP383n_v2"

    ''' <summary>
    ''' Station argument passed to PrintNormal, PrintBarcode and PrintBitmap.
    ''' </summary>
    Private Const PTR_S_RECEIPT As Integer = 2

    Private Const PTR_BM_ASIS As Integer = -11 'オリジナルのそのままの大きさで印字（使ってはいけない）
    Private Const PTR_BM_CENTER As Integer = -2 '印字位置X方向にセンタリングを行う

    ''' <summary>
    ''' Alignment and text-position arguments for PrintBarcode, so barcodes are centred and printed
    ''' without a human-readable line.
    ''' </summary>
    Private Const PTR_BC_CENTER As Integer = -2
    Private Const PTR_BC_TEXT_NONE As Integer = -11

    'POS for .NET v1.10 Supplement Exceptions
    Private Const PTR_SUE_COVER_OPEN As Integer = 11
    Private Const PTR_SUE_COVER_OK As Integer = 12
    Private Const PTR_SUE_REC_EMPTY As Integer = 24
    Private Const PTR_SUE_REC_NEAREMPTY As Integer = 25
    Private Const PTR_SUE_REC_PAPEROK As Integer = 26

    ''' <summary>
    ''' Escape sequences embedded in PrintNormal data. The mapper in PrintText swaps tags such as
    ''' {LF} or {CUT} for these. CMD_LINEFEED and CMD_FEED0 hold the same sequence.
    ''' </summary>
    Private Const CMD_LINEFEED As String = vbEsc & "|lF"
    Private Const CMD_FEEDPARTIALCUT As String = vbEsc & "|90fP"
    Private Const CMD_FEED0 As String = vbEsc & "|lF"
    Private Const CMD_FEED1 As String = vbEsc & "|1lF"

    ''' <summary>
    ''' Character size sequences. The empty tag "{}" selects CMD_CHAR_1X, which ends any enlarged
    ''' text started by {V2}, {H2} or {VH2}.
    ''' </summary>
    Private Const CMD_CHAR_1X As String = vbEsc & "|1C"
    Private Const CMD_CHAR_H2X As String = vbEsc & "|2C"
    Private Const CMD_CHAR_V2X As String = vbEsc & "|3C"
    Private Const CMD_CHAR_VH2X As String = vbEsc & "|4C"

    Private Const CMD_BCD_SELECT As String = ChrW(29)
    Private Const CMD_BCD_PRINT As String = vbEsc & "|Z1543"


    ''' <summary>
    ''' Symbology values passed to PrintBarcode, chosen in PrintText from the prefix of the barcode
    ''' tag.
    ''' </summary>
    Private Const PTR_BCS_JAN8 As Integer = 103
    Private Const PTR_BCS_JAN13 As Integer = 104
    Private Const PTR_BCS_ITF As Integer = 106
    Private Const PTR_BCS_Codabar As Integer = 107
    Private Const PTR_BCS_Code39 As Integer = 108
    Private Const PTR_BCS_QRCODE As Integer = 204

    Private Const SEPARATOR As String = vbTab

    ''' <summary>
    ''' Level passed to CheckHealth.
    ''' </summary>
    Private Const OPOS_CH_INTERNAL As Integer = 1

    Private Const OPOS_CH_EXTERNAL As Integer = 2

    Private Const OPOS_CH_INTERACTIVE As Integer = 3

    ''' <summary>
    ''' When a result code equals this, the detail is in ResultCodeExtended, which GetErrorCode and
    ''' CheckHealth then read instead.
    ''' </summary>
    Private Const OPOS_E_EXTENDED As Integer = 114

    Private Const OPOS_EPTR_COVER_OPEN As Integer = 201
    ''' <summary>
    ''' Extended code that CheckHealth treats as paper end.
    ''' </summary>
    Private Const OPOS_EPTR_REC_EMPTY As Integer = 203

#End Region

#Region "プロパティ"
    ''' <summary>
    ''' True once Open has succeeded. CheckInit uses it to skip reopening, and Release closes the
    ''' device only when it is set. Claimed is read from the control itself.
    ''' </summary>
    Private _Open As Boolean
    Private _DeviceName As String
    ''' <summary>
    ''' Paper-end state cached by the last CheckHealth call. The PaperEnd property compares it
    ''' before and after a check.
    ''' </summary>
    Private _PaperEnd As Boolean

    ''' <summary>
    ''' Declared WithEvents so the StatusUpdateEvent handler below is bound. GetControl also exposes
    ''' it as a Control.
    ''' </summary>
    Private WithEvents _Prn As New IMUPrinterContainer

    ''' <summary>
    ''' When True, the next segment printed by PrintReceipt(String) is preceded by the logo.
    ''' PrintText sets it when output contains "|sP", and PrintReceipt clears it after printing the
    ''' logo.
    ''' </summary>
    Private _LogoPrint As Boolean = True
#End Region

#Region "初期化"
    ''' <summary>
    ''' Reads comma-separated key=value pairs from the settings. For example, "paper=58,name=X"
    ''' gives _Paper80=False and _DeviceName="X". Keys are trimmed and lower-cased, but the paper
    ''' value is compared exactly, so " 58" keeps the 80 mm default. A "paper" or "name" entry
    ''' without "=" throws on v(1); that error is logged and the loop moves on to the next entry.
    ''' </summary>
    Sub New()
        MyBase.New()

        _DeviceName = DEVICE_NAME
        _Paper80 = True
        _LogoPrint = True
        If My.Settings.ReceiptPrinterParams <> "" Then
            For Each param As String In My.Settings.ReceiptPrinterParams.Split(",")
                Try
                    Dim v() As String = param.Split("=")
                    Select Case v(0).Trim.ToLower
                        Case "paper"
                            If v(1) = "58" Then
                                _Paper80 = False
                            ElseIf v(1) = "80" Then
                                _Paper80 = True
                            End If
                        Case "name"
                            _DeviceName = v(1).Trim
                    End Select
                Catch err As Exception
                    Logger.WriteTrace(TAG, err.ToString)
                End Try
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Releases first so that CheckInit runs the full open, claim and enable sequence again on a
    ''' fresh session.
    ''' </summary>
    Public Overrides Sub InitMachine()

        Release()
        CheckInit()

    End Sub

    Public Overrides Sub TerminateLibrary()

        Release()


    End Sub

    ''' <summary>
    ''' Does nothing while the control reports Claimed. Otherwise it opens the device if needed,
    ''' claims it, enables it and sets the print properties. Each failing step raises PrintError and
    ''' returns at the step it reached. Because _Open stays True after a successful Open, the next
    ''' call retries from the claim onward.
    ''' </summary>
    Public Sub CheckInit()

        If _Prn.Claimed = False Then
            Dim ret As Integer
            If _Open = False Then
                ret = _Prn.Open(_DeviceName)
                Logger.WriteTrace(TAG, "Open({0})={1}", _DeviceName, ret)
                If ret <> OposResult.OPOS_SUCCESS Then
                    Logger.Write(TAG, "Open Error ({0},{1})", ret, _Prn.ResultCodeExtended)
                    RaisePrintError(Me, New PrintErrorEventArgs() With {
                                 .ErrorCode = GetErrorCode(ret, _Prn.ResultCodeExtended)}
                             )
                    Exit Sub
                End If
                _Open = True
            End If

            ' Claim timeout of 1000 passed to ClaimDevice.
            ret = _Prn.ClaimDevice(1000)
            Logger.WriteTrace(TAG, "Claim(1000)={0}", ret)
            If ret <> OposResult.OPOS_SUCCESS Then
                Logger.Write(TAG, "Claim Error ({0},{1})", ret, _Prn.ResultCodeExtended)
                RaisePrintError(Me, New PrintErrorEventArgs() With {
                             .ErrorCode = GetErrorCode(ret, _Prn.ResultCodeExtended)}
                             )
                Exit Sub
            End If

            ' Enabling is a property set, so success is read from ResultCode rather than from a
            ' return value.
            _Prn.DeviceEnabled = True
            If _Prn.ResultCode <> OposResult.OPOS_SUCCESS Then
                Logger.Write(TAG, "Enable Error ({0},{1})", _Prn.ResultCode, _Prn.ResultCodeExtended)
                RaisePrintError(Me, New PrintErrorEventArgs() With {
                             .ErrorCode = GetErrorCode(_Prn.ResultCode, _Prn.ResultCodeExtended)}
                             )
                Exit Sub
            End If

            _Prn.RecLetterQuality = True

            _Prn.CharacterSet = OPOS_CH_INTERNAL
            _Prn.CharacterSet = 932
            'Field用の印刷を行うと、Windows7以上のOSがの場合、OPOSプロパティに以下の値が入る
            'CapRecEmptySensor=False
            'CapRecNearEndSensor=False
            Logger.WriteTrace(TAG, "CapRecEmptySensor={0}, CapRecNearEndSensor={1}",
                            _Prn.CapRecEmptySensor, _Prn.CapRecNearEndSensor)
        End If
    End Sub

    ''' <summary>
    ''' Disables, releases and closes only if the device was opened. _Open is cleared first, so a
    ''' later CheckInit reopens the device even if Close throws.
    ''' </summary>
    Public Sub Release()

        If _Open Then
            _Open = False
            If _Prn.Claimed Then
                _Prn.DeviceEnabled = False
                _Prn.ReleaseDevice()

            End If
            _Prn.Close()


        End If

        End Sub

    Public Overrides Function GetControl() As Control
        Return _Prn
    End Function

    ''' <summary>
    ''' Main print pipeline. It normalises the text, maps tags through TranslateCommands, then
    ''' prints the tab-separated segments in order. It returns the OPOS result of the last segment
    ''' processed, stopping at the first one that fails.
    ''' </summary>
    Public Overrides Function PrintText(data As String) As Integer
        ' Repeats until no pair is left, because Replace does not revisit overlaps. "{LF}{LF}{LF}"
        ' becomes "{LF} {LF}{LF}" after the first pass and "{LF} {LF} {LF}" after the second, so
        ' every line between feeds carries a space.
        While (data.Contains("{LF}{LF}"))
            data = data.Replace("{LF}{LF}", "{LF} {LF}")
        End While


        ' A space followed by a backslash becomes a full-width yen sign. Any remaining backslashes
        ' become "¥" at PrintNormal.
        data = data.Replace(" \", "￥")
        Logger.WriteTrace(TAG, "PrintText={0}", data)

        CheckInit()

        ' The mapper receives tag names such as "LF" or "QR:abc" and returns their replacement.
        ' Unknown tags become empty text. Barcode, line-spacing and bitmap tags are wrapped in
        ' tabs so the split below isolates each one as its own segment; for example,
        ' "Total{LF}{QR:abc}" yields "Total", the line feed sequence, a tab, "BC:QR:abc" and a
        ' tab.
        data = TranslateCommands(data,
         Function(vp)
             Select Case vp
                 Case "LF" : Return CMD_LINEFEED
                 Case "V2" : Return CMD_CHAR_V2X
                 Case "H2" : Return CMD_CHAR_H2X
                 Case "VH2" : Return CMD_CHAR_VH2X
                 Case "" : Return CMD_CHAR_1X
                 Case "CUT" : Return CMD_FEEDPARTIALCUT
                 ' FEED tags are preceded by a space before the feed sequence.
                 Case "FEED0" : Return " " & CMD_FEED0
                 Case "FEED1" : Return " " & CMD_FEED1
                 Case Else
                     If vp.StartsWith("JAN:") OrElse
                             vp.StartsWith("CODE39:") OrElse
                             vp.StartsWith("NW7:") OrElse
                             vp.StartsWith("ITF:") OrElse
                             vp.StartsWith("QR:") Then
                         ' For example, "JAN:12345678" becomes a tab, "BC:JAN:12345678" and a tab,
                         ' which the loop below dispatches to PrintBarcode.
                         Return vbTab + "BC:" + vp + vbTab
                     ElseIf vp.StartsWith("LINESPACING:") Then
                         ' For example, "LINESPACING:30" becomes "LS:LINESPACING:30", so the value
                         ' is the third colon-separated field.
                         Return vbTab + "LS:" + vp + vbTab

                     ElseIf vp.StartsWith("BMP:") Then
                         Return vbTab + vp + vbTab
                     Else
                         Return ""
                     End If
             End Select
         End Function)

        ' The check runs on the translated text. Setting the flag makes PrintReceipt(String) print
        ' the logo before its next segment, including the first segment of a later call.
        If data.IndexOf("|sP") >= 0 Then
            _LogoPrint = True
        End If

        ' If no segment is produced, ret keeps its initial 0, which is OPOS_SUCCESS. Line-spacing
        ' segments and unrecognised barcode types leave ret at the value from the previous
        ' segment.
        Dim ret As Integer

        ' The print loop runs inside the scope returned by EnsureDefaultCulture, and that scope is
        ' disposed when the Return leaves it.
        Using WindowController.EnsureDefaultCulture()
            ' RemoveEmptyEntries stops adjacent tabs, such as two markers in a row, from producing
            ' empty PrintNormal calls.
            For Each s As String In data.Split(New String() {vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If s.StartsWith("BC:") Then

                    ' Splitting on ":" keeps only v(2), so raw colons in barcode data would cut it
                    ' short. PrintReceipt encodes them as "&#x3a;" and the next line decodes them.
                    ' Example: "BC:QR:abc" gives {"BC","QR","abc"}.
                    Dim v() As String = s.Split(":")

                    ' A code of 0 means the type was not matched, and no barcode is printed for
                    ' the segment.
                    Dim code As Integer = 0
                    Dim data1 As String = v(2)
                    data1 = data1.Replace("&#x3a;", ":")
                    ' Default barcode size. QR overrides the height to 200.
                    Dim width As Integer = 200
                    Dim height As Integer = 120

                    If v(1) = "JAN" Then
                        ' Data exactly 8 characters long selects JAN8. Any other length is sent as
                        ' JAN13.
                        If data1.Length = 8 Then
                            code = PTR_BCS_JAN8
                        Else
                            code = PTR_BCS_JAN13
                        End If
                    ElseIf v(1) = "CODE39" Then
                        code = PTR_BCS_Code39
                    ElseIf v(1) = "CODE39" Then
                        code = PTR_BCS_Code39
                        data1 = "*" + data1 + "*"
                    ElseIf v(1) = "NW7" Then
                        code = PTR_BCS_Codabar
                        ' Wraps the data in "A" start and stop characters, so "123" is sent as
                        ' "A123A".
                        data1 = "A" + data1 + "A"
                    ElseIf v(1) = "ITF" Then
                        code = PTR_BCS_ITF
                        data1 = data1
                    ElseIf v(1) = "QR" Then
                        code = PTR_BCS_QRCODE
                        height = 200
                    End If
                    If code <> 0 Then
                        ' A barcode failure is only logged here, but the check after the If block
                        ' still ends the loop on it.
                        ret = _Prn.PrintBarcode(PTR_S_RECEIPT, data1, code,
                                                    height, width, PTR_BC_CENTER, PTR_BC_TEXT_NONE)
                        Logger.WriteTrace(TAG, "PrintBarcode(code={0},type={1})={2},{3}",
                                        data1, code, _Prn.ResultCode, _Prn.ResultCodeExtended)
                    End If
                ElseIf s.StartsWith("LS:") Then
                    Dim v() As String = s.Split(":")
                    ' CInt throws on non-numeric text. Under PrintReceipt(String) that exception
                    ' is caught and logged; other callers receive it.
                    _Prn.RecLineSpacing = CInt(v(2))
                ElseIf s.StartsWith("BMP:") Then
                    Dim v() As String = s.Split(":")
                    ' A relative path is resolved against the current directory by PrintBitmap's
                    ' GetFullPath call.
                    Dim file As String = v(2)
                    ret = PrintBitmap(file)
                    If ret <> OposResult.OPOS_SUCCESS Then
                        RaisePrintError(Me, New PrintErrorEventArgs() With {
                                     .ErrorCode = GetErrorCode(ret, _Prn.ResultCodeExtended)}
                                     )
                    End If
                Else
                    ret = _Prn.PrintNormal(PTR_S_RECEIPT, s.Replace("\", "¥"))
                    Logger.WriteTrace(TAG, "PrintNormal={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
                    If ret <> OposResult.OPOS_SUCCESS Then
                        RaisePrintError(Me, New PrintErrorEventArgs() With {
                                     .ErrorCode = GetErrorCode(ret, _Prn.ResultCodeExtended)}
                                     )
                    End If
                End If
                ' Stops at the first failing segment, so the returned ret is that failure and
                ' later segments are not printed.
                If ret <> OposResult.OPOS_SUCCESS Then
                    Exit For
                End If
            Next
            Return ret
        End Using
    End Function

    ''' <summary>
    ''' Prints the image at its own size, centred on the receipt station, and returns the OPOS
    ''' result. PrintText raises an error on failure, while PrintLogo ignores the result.
    ''' </summary>
    Public Overrides Function PrintBitmap(file As String) As Integer

        CheckInit()

        Dim ret As Integer = _Prn.PrintBitmap(PTR_S_RECEIPT, Path.GetFullPath(file), PTR_BM_ASIS, PTR_BM_CENTER)
        Logger.WriteTrace(TAG, "PrintBitmap({0})={1},{2}", file, _Prn.ResultCode, _Prn.ResultCodeExtended)

        Return ret

    End Function

    ''' <summary>
    ''' Accepts two input forms. Text starting with "@" becomes a QR tag. Anything else is decoded
    ''' as Base64 Shift_JIS, and if decoding throws, the raw text plus CRLF is printed instead. An
    ''' empty string throws on Substring, and that exception, like every other one here, is only
    ''' logged.
    ''' </summary>
    Public Overrides Sub PrintReceipt(str As String)
        Try
            Dim s As String = ""

            If str.Substring(0, 1) = "@" Then
                str = str.Substring(1)
                ' Colons are escaped so that PrintText's split on ":" keeps the whole payload. For
                ' example, "@a:b" becomes "{QR:a&#x3a;b}", which is decoded back to "a:b" before
                ' printing.
                str = str.Replace(":", "&#x3a;")
                s = "{QR:" & str & "}"
            Else
                Logger.WriteTrace("IMUPrinter", "BASE64[{0}]", str)
                Try
                    s = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(Convert.FromBase64String(str))
                Catch ex As Exception
                    s = str & vbCrLf
                End Try

            End If

            Dim pattern As String = vbEsc & "|sP"
            Dim separators() As String = {s}
            If s.Contains(pattern) Then
                ' The capture group makes Regex.Split keep each separator, so parts alternate text
                ' and separator. "A", then the separator, then "B" yields the items "A" plus its
                ' separator, and "B". Items that are empty or only CR or CRLF are dropped.
                pattern = "(" + Regex.Escape(pattern) + ")"
                Dim parts As String() = Regex.Split(s, pattern)

                Dim listString As List(Of String) = New List(Of String)

                For i As Integer = 0 To parts.Length - 1 Step 2
                    Dim item As String = parts(i)
                    If (i + 1 < parts.Length) Then
                        item += parts(i + 1)
                    End If
                    If item <> "" AndAlso item <> vbCr AndAlso item <> vbCrLf Then
                        Logger.WriteTrace("aaaa", item)
                        listString.Add(item)
                    End If
                Next i
                separators = listString.ToArray()
            End If
            ' Each segment ending in the separator sets _LogoPrint again inside PrintText, so the
            ' logo appears once at the top of every following segment.
            For Each t As String In separators
                If _LogoPrint Then
                    PrintLogo()
                    _LogoPrint = False
                End If
                PrintText(t)
            Next
        Catch ex As Exception
            Logger.WriteTrace("ERR", "PrintReceipt:{0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the logo, then the formatted receipt, then passes a paper-end check to
    ''' CheckHealthAndRaiseError. The other receipt methods below that use PrintLogo and
    ''' CheckHealthAndRaiseError follow the same order.
    ''' </summary>
    Public Overrides Sub PrintReceipt(ri As SELNOTIA.PMHost.RoomInfo, td As TransactionData)
        PrintLogo()
        PrintText(Format(ri, td))
        CheckHealthAndRaiseError()
    End Sub

    ''' <summary>
    ''' Prints a logo at the start and again after each entry that contains a cut. Before the last
    ''' {CUT} in such an entry it inserts a double-height reprint marker, so "…{CUT}" becomes
    ''' "…{V2}（再印字）{}{CUT}", and "{}" restores normal size before the cut.
    ''' </summary>
    Public Overrides Sub PrintReReceipt(list As List(Of String))
        Dim cutting As Boolean = False
        PrintLogo()

        For Each s As String In list

            If cutting Then
                PrintLogo()

                cutting = False
            End If

            If s.IndexOf("{CUT}") >= 0 Then
                s = s.Insert(s.LastIndexOf("{CUT}"), "{V2}（再印字）{}")
                cutting = True
            End If

            PrintText(s)

        Next
    End Sub

    Public Overrides Sub PrintRyoshusho(ri As SELNOTIA.PMHost.RoomInfo, td As TransactionData, ryi As SELNOTIA.PMHost.RyoshushoInfo)
        PrintLogo()
        PrintText(FormatRyoshusho(ri, td, ryi))
        CheckHealthAndRaiseError()
    End Sub

    Public Overrides Sub PrintEmoneyAndQRInfo(ri As SELNOTIA.PMHost.RoomInfo, td As TransactionData)
        PrintLogo()
        PrintText(FormatEmoneyAndQRInfo(ri, td))
        CheckHealthAndRaiseError()
    End Sub

    Public Overrides Sub PrintEmoneyReprint(ct As CreditTransactionData)
        PrintLogo()
        PrintText(FormatEmoneyReprint(ct))
        CheckHealthAndRaiseError()
    End Sub

    Public Overrides Sub PrintSummaryReceipt(sum As SELNOTIA.PMHost.RoomInfo, list() As SELNOTIA.PMHost.RoomInfo, td As TransactionData)

        PrintLogo()
        PrintText(FormatSummaryReceipt(sum, list, td))
        CheckHealthAndRaiseError()
    End Sub


    ''' <summary>
    ''' When a signature is required, a signature copy with its own logo is printed first. The
    ''' health check runs only once, after the second copy.
    ''' </summary>
    Public Overrides Sub PrintCreditReceipt(ctd As CreditTransactionData)

        If ctd.SignRequired = True Then
            PrintLogo()
            PrintText(FormatCredit(ctd, True))

        End If

        PrintLogo()
        PrintText(FormatCredit(ctd, False))
        CheckHealthAndRaiseError()
    End Sub
    ''' <summary>
    ''' Reports go straight to PrintText, with no logo and no paper-end check.
    ''' </summary>
    Public Overrides Sub PrintMoneyReport()

        PrintText(FormatMoneyReport())

    End Sub

    Public Overrides Sub PrintDepositAndWithdrawReport(deposit As Boolean, fixDifference As Boolean,
                                            cnt1 As Integer, cnt5 As Integer,
                                            cnt10 As Integer, cnt50 As Integer,
                                            cnt100 As Integer, cnt500 As Integer,
                                            cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)

        PrintText(FormatDepositReport(deposit, fixDifference, cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000))

    End Sub

    Public Overrides Sub PrintCollectReport(cnt1 As Integer, cnt5 As Integer,
                               cnt10 As Integer, cnt50 As Integer,
                               cnt100 As Integer, cnt500 As Integer,
                               cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer,
                               req1 As Integer, req5 As Integer,
                               req10 As Integer, req50 As Integer,
                               req100 As Integer, req500 As Integer,
                               req1000 As Integer, req2000 As Integer, req5000 As Integer, req10000 As Integer)

        PrintText(FormatCollectReport(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000,
                                      req1, req5, req10, req50, req100, req500, req1000, req2000, req5000, req10000))

    End Sub

    Public Overrides Sub PrintSalesReport(report As DataManager.SalesReportData)

        PrintText(FormatSalesReport(report))

    End Sub

    Public Overrides Sub PrintCheckinReceipt(cr As SELNOTIA.PMHost.CheckinResult)

        PrintText(FormatCheckinReceipt(cr))
        CheckHealthAndRaiseError()

    End Sub

    Public Overrides Sub PrintClosingReport(srd As DataManager.SalesReportData, dci As SELNOTIA.PMHost.DailyClosingInfo)

        PrintText(FormatClosingReport(srd, dci))

    End Sub


    Public Overrides Sub CATPrintSalesReport(report() As DataManager.CATSalesReportData, Optional reprint As Boolean = False)

        PrintText(CATFormatSalesReport(report, reprint))

    End Sub

    Public Overrides Sub CATPrintReadValue(td As SELNOTIA.TransactionData)

        PrintText(CATFormatReadValue(td))

        CheckHealthAndRaiseError()

    End Sub

    Public Overrides Sub CATPrintError(td As SELNOTIA.TransactionData)

        PrintText(CATFormatError(td))

    End Sub

    Public Overrides Sub PrintGateHostTicket(list As IEnumerable(Of PMHost.RoomInfo))

        ' Each ticket gets its own logo and its own health check.
        For Each ri As PMHost.RoomInfo In list
            PrintLogo()
            PrintText(FormatGateHostTicket(ri))
            CheckHealthAndRaiseError()
        Next
    End Sub

    Public Overrides Sub PrintMoneyCollectAfterNearEndMessage(msg As String)

        PrintText(FormatMoneyCollectAfterNearEndMessage(msg))

    End Sub

    Private Sub _Prn_StatusUpdateEvent(sender As Object, e As AxOposPOSPrinter_CCO._IOPOSPOSPrinterEvents_StatusUpdateEventEvent) Handles _Prn.StatusUpdateEvent

        ' Logs every status update value the control reports.
        Logger.WriteTrace(TAG, "StatusUpdateEvent {0}", e.data)
        Dim reagain As Boolean = False
        Select Case (e.data) 'Determine if hardware errors've been raised.
            Case PTR_SUE_COVER_OK
                'Exit state
            Case PTR_SUE_REC_EMPTY
                'Exit State
        End Select
        If reagain Then
            WindowController.GetInstance().NotifyAction("MainCheck")
        End If
    End Sub

    ''' <summary>
    ''' Reading this property opens the device if needed and runs CheckHealth. If the value changed
    ''' since the previous check, for example from False to True, it sends the "MainCheck" action.
    ''' </summary>
    Public Overrides ReadOnly Property PaperEnd As Boolean
        Get
            CheckInit()

            Dim p_paperend As Boolean = _PaperEnd

            CheckHealth()

            If p_paperend <> _PaperEnd Then
                WindowController.GetInstance().NotifyAction("MainCheck")
            End If
            Return _PaperEnd
        End Get
    End Property


    ''' <summary>
    ''' Reads the control's property directly, without calling CheckInit first.
    ''' </summary>
    Public Overrides ReadOnly Property PaperNearEnd As Boolean
        Get
            Return _Prn.PaperNearEnd
        End Get
    End Property

    ''' <summary>
    ''' Builds a three-digit code and maps it through ErrorCodeManager. For example, result 114 with
    ''' extended 203 gives "203", and result 106 gives "106". A code below 100 is padded, so 7 gives
    ''' "007".
    ''' </summary>
    Private Function GetErrorCode(code As Integer, excode As Integer) As String
        Dim errorCode As String
        If code = OPOS_E_EXTENDED Then
            errorCode = excode.ToString("D3")
        Else
            errorCode = code.ToString("D3")
        End If
        Return ErrorCodeManager.GetPrinterErrorCode(errorCode)
    End Function

    ''' <summary>
    ''' Nothing is printed when no logo file is set, and the PrintBitmap result is ignored.
    ''' </summary>
    Public Sub PrintLogo()
        If _LogoFile IsNot Nothing Then
            PrintBitmap(_LogoFile)
        End If
    End Sub


    ''' <summary>
    ''' Does not call CheckInit. _PaperEnd becomes True only for an extended result with the
    ''' receipt-empty code; any other failure leaves it False.
    ''' </summary>
    Public Sub CheckHealth()

        Dim ret As Integer = _Prn.CheckHealth(OPOS_CH_INTERNAL)
        Dim resultcode As Integer = _Prn.ResultCode
        Dim resultCodeExtended As Integer = _Prn.ResultCodeExtended
        Logger.WriteTrace(TAG, "CheckHealth={0}(ResultCode={1},ResultCodeExtended={2})", ret, resultcode, resultCodeExtended)

        _PaperEnd = (resultcode = OPOS_E_EXTENDED AndAlso resultCodeExtended = OPOS_EPTR_REC_EMPTY)
    End Sub

    ''' <summary>
    ''' Passes the check to Util.ExeTimer with a value of 500 instead of running it inline.
    ''' </summary>
    Public Sub CheckHealthAndRaiseError()
        Util.ExeTimer(500,
              Sub()

                  Logger.WriteTrace(TAG, "CheckHealthAndRaiseError")
                  CheckHealth()
                  If _PaperEnd Then
                      Logger.WriteTrace(TAG, "RaisePrintError PaperEnd")
                      RaisePrintError(Me,
                          New PrintErrorEventArgs() With {
                             .ErrorCode = GetErrorCode(_Prn.ResultCode, _Prn.ResultCodeExtended)}
                             )
                  End If
              End Sub)
    End Sub


    ''' <summary>
    ''' Logs a plain-text copy in which LF tags become CRLF and every other tag disappears. It then
    ''' prints the original text with the logo, without a health check. The two incomplete-receipt
    ''' methods below follow the same pattern.
    ''' </summary>
    Public Overrides Sub PrintErrorReceipt(td As TransactionData)
        Dim ErrorReceiptStr As String
        ErrorReceiptStr = ErrorReceipt(td)
        Logger.WriteTrace("SELNOTIA", "PrintErrorReceipt " & TranslateCommands(ErrorReceiptStr,
                             Function(fv)
                                 If fv.StartsWith("LF") Then
                                     Return vbCrLf
                                 Else
                                     Return ""
                                 End If
                             End Function))
        PrintLogo()
        PrintText(ErrorReceiptStr)
    End Sub

    Public Overrides Sub PrintProcessingIncompleteReceipt(ct As CreditTransactionData, pm As PaymentMethod)
        Dim incompleteReceiptStr As String
        incompleteReceiptStr = ProcessingIncompleteReceipt(ct, pm)
        Logger.WriteTrace("SELNOTIA", "PrintProcessingIncompleteReceipt " & TranslateCommands(incompleteReceiptStr,
                             Function(fv)
                                 If fv.StartsWith("LF") Then
                                     Return vbCrLf
                                 Else
                                     Return ""
                                 End If
                             End Function))
        PrintLogo()
        PrintText(incompleteReceiptStr)
    End Sub

    Public Overrides Sub PrintSettlementIncompleteReceipt(td As TransactionData, pm As PaymentMethod)
        Dim incompleteReceiptStr As String
        incompleteReceiptStr = SettlementIncompleteReceipt(td, pm)
        Logger.WriteTrace("SELNOTIA", "PrintSettlementIncompleteReceipt " & TranslateCommands(incompleteReceiptStr,
                             Function(fv)
                                 If fv.StartsWith("LF") Then
                                     Return vbCrLf
                                 Else
                                     Return ""
                                 End If
                             End Function))
        PrintLogo()
        PrintText(incompleteReceiptStr)
    End Sub
End Class
