' Drives an OPOS receipt printer and is compiled only when the OPOS symbol is defined. The
' constructor reads paper width and device name from settings. CheckInit opens, claims and enables
' the device lazily before printing. PrintText turns tagged text from the base-class Format
' helpers into escape sequences and sends plain segments to PrintNormal and barcode segments to
' PrintBarcode. Each public Print method builds its text with one of those helpers, some print the
' logo bitmap first, and all pass through PrintText.
#If OPOS Then
Imports XKControl

Public Class EpsonPrinter
  Inherits ReceiptPrinter

  'PtrS
  Private Const PTR_S_RECEIPT = 2

  'PTR_BM
  Private Const PTR_BM_ASIS = -11
  Private Const PTR_BM_CENTER = -2
  Private Const PTR_BC_CENTER = -2
  Private Const PTR_BC_TEXT_NONE = -11

  ''' <summary>
  ''' OPOS escape sequences for line feed, the CUT command, and normal, double-width, double-height
  ''' and double-size characters.
  ''' </summary>
  Private Const CMD_LINEFEED As String = vbEsc + "|lF"
  Private Const CMD_FEEDPARTIALCUT As String = vbEsc + "|90fP"
  Private Const CMD_CHAR_1X As String = vbEsc + "|1C"
  Private Const CMD_CHAR_H2X As String = vbEsc + "|2C"
  Private Const CMD_CHAR_V2X As String = vbEsc + "|3C"
  Private Const CMD_CHAR_VH2X As String = vbEsc + "|4C"

  Private Const PTR_BCS_JAN8 = 103
  Private Const PTR_BCS_JAN13 = 104
  Private Const PTR_BCS_Code39 = 108

  Private Const SEPARATOR As String = vbTab

  Private Const DEVICE_NAME As String = "Receipt"

  Private _DeviceName As String
  ''' <summary>
  ''' OPOS control shared by every print call; no method here closes it once it is claimed.
  ''' </summary>
  Private _Prn As New OposPrinterContainer

  Public Sub New()
    _DeviceName = DEVICE_NAME
    'レシート幅
    _Paper80 = True
    ' Settings hold comma-separated key=value pairs, e.g. "paper=58,name=Receipt2". Keys are
    ' trimmed and lowercased, paper accepts exactly 58 or 80, and unknown keys are ignored.
    If My.Settings.ReceiptPrinterParams <> "" Then
      Dim params As String() = My.Settings.ReceiptPrinterParams.Split(","c)
      For Each p As String In params
        Try
          ' An entry without '=' throws on a(1) only for the paper and name keys; the exception is
          ' logged and later entries are still read.
          Dim a As String() = p.Split("="c)
          Dim key As String = a(0).Trim.ToLower
          Select Case key
            Case "paper"
              If a(1) = "58" Then
                _Paper80 = False
              ElseIf a(1) = "80" Then
                _Paper80 = True
              End If
            Case "name"
              _DeviceName = a(1).Trim
          End Select
        Catch ex As Exception
          Logger.Write("Printer", ex.ToString)
        End Try
      Next
    End If
  End Sub

  Private Sub CheckInit()
    ' Skipped once the device is claimed, so only a print with no claim pays the open cost.
    If Not _Prn.Claimed Then
      Dim rc = _Prn.Open(_DeviceName)
      Logger.WriteTrace("Printer", "Open = ({0},{1})", rc, _Prn.ResultCodeExtended)
      rc = _Prn.ClaimDevice(1000)
      Logger.WriteTrace("Printer", "ClaimDevice = ({0},{1})", rc, _Prn.ResultCodeExtended)
      _Prn.DeviceEnabled = True
      ' If the claim did not hold, the device is closed and opened, claimed and enabled once more;
      ' a second failure is only logged.
      If Not _Prn.Claimed Then
        _Prn.Close()
        rc = _Prn.Open(_DeviceName)
        Logger.WriteTrace("Printer", "Open* = ({0},{1})", rc, _Prn.ResultCodeExtended)
        rc = _Prn.ClaimDevice(1000)
        Logger.WriteTrace("Printer", "ClaimDevice* = ({0},{1})", rc, _Prn.ResultCodeExtended)
        _Prn.DeviceEnabled = True
      End If
      _Prn.RecLetterQuality = True
    End If
  End Sub

  Public Overrides Function PrintText(data As String) As Integer
    CheckInit()

    ' Maps each command token to its escape sequence. An empty token returns to normal-size
    ' characters, and unknown tokens vanish. Barcode tokens are wrapped in tabs so the split below
    ' isolates them: JAN:4901234567894 becomes tab, BC:JAN:4901234567894, tab.
    data = TranslateCommands(data, Function(x) As String
                                   Select Case x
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
                                       If x.StartsWith("JAN:") Then
                                         Return vbTab + "BC:" + x + vbTab
                                       ElseIf x.StartsWith("CODE39:") Then
                                         Return vbTab + "BC:" + x + vbTab
                                       Else
                                         Return ""
                                       End If
                                   End Select
                                 End Function)

    Using wc = WindowController.EnsureDefaultCulture()
      Dim rcx As Integer
      Dim rc As Integer
      ' Empty segments are dropped, and any tab already in the text also splits it.
      For Each s As String In data.Split({vbTab}, StringSplitOptions.RemoveEmptyEntries)
        If s.StartsWith("BC:") Then
          ' For BC:JAN:digits, p(1) is the symbology and p(2) the data; anything after a further
          ' colon is not printed.
          Dim p As String() = s.Split(":"c)
          Dim barScheme As Integer = 0
          Dim data2 As String = p(2)
          ' JAN data always goes out as JAN-13; any name other than JAN or CODE39 leaves the
          ' scheme 0 and prints nothing.
          If p(1) = "JAN" Then
            'バーコード処理
            barScheme = PTR_BCS_JAN13
          ElseIf p(1) = "CODE39" Then
            barScheme = PTR_BCS_Code39
          End If
          If barScheme <> 0 Then
            rc = _Prn.PrintBarcode(PTR_S_RECEIPT, data2, barScheme,
                                                  120,
                                                  200,
                                                  PTR_BM_CENTER,
                                                  PTR_BC_TEXT_NONE)
            Logger.WriteTrace("Printer", "PrintBarcode={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
          End If
        Else
          rc = _Prn.PrintNormal(PTR_S_RECEIPT, s)
          Logger.WriteTrace("Printer", "PrintNormal={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
          ' Only the first failing PrintNormal's ResultCode is kept. A failed barcode stops the
          ' loop but leaves rcx at 0, so it raises no PrintError and shows only in the return
          ' value.
          If rc Then
            If rcx = 0 Then
              rcx = _Prn.ResultCode
              Dim rcxe = _Prn.ResultCodeExtended
            End If
          End If
        End If
        If rc Then Exit For
      Next
      ' The description shows the code in decimal and as eight hex digits, e.g. 114 becomes
      ' 114/00000072.
      If rcx <> 0 Then
        RaisePrintError(Me, New PrintErrorEventArgs With {.ErrorCode = GENERR_UNKNOWN,
                                                           .ErrorDescription = rcx.ToString + "/" + rcx.ToString("x8")})
      End If
      ' Returns the last call's result: 0 when every segment printed or there were none.
      Return rc
    End Using
  End Function

  Overrides Function PrintBitmap(file As String) As Integer
    CheckInit()
    ' The path is made absolute for the driver; the bitmap keeps its own width and is centred.
    Dim rc = _Prn.PrintBitmap(PTR_S_RECEIPT, IO.Path.GetFullPath(file), PTR_BM_ASIS, PTR_BM_CENTER)
    Logger.WriteTrace("Printer", "PrintBitmap={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
    Return rc
  End Function

  Public Overrides Function GetControl() As Control
    Return _Prn
  End Function

  Public Overrides Sub PrintReceipt(str As String)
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
    ' A receipt needing a signature prints twice, first the copy formatted with True, then the
    ' False one, which always prints.
    If ctd.SignRequired Then
      PrintText(FormatCredit(ctd, True))
    End If
    PrintText(FormatCredit(ctd, False))
  End Sub

  Public Overrides Sub PrintMoneyReport()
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

  Public Overrides Sub CATPrintReadValue(td As TransactionData)
    PrintText(CATFormatReadValue(td))
  End Sub

  Public Overrides Sub CATPrintError(td As TransactionData)
    PrintText(CATFormatError(td))
  End Sub

End Class
#End If
