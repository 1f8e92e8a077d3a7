Imports System.IO
Public Class TecPrinter

    Inherits ReceiptPrinter

    ''' <summary>
    ''' Default OPOS logical device name; a name= entry in ReceiptPrinterParams replaces it in
    ''' _DeviceName.
    ''' </summary>
    Const DEVICE_NAME As String = "TRST57U"

    Const PTR_S_RECEIPT As Integer = 2 ' レシートステーション

    Const PTR_BM_ASIS As Integer = -11
    Const PTR_BM_CENTER As Integer = -2

    Const PTR_BC_CENTER As Integer = -2
    Const PTR_BC_TEXT_NONE As Integer = -11

    Const PTR_BCS_JAN8 As Integer = 103
    Const PTR_BCS_JAN13 As Integer = 104
    Const PTR_BCS_Code39 As Integer = 108

    Const PTR_SUE_COVER_OPEN As Integer = 11 'プリンターカバー開
    Const PTR_SUE_COVER_OK As Integer = 12 '          閉
    Const PTR_SUE_REC_EMPTY As Integer = 24 'レシートエンド
    Const PTR_SUE_REC_NEAREMPTY As Integer = 25 'レシートニアエンド
    Const PTR_SUE_REC_PAPEROK As Integer = 26 ' 用紙あり 

    Const CMD_LINEFEED = vbEsc & "|lF"
    Const CMD_FEEDANDCUT = vbEsc & "|fP"
    ''' <summary>
    ''' Feeds four lines, prints stored bitmap 1 (the logo that CheckInit registers with SetBitmap),
    ''' then cuts. Used for the CUT command and after the cover closes.
    ''' </summary>
    Const CMD_FEEDCUTSTAMP = vbEsc & "|4lF" & vbEsc & "|1B" & vbEsc & "|P"

    ''' <summary>
    ''' UnifiedPOS character size escapes: 1C is normal, 2C double width, 3C double height, 4C both.
    ''' The empty command resets to 1C.
    ''' </summary>
    Const CMD_CHAR_1X = vbEsc & "|1C"
    Const CMD_CHAR_H2X = vbEsc & "|2C"
    Const CMD_CHAR_V2X = vbEsc & "|3C"
    Const CMD_CHAR_VH2X = vbEsc & "|4C"

    ''' <summary>
    ''' Translated text is split on this character so that each barcode marker becomes its own
    ''' segment in PrintText. Any tab already in the text is consumed the same way and is not
    ''' printed.
    ''' </summary>
    Const SEPARATOR As String = ControlChars.Tab

    ''' <summary>
    ''' Records that Open succeeded, so Release knows a Close is owed even when claiming failed.
    ''' </summary>
    Dim _Open As Boolean
    Dim _DeviceName As String = DEVICE_NAME
    ''' <summary>
    ''' Logo path last registered with SetBitmap; CheckInit compares against it so an unchanged logo
    ''' is not sent again.
    ''' </summary>
    Dim _LastLogoFile As String
    Dim WithEvents _Prn As New TecPrinterContainer
    Dim _PaperEnd As Boolean

    Public Sub New()
        _Paper80 = False
        ' A comma-separated key=value list. For example, "paper=80,name=PRN2" gives _Paper80 True
        ' and _DeviceName "PRN2". Unknown keys are ignored.
        If My.Settings.ReceiptPrinterParams <> "" Then
            Dim cmds() As String = My.Settings.ReceiptPrinterParams.Split(",")
            For Each param In cmds
                ' A paper or name entry without '=' throws on vals(1). The exception is logged and
                ' the remaining entries are still parsed.
                Try
                    Dim vals() As String = param.Split("=")
                    Select Case vals(0).Trim().ToLower()
                        Case "paper"
                            'default to 58mm
                            If vals(1) = "58" Then
                                _Paper80 = False
                            ElseIf vals(1) = "80" Then
                                _Paper80 = True
                            End If

                        Case "name" : _DeviceName = vals(1).Trim()
                    End Select
                Catch ex As Exception
                    Logger.Write("Printer", ex.ToString)
                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' Forces a fresh session: any existing connection is closed first, then CheckInit reopens,
    ''' claims and enables the device.
    ''' </summary>
    Public Overrides Sub InitMachine()
        Release()
        CheckInit()
    End Sub
    Public Overrides Sub TerminateLibrary()
        Release()
    End Sub
    Private Sub CheckInit()

        ' The open, claim and enable sequence runs only while the device is unclaimed. This lets
        ' PrintText and PrintBitmap call CheckInit before every job.
        If Not _Prn.Claimed Then
            Dim err As Integer
            '初期化されていない場合
            err = _Prn.Open(_DeviceName)
            Logger.WriteTrace("Printer", "Open({0})={1}", _DeviceName, err)
            If err Then
                Logger.Write("Printer", "Open Error ({0},{1})", err, _Prn.ResultCodeExtended)
                RaisePrintError(Me, New PrintErrorEventArgs With {
                    .ErrorCode = GetErrorCode(err, _Prn.ResultCodeExtended)
                    })
                ' Open failed, so _Open stays False and a later Release does nothing.
                Exit Sub
            End If
            _Open = True

            ' Waits up to 1000 ms for exclusive access. On failure, Release closes the opened
            ' device before the error is raised.
            err = _Prn.ClaimDevice(1000)
            Logger.WriteTrace("Printer", "Claim(1000)={0}", err)
            If err Then
                Logger.Write("Printer", "Claim Error ({0},{1})", err, _Prn.ResultCodeExtended)
                Release()
                RaisePrintError(Me, New PrintErrorEventArgs With {
                    .ErrorCode = GetErrorCode(err, _Prn.ResultCodeExtended)
                    })
                Exit Sub
            End If

            ' Setting DeviceEnabled reports failure only through ResultCode, unlike Open and
            ' ClaimDevice, which return their result.
            _Prn.DeviceEnabled = True
            If _Prn.ResultCode Then
                Logger.Write("Printer", "Enable Error ({0},{1})", _Prn.ResultCode, _Prn.ResultCodeExtended)
                RaisePrintError(Me, New PrintErrorEventArgs With {
                    .ErrorCode = GetErrorCode(_Prn.ResultCode, _Prn.ResultCodeExtended)
                    })
                Exit Sub
            End If
            _Prn.RecLetterQuality = True

        End If
        ' Registers the logo as bitmap 1 on the receipt station so CMD_FEEDCUTSTAMP can print it.
        ' Skipped when no logo is set, when it is unchanged, or when the device is not claimed.
        If _LogoFile <> "" AndAlso _LogoFile <> _LastLogoFile And _Prn.Claimed Then
            _Prn.SetBitmap(1, PTR_S_RECEIPT, _LogoFile, PTR_BM_ASIS, PTR_BC_CENTER)
            _LastLogoFile = _LogoFile
        End If
    End Sub
    Private Sub Release()
        ' Teardown runs in reverse of CheckInit: disable, release the claim, then close. Disable
        ' and release are skipped if the claim never succeeded.
        If _Open Then
            _Open = False
            If _Prn.Claimed Then
                _Prn.DeviceEnabled = False
                _Prn.ReleaseDevice()
            End If
            _Prn.Close()
        End If
    End Sub

    ''' <summary>
    ''' Turns the inherited command markup into escape sequences and barcode markers, then sends
    ''' each segment in order. Stops at the first failing call and returns its result, or 0.
    ''' </summary>
    Public Overrides Function PrintText(data As String) As Integer

        CheckInit()

        data = TranslateCommands(data,
                                  Function(i)
                                      Select Case i
                                          Case "LF" : Return CMD_LINEFEED
                                          Case "V2" : Return CMD_CHAR_V2X 'Vertically magnified characters, double vertical size
                                          Case "H2" : Return CMD_CHAR_H2X 'Horizontally magnified characters, double horizontal size
                                          Case "VH2" : Return CMD_CHAR_VH2X 'V + H
                                          Case "" : Return CMD_CHAR_1X
                                          Case "CUT" : Return CMD_FEEDCUTSTAMP
                                          Case Else

                                              ' Barcode commands are wrapped in tabs, so
                                              ' "JAN:4901234567894" becomes a standalone
                                              ' "BC:JAN:4901234567894" segment after the split
                                              ' below. Any other unrecognised command becomes
                                              ' empty text.
                                              If i.StartsWith("JAN:") Then
                                                  Return SEPARATOR & "BC:" & i & SEPARATOR
                                              ElseIf i.StartsWith("CODE39:") Then
                                                  Return SEPARATOR & "BC:" & i & SEPARATOR
                                              Else
                                                  Return ""
                                              End If

                                      End Select

                                  End Function)

        Dim err As Integer

        Using WindowController.EnsureDefaultCulture

            ' RemoveEmptyEntries discards the empty pieces left where a marker sits at the start
            ' or end of the text, or next to another marker.
            Dim parts() = data.Split({SEPARATOR}, StringSplitOptions.RemoveEmptyEntries)

            For Each p In parts
                If p.StartsWith("BC:") Then
                    Dim ps() = p.Split(":")
                    Dim sym As Integer = 0
                    ' A marker splits into BC, the symbology and the data, so ps(2) holds the
                    ' barcode content.
                    Dim code As String = ps(2)

                    If ps(1) = "JAN" Then
                        ' Exactly eight characters select JAN-8; any other length is sent as
                        ' JAN-13, e.g. 4901234567894 with 13 digits.
                        If code.Length = 8 Then
                            sym = PTR_BCS_JAN8
                        Else
                            sym = PTR_BCS_JAN13
                        End If
                    ElseIf ps(1) = "CODE39" Then
                        sym = PTR_BCS_Code39
                        ' Code 39 is framed by asterisk start and stop characters, so ABC123 is
                        ' sent as *ABC123*.
                        code = "*" & code & "*"
                    End If

                    ' sym stays 0 for an unrecognised symbology, so that segment is skipped and
                    ' err stays 0.
                    If sym Then
                        ' Height 120, width 300, centred, with no human-readable text. A failure
                        ' here ends the loop but raises no PrintError, unlike PrintNormal.
                        err = _Prn.PrintBarcode(PTR_S_RECEIPT, code, sym, 120, 300, PTR_BC_CENTER, PTR_BC_TEXT_NONE)
                        Logger.WriteTrace("Printer", "PrintBarcode={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
                    End If

                Else
                    err = _Prn.PrintNormal(PTR_S_RECEIPT, p)
                    Logger.WriteTrace("Printer", "PrintNormal={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
                    If err Then
                        RaisePrintError(Me, New PrintErrorEventArgs With {
                            .ErrorCode = GetErrorCode(err, _Prn.ResultCodeExtended)
                            })
                    End If
                End If

                If err Then
                    Exit For
                End If

            Next p

            ' Returns 0 when every segment printed or the data was empty.
            Return err

        End Using
    End Function

    Overrides Function PrintBitmap(file As String) As Integer
        CheckInit()
        ' GetFullPath resolves a relative path against the current directory before the driver
        ' sees it. Errors are returned, not raised.
        Dim err As Integer = _Prn.PrintBitmap(PTR_S_RECEIPT, Path.GetFullPath(file), PTR_BM_ASIS, PTR_BC_CENTER)
        Logger.WriteTrace("Printer", "PrintBitmap={0},{1}", _Prn.ResultCode, _Prn.ResultCodeExtended)
        Return err
    End Function

    Public Overrides Function GetControl() As System.Windows.Forms.Control
        Return _Prn
    End Function

    Public Overrides Sub PrintReceipt(str As String)
        PrintText(str)
    End Sub
    Public Overrides Sub PrintReceipt(ri As PMHost.RoomInfo, td As TransactionData)
        PrintText(Format(ri, td))
    End Sub
    Public Overrides Sub PrintReReceipt(list As List(Of String))
    End Sub

    Public Overrides Sub PrintRyoshusho(ri As PMHost.RoomInfo, td As TransactionData, ryi As PMHost.RyoshushoInfo)
        PrintText(FormatRyoshusho(ri, td, ryi))
    End Sub

    Public Overrides Sub PrintEmoneyAndQRInfo(ri As PMHost.RoomInfo, td As TransactionData)
        PrintText(FormatEmoneyAndQRInfo(ri, td))
    End Sub
    Public Overrides Sub PrintEmoneyReprint(ct As CreditTransactionData)
        PrintText(FormatEmoneyReprint(ct))
    End Sub
    Public Overrides Sub PrintCreditReceipt(ctd As CreditTransactionData)
        ' A sign-required transaction yields two slips: FormatCredit(ctd, True) first, then
        ' FormatCredit(ctd, False), which prints in every case.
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
#Region "Printer Events"
    Private Sub _Prn_DirectIOEvent(sender As Object, e As AxOPOSPRINTERLib._DOPOSPrinterEvents_DirectIOEventEvent) Handles _Prn.DirectIOEvent
        Logger.WriteTrace("Printer", "DirectIOEvent {0}", e.pData)
        ' Only this exact DirectIO message is mapped to GENERR_PAPERJAM; other DirectIO events are
        ' just logged.
        If e.pString = "RECEIPT JAM ERROR" Then
            '印字中に引き抜かれた場合
            RaisePrintError(Me, New PrintErrorEventArgs With {
                .ErrorCode = GENERR_PAPERJAM
                })
        End If
    End Sub

    Private Sub _Prn_StatusUpdateEvent(sender As Object, e As AxOPOSPRINTERLib._DOPOSPrinterEvents_StatusUpdateEventEvent) Handles _Prn.StatusUpdateEvent
        Logger.WriteTrace("Printer", "StatusUpdateEvent {0}", e.data)
        Select Case e.data
            ' Closing the cover triggers a CUT, which feeds, prints the logo and cuts.
            Case PTR_SUE_COVER_OK
                'カバーが閉まった
                PrintText("{CUT}")
            ' Only the paper-OK and empty statuses change _PaperEnd; cover-open and near-empty are
            ' only logged.
            Case PTR_SUE_REC_PAPEROK
                _PaperEnd = False
            Case PTR_SUE_REC_EMPTY
                _PaperEnd = True
        End Select
    End Sub

    Private Function GetErrorCode(code As Integer, excode As Integer) As String
        Dim str As String
        ' 106 is the OPOS extended-error result, whose detail is in ResultCodeExtended. The chosen
        ' number is padded to three digits before lookup: 106 with 203 gives "203", and 7 gives
        ' "007".
        If code = 106 Then
            str = excode.ToString("D3")
        Else
            str = code.ToString("D3")
        End If
        Return ErrorCodeManager.GetPrinterErrorCode(str)
    End Function
#End Region

    Public Overrides Sub CATPrintSalesReport(report() As DataManager.CATSalesReportData, Optional reprint As Boolean = False)
        PrintText(CATFormatSalesReport(report, reprint))
    End Sub

    Public Overrides Sub CATPrintReadValue(td As TransactionData)
        PrintText(CATFormatReadValue(td))
    End Sub

    Public Overrides Sub CATPrintError(td As TransactionData)
        PrintText(CATFormatError(td))
    End Sub

    ''' <summary>
    ''' Reflects the last paper status event; it is False until a paper-empty event arrives.
    ''' </summary>
    Public Overrides ReadOnly Property PaperEnd As Boolean
        Get
            Return _PaperEnd
        End Get
    End Property
End Class
