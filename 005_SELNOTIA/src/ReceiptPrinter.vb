' Defines the shared base for receipt printers. Concrete printers implement the abstract printing
' operations, and this base supplies the shared formatting that turns a RoomInfo and
' TransactionData into one markup string. That string uses inline tokens such as {LF} between
' lines, {CUT} at the end and {VH2}…{} or {V2}…{} around enlarged text. The _Paper80 flag decides
' whether the 58 mm or the 80 mm layout helpers build the text. Subclasses report printer faults
' by calling RaisePrintError, which forwards to the public PrintError event.
Option Strict On

Imports System.Text

Partial Public MustInherit Class ReceiptPrinter
    ''' <summary>
    ''' Relative path, so it resolves against the process working directory; SetLogoFileName
    ''' replaces it at run time.
    ''' </summary>
    Protected _LogoFile As String = ".\stamp.bmp"
    ''' <summary>
    ''' Layout switch read by Format, FormatSummaryReceipt and FormatRyoshusho: False picks the *58
    ''' helpers, True the *80 helpers.
    ''' </summary>
    Protected _Paper80 As Boolean

    ''' <summary>
    ''' Public error-code strings that share one five-character form; callers compare them as text,
    ''' not as numbers.
    ''' </summary>
    Public Const GENERR_UNKNOWN As String = "01000"
    Public Const GENERR_PAPERJAM As String = "01001"
    Public Const GENERR_PAPEREND As String = "01002"
    Public Const GENERR_COMERR As String = "01007"
    Public Const GENERR_OVERHEAT As String = "01008"
    Public Const GENERR_MEMERR As String = "01009"

    ''' <summary>
    ''' Declared here, but only this class can raise it, so subclasses must go through
    ''' RaisePrintError.
    ''' </summary>
    Public Event PrintError As PrintErrorEventHandler

    'IMUプリンタフラグ
    Public _IsIMU As Boolean = My.Settings.ReceiptPrinter = "IMU"

    ''' <summary>
    ''' Lets a derived printer pass its own sender and arguments through to PrintError, since VB
    ''' does not allow RaiseEvent on a base-class event.
    ''' </summary>
    Protected Sub RaisePrintError(sender As Object, e As PrintErrorEventArgs)
        RaiseEvent PrintError(sender, e)
    End Sub

    ''' <summary>
    ''' Every concrete printer must supply these operations; the helpers below only build text and
    ''' leave sending it to the device to these overrides.
    ''' </summary>
    Public MustOverride Function PrintText(data As String) As Integer
    Public MustOverride Sub PrintReReceipt(list As List(Of String))
    Public MustOverride Sub PrintReceipt(str As String)
    Public MustOverride Sub PrintReceipt(ri As PMHost.RoomInfo, td As TransactionData)
    Public MustOverride Sub PrintRyoshusho(ri As PMHost.RoomInfo, td As TransactionData, ryi As PMHost.RyoshushoInfo)
    Public MustOverride Sub PrintEmoneyAndQRInfo(ri As PMHost.RoomInfo, td As TransactionData)

    Public MustOverride Sub PrintEmoneyReprint(ct As CreditTransactionData)
    Public MustOverride Sub PrintCreditReceipt(ctd As CreditTransactionData)

    Public MustOverride Function GetControl() As System.Windows.Forms.Control

    Public MustOverride Sub PrintMoneyReport()
    Public MustOverride Sub PrintDepositAndWithdrawReport(deposit As Boolean, fixDifference As Boolean,
                                                          cnt1 As Integer, cnt5 As Integer,
                                                          cnt10 As Integer, cnt50 As Integer,
                                                          cnt100 As Integer, cnt500 As Integer,
                                                          cnt1000 As Integer, cnt2000 As Integer,
                                                          cnt5000 As Integer, cnt10000 As Integer)
    Public MustOverride Sub PrintCollectReport(cnt1 As Integer, cnt5 As Integer,
                                               cnt10 As Integer, cnt50 As Integer,
                                               cnt100 As Integer, cnt500 As Integer,
                                               cnt1000 As Integer, cnt2000 As Integer,
                                               cnt5000 As Integer, cnt10000 As Integer,
                                               req1 As Integer, req5 As Integer,
                                               req10 As Integer, req50 As Integer,
                                               req100 As Integer, req500 As Integer,
                                               req1000 As Integer, req2000 As Integer,
                                               req5000 As Integer, req10000 As Integer)
    Public MustOverride Sub PrintSalesReport(report As DataManager.SalesReportData)

    ''' <summary>
    ''' These three hooks do nothing by default, so a printer without library or device setup needs
    ''' no override.
    ''' </summary>
    Public Overridable Sub InitLibrary()
    End Sub

    Public Overridable Sub TerminateLibrary()
    End Sub

    Public Overridable Sub InitMachine()
    End Sub

    ''' <summary>
    ''' Only stores the path; nothing here checks that the file exists.
    ''' </summary>
    Public Sub SetLogoFileName(filename As String)
        _LogoFile = filename
    End Sub

    ''' <summary>
    ''' ビットマップファイルを印字する。印字できないプリンタ (NullPrinter) は何もせず 0 を返す。
    ''' </summary>
    Public Overridable Function PrintBitmap(file As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Builds a self-consistent sample: the room charge 5000 plus the one 550 item gives 5550, and
    ''' the 10000 inserted minus 5550 leaves 4450 change. It runs through the overridden
    ''' PrintReceipt(ri, td), so it exercises the concrete printer's real receipt path.
    ''' </summary>
    Public Sub PrintTest()
        Dim ri As New PMHost.RoomInfo
        ri.RoomNumber = "0101"
        ri.RoomName = "禁煙4/20"
        ri.CheckIn = New DateTime(2015, 9, 1, 17, 50, 0)
        ri.CheckOut = New DateTime(2015, 9, 2, 0, 20, 0)
        ' 6 * 60 + 30 = 390 minutes, which the 80 mm layout prints as 06:30.
        ri.TimeStayed = TimeSpan.FromMinutes(6 * 60 + 30)
        ri.Items = New PMHost.OrderItem() {
            New PMHost.OrderItem() With {
                .Name = "焼きそば",
                .Price = 550
            }}
        ri.TotalRoomCharge = 5000
        ri.TotalFoodCharge = 550
        ri.TotalAmount = 5550
        ri.BilledAmount = 5550

        Dim td As New TransactionData
        td.Timestamp = DateTime.Now
        td.SlipNo = 1
        td.TotalAmount = 5550
        td.BilledAmount = 5550
        td.InsertedCash = 10000
        td.ChangedCash = 4450
        td.PaymentResult = New PMHost.PaymentResult With {
            .SlipNo = 12345678,
            .ReceiptHeaderMessages = New String() {
                "1Cテスト店"
            },
            .ReceiptFooterMessages = New String() {
                "1Cありがとうございました"
            }
        }
        PrintReceipt(ri, td)
    End Sub

    ''' <summary>
    ''' The default prints only the aggregated RoomInfo and ignores the per-room list; printers that
    ''' show room-by-room detail override this.
    ''' </summary>
    Public Overridable Sub PrintSummaryReceipt(sum As PMHost.RoomInfo, list As PMHost.RoomInfo(), td As TransactionData)
        PrintReceipt(sum, td)
    End Sub

    ''' <summary>
    ''' Returns the full markup for one receipt; on 58 mm paper it passes straight to Format58.
    ''' </summary>
    Protected Function Format(ri As PMHost.RoomInfo, td As TransactionData) As String
        If Not _Paper80 Then
            Return Format58(ri, td)
        Else
            ' On 80 mm paper, receipt text from the transaction's PaymentResult takes priority over
            ' the locally built Format80 layout. Only this path saves the receipt.
            Dim receiptData As String = If(td.PaymentResult Is Nothing, Nothing, td.PaymentResult.ReceiptData)
            If Not (receiptData Is Nothing) AndAlso receiptData <> "" Then
                Dim str As String = receiptData

                Dim miryoText As String = ""  '処理未了の場合 on|off
                Dim billedAmountText As String = ""
                Dim emoneyInfoLines As String = ""
                ' A missing CreditTran counts as complete, so cash transactions never get the
                ' merchant-copy banner.
                Dim isProcessingIncomplete As Boolean =
                    ((Not td.CreditTran Is Nothing) AndAlso
                    ((td.CreditTran.IsProcessingIncomplete) OrElse (td.CreditTran.IsSettlementIncomplete)))
                Dim isEdyPayment As Boolean = (td.PaymentMethod = PaymentMethod.Edy)

                ' The banner is built with its own line breaks, because it replaces a whole
                ' placeholder line below.
                If isProcessingIncomplete Then
                    miryoText = "      {VH2}加盟店控え{}" & vbCrLf
                    If isEdyPayment Then
                        miryoText &= vbCrLf & " {VH2}Edyアラームﾚｼｰﾄ{}" & vbCrLf
                    ElseIf td.CreditTran.IsProcessingIncomplete Then
                        miryoText &= vbCrLf & "{VH2}処理未了レシート{}" & vbCrLf
                    ElseIf td.CreditTran.IsSettlementIncomplete Then
                        miryoText &= vbCrLf & "  {VH2}決済未完了ﾚｼｰﾄ{}" & vbCrLf
                    End If
                    miryoText &= vbCrLf
                End If

                '支払い情報
                Dim paymentMethodText As String = PaymentMethodUtil.GetName(td.PaymentMethod)
                ' PadLeft counts characters, while column width is measured by Util.LenBSJIS.
                ' Adding back the character count makes the padded name fill 17 measured columns.
                ' For a 4-character name measuring 8: leftPad = 17 - 8 + 4 = 13, so PadLeft adds 9
                ' spaces, and 9 + 8 = 17 columns.
                Dim leftPad As Integer = 17 - Util.LenBSJIS(paymentMethodText) + paymentMethodText.Length

                If (td.PaymentMethod <> PaymentMethod.None) Then

                    ' When credit was handled offline, the amount comes from BilledAmount, not the
                    ' card result.
                    If td.CreditOffline Then
                        billedAmountText = paymentMethodText.PadLeft(leftPad, " "c) &
                            td.BilledAmount.ToString("#,0").PadLeft(14, " "c) & vbCrLf
                    Else
                        ' In the incomplete PaymentMethod.Edy case the billed amount is printed
                        ' instead of CreditTran.ChargeAmount.
                        If (isProcessingIncomplete AndAlso (td.PaymentMethod = PaymentMethod.Edy)) Then
                            billedAmountText = paymentMethodText.PadLeft(leftPad, " "c) &
                            td.BilledAmount.ToString("#,0").PadLeft(14, " "c) & vbCrLf
                        Else
                            billedAmountText = paymentMethodText.PadLeft(leftPad, " "c) &
                            td.CreditTran.ChargeAmount.ToString("#,0").PadLeft(14, " "c) & vbCrLf
                        End If

                        If PaymentMethodUtil.IsMobileCodePayment(td.PaymentMethod) Then
                            billedAmountText &= String.Format("(No.{0})", td.CreditTran.SequenceNo) & vbCrLf
                        End If
                    End If
                End If

                If PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) Then
                    emoneyInfoLines = EmoneyInfoText(td.CreditTran, td.PaymentMethod)
                End If

                ' Each placeholder is replaced together with its trailing CrLf. An empty
                ' replacement removes the whole line, and a placeholder not followed by CrLf stays
                ' in the text.
                If str.Contains("{MIRYO}") Then
                    str = str.Replace("{MIRYO}" & vbCrLf, miryoText)
                End If
                If str.Contains("{BILLEDAMOUNT}") Then
                    str = str.Replace("{BILLEDAMOUNT}" & vbCrLf, billedAmountText)
                End If
                If str.Contains("{EMONEYINFO}") Then
                    str = str.Replace("{EMONEYINFO}" & vbCrLf, emoneyInfoLines)
                End If

                ' The customer-copy label is added only when the merchant-copy banner was not.
                ' Line right-aligns it so it ends at column 43.
                If Not isProcessingIncomplete Then
                    str &= vbCrLf
                    str &= Line(0, "", 43, "{V2}お客様控え{}")
                End If

                ' The stored copy is the translated text, the same string that is returned for
                ' printing, keyed by td.ID with the current time.
                str = Util.TranslateReceiptData(str)
                DataManager.GetInstance().SaveReceipt(td.ID, str, Now)

                Return str
            Else
                Return Format80(ri, td)
            End If
        End If
    End Function

    Protected Function FormatSummaryReceipt(sum As PMHost.RoomInfo, list As PMHost.RoomInfo(), td As TransactionData) As String
        If Not _Paper80 Then
            Return FormatSummaryReceipt58(sum, list, td)
        Else
            Return FormatSummaryReceipt80(sum, list, td)
        End If
    End Function

    Protected Function FormatRyoshusho(ri As PMHost.RoomInfo, td As TransactionData, ryi As PMHost.RyoshushoInfo) As String
        If Not _Paper80 Then
            Return FormatRyoshusho58(ri, td, ryi)
        Else
            Return FormatRyoshusho80(ri, td, ryi)
        End If
    End Function

    ''' <summary>
    ''' Builds one fixed-width row: left spaces, the translated name, then padding so the value ends
    ''' at column right. With left 0, a name measuring 8, a value measuring 6 and right 41, it
    ''' inserts 27 spaces. If name and value together exceed right, no space is added and they run
    ''' together. Null name or value prints as empty.
    ''' </summary>
    Private Function Line(left As Integer, name As String, right As Integer, value As String) As String
        Dim sb As New StringBuilder
        If name Is Nothing Then name = ""
        If value Is Nothing Then value = ""
        name = Util.TranslateString(name)
        sb.Append(" "c, left)
        sb.Append(name)
        Dim width As Integer = left + Util.LenBSJIS(name)
        Dim space As Integer = right - width - Util.LenBSJIS(value)
        If space > 0 Then sb.Append(" "c, space)
        sb.Append(value)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the 80 mm receipt from local data as a list of lines. Header and ad messages from the
    ''' PaymentResult come first, then any configured in settings, then the banner, guest, date and
    ''' location block, the detail from ReceiptDetail80CyviVel, and finally {CUT}.
    ''' </summary>
    Protected Function Format80(ri As PMHost.RoomInfo, td As TransactionData) As String
        Dim list As New List(Of String)
        If (Not td.PaymentResult Is Nothing) Then
            list.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptHeaderMessages))
            list.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd1Messages))
            ' A blank separator follows the host messages only if there were any.
            If Not (list.Count = 0) Then list.Add("")
        End If

        ' An empty setting must become an empty array: Split on an empty string returns one empty
        ' element, which would add a spurious blank block.
        Dim h As String() = If(My.Settings.ReceiptHeaderMessages = "",
                               New String() {},
                               Split(My.Settings.ReceiptHeaderMessages, vbCrLf))

        Dim a As String() = If(My.Settings.ReceiptAd1Messages = "",
                               New String() {},
                               Split(My.Settings.ReceiptAd1Messages, vbCrLf))

        ' The configured block is framed by blank lines only when the header or ad setting holds
        ' at least one entry.
        If (h.Count + a.Count <> 0) Then
            list.Add("")
            list.AddRange(FormatReceiptMessages(h))
            list.AddRange(FormatReceiptMessages(a))
            list.Add("")
        End If


        Dim isProcessingIncomplete As Boolean =
            ((Not td.CreditTran Is Nothing) AndAlso
            ((td.CreditTran.IsProcessingIncomplete) OrElse (td.CreditTran.IsSettlementIncomplete)))
        Dim isEdyPayment As Boolean = (td.PaymentMethod = PaymentMethod.Edy)
        If isProcessingIncomplete Then
            list.Add("        {VH2}加盟店控え{}")
            If isEdyPayment Then
                list.Add("")
                list.Add("{VH2}Edyアラームレシート{}")
            ElseIf td.CreditTran.IsProcessingIncomplete Then
                list.Add("")
                list.Add("  {VH2}処理未了レシート{}")
            ElseIf td.CreditTran.IsSettlementIncomplete Then
                list.Add("")
                list.Add("{VH2}決済未完了レシート{}")
            End If
            list.Add("")
        End If

        ' A guest line is printed only when a member code is present.
        If ri.MemberCode <> "" Then
            list.Add("(" & ri.MemberCode & ")" & ri.GuestName & " 様")
        End If

        ' An incomplete transaction omits the slip number; otherwise it is printed as eight
        ' zero-padded digits, e.g. 1 prints as No.00000001.
        If isProcessingIncomplete Then
            list.Add(Line(0, $"{td.Timestamp:yyyy年MM月dd日 HH:mm}", 42, ""))
        Else
            list.Add(Line(0, $"{td.Timestamp:yyyy年MM月dd日 HH:mm}", 42, $"No.{td.SlipNo:D8}"))
        End If

        list.Add("")
        ' The SystemType setting picks the location block. Any value not listed falls to Case
        ' Else, which prints room, times and guest count on separate lines.
        Select Case My.Settings.SystemType
            Case "SPARESORT"
                ' The four guest-type counts are summed and right-aligned in three characters,
                ' e.g. 2 + 1 + 0 + 0 prints as "  3".
                list.Add(Line(0, $"リストバンドNo.{ri.RoomNumber.Trim}", 42, $"利用人数 {ri.NumberOfGuestType1 + ri.NumberOfGuestType2 + ri.NumberOfGuestType3 + ri.NumberOfGuestType4,3}名様"))
                ' Hours come from Floor(TotalHours), not Hours, so a 26 h 5 min stay prints 26:05
                ' instead of wrapping to 02:05.
                list.Add(Line(0, "", 42, $"入館 {ri.CheckIn:HH:mm} 退館 {ri.CheckOut:HH:mm} 滞在 {CInt(Math.Floor(ri.TimeStayed.TotalHours)):D2}:{ri.TimeStayed.Minutes:D2}"))
                list.Add("")
            Case "HOTEL"
                list.Add(Line(0, $"部屋番号 {ri.RoomNumber.Trim}", 42, ""))
                list.Add("")
            Case "INSYOKU"
                list.Add(Line(0, $"テーブル {ri.RoomNumber.Trim}", 42, ""))
                list.Add("")
            Case "STANDALONE"
                list.Add("")
            Case Else
                list.Add(Line(0, $"部屋番号 {ri.RoomNumber.Trim}", 42, ""))
                list.Add($"入館 {ri.CheckIn:HH:mm} 退館 {ri.CheckOut:HH:mm} 滞在 {CInt(Math.Floor(ri.TimeStayed.TotalHours)):D2}:{ri.TimeStayed.Minutes:D2}")
                list.Add($"利用人数 {ri.NumberOfGuestType1 + ri.NumberOfGuestType2 + ri.NumberOfGuestType3 + ri.NumberOfGuestType4,3}名")
                list.Add("")
        End Select

        ReceiptDetail80CyviVel(list, ri, td)

        list.Add("{CUT}")
        ' Lines are joined with the {LF} token rather than real line breaks; the printer side
        ' interprets the tokens.
        Return String.Join("{LF}", list.ToArray())
    End Function

    ''' <summary>
    ''' Builds one 80 mm receipt covering several rooms. The sum RoomInfo supplies the totals, taxes
    ''' and points. Each entry of list supplies its own header and items, separated by dashed rules.
    ''' </summary>
    Protected Function FormatSummaryReceipt80(sum As PMHost.RoomInfo, list As PMHost.RoomInfo(), td As TransactionData) As String
        Dim lines As New List(Of String)
        If (Not td.PaymentResult Is Nothing) Then
            lines.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptHeaderMessages))
            lines.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd1Messages))
            If Not (lines.Count = 0) Then lines.Add("")
        End If

        Dim isProcessingIncomplete As Boolean =
            ((Not td.CreditTran Is Nothing) AndAlso
            ((td.CreditTran.IsProcessingIncomplete) OrElse (td.CreditTran.IsSettlementIncomplete)))
        Dim isEdyPayment As Boolean = (td.PaymentMethod = PaymentMethod.Edy)
        If isProcessingIncomplete Then
            lines.Add("        {VH2}加盟店控え{}")
            If isEdyPayment Then
                lines.Add("")
                lines.Add("{VH2}Edyアラームレシート{}")
            ElseIf td.CreditTran.IsProcessingIncomplete Then
                lines.Add("")
                lines.Add("  {VH2}処理未了レシート{}")
            ElseIf td.CreditTran.IsSettlementIncomplete Then
                lines.Add("")
                lines.Add("{VH2}決済未完了レシート{}")
            End If
            lines.Add("")
        End If

        If sum.MemberCode <> "" Then
            lines.Add("(" & sum.MemberCode & ")" & sum.GuestName & " 様")
        End If

        ' Guest count on the date line comes from the aggregated sum, not from the individual
        ' rooms.
        lines.Add(Line(0, $"{td.Timestamp:yyyy年MM月dd日 HH:mm}", 42, $"利用人数 {sum.NumberOfGuestType1 + sum.NumberOfGuestType2 + sum.NumberOfGuestType3 + sum.NumberOfGuestType4,3}名様"))
        lines.Add("")

        Dim slipNo As Integer
        Dim roomCount As Integer = 0
        Dim ReducedTaxApplied As Boolean
        For Each ri As PMHost.RoomInfo In list
            roomCount += 1
            If (roomCount > 1) Then
                lines.Add("------------------------------------------")
            End If
            If (isProcessingIncomplete) Then
                lines.Add(Line(0, $"リストバンドNo.{ri.RoomNumber.Trim}", 42, ""))
            Else
                ' RoomNumber is parsed as an integer, and its canonical text is the key into
                ' SlipNoPairs. For "0012" the key is "12", and the matching value becomes slipNo.
                ' If either step fails, td.SlipNo is used and the pair table is written to the
                ' trace log, so the receipt still prints.
                If Not Integer.TryParse(ri.RoomNumber, slipNo) OrElse Not td.SlipNoPairs.TryGetValue(slipNo.ToString, slipNo) Then
                    slipNo = td.SlipNo
                    Logger.WriteTrace("Debug", "cannot find matching SlipNo: find [{0}] from [{1}]", ri.RoomNumber.Trim, String.Join(",", td.SlipNoPairs.Select(Function(kp) kp.Key & "=" & kp.Value).ToArray))
                End If
                ' Summary slip numbers are zero-padded to nine digits, e.g. 12 prints as
                ' No.000000012.
                lines.Add(Line(0, $"リストバンドNo.{ri.RoomNumber.Trim}", 42, $"No.{slipNo:D9}"))
            End If
            lines.Add(Line(0, $"入館 {ri.CheckIn:HH:mm} 退館 {ri.CheckOut:HH:mm} 滞在 {CInt(Math.Floor(ri.TimeStayed.TotalHours)):D2}:{ri.TimeStayed.Minutes:D2}", 42, ""))
            lines.Add("")

            ' Item names are trimmed and time-prefixed on the item objects themselves, so this
            ' call changes the caller's RoomInfo. Items whose trimmed name is empty are skipped.
            For Each order As PMHost.OrderItem In ri.Items
                order.Name = order.Name.Trim()
                If order.Name = "" Then
                    Continue For
                End If
                ' Only non-negative prices get the HH:mm prefix; negative lines such as discounts
                ' print the bare name.
                If (order.Price >= 0) Then
                    order.Name = order.Time.ToString("HH:mm") & " " & order.Name
                End If

                If ri.EnabledReducedTax Then
                    ' Accumulated across every room, so one reduced-tax item anywhere triggers the
                    ' footnote after the loop.
                    ReducedTaxApplied = ReducedTaxApplied Or order.ApplyReducedTax
                    ' TaxType 1, 2 and 3 map to 外, 内 and 非; any other value prints two spaces to
                    ' keep the column aligned.
                    Dim tt As String = If(order.TaxType = 1, "外",
                                         If(order.TaxType = 2, "内",
                                         If(order.TaxType = 3, "非", "  ")))
                    Dim sr As String = If(order.ApplyReducedTax, "*", " ")
                    Dim val As String = $"({tt}{sr}{order.Price.ToString("\\#,0").PadLeft(9)})"

                    ' A quantity that passes IsRange(0, 1) fits on one line. Otherwise a second
                    ' line shows unit price times quantity: Price 1500 with Amount 3 gives @500
                    ' padded to nine characters, then ×   3.
                    If order.Amount.IsRange(0, 1) Then
                        lines.Add(Line(0, order.Name, 42, val))
                    Else
                        lines.Add(Line(0, order.Name, 42, ""))
                        lines.Add(Line(6, ($"{("@" & (CDbl(order.Price) / CDbl(order.Amount)).ToString("#,0")).PadLeft(9)}×{order.Amount,4}"), 42, val))
                    End If
                Else
                    If order.Amount.IsRange(0, 1) Then
                        ' Without reduced tax, rows end at column 41 and carry no tax-type marker.
                        lines.Add(Line(0, order.Name, 41, order.Price.ToString("\\#,0")))
                    Else
                        lines.Add(Line(0, order.Name, 41, ""))
                        lines.Add(Line(20, $"×{order.Amount,4}", 41, order.Price.ToString("\\#,0").PadLeft(9)))
                    End If
                End If
            Next
        Next

        If ReducedTaxApplied Then
            lines.Add("")
            ' The footnote rate is read from the first room in list, not from sum.
            lines.Add(Line(0, "", 41, $"*印は軽減税率({list(0).ReducedTaxRate,2}%)適用商品"))
        End If

        lines.Add("------------------------------------------")
        ' The subtotal excludes outside (外) tax: BilledAmount 1100 with 100 of outside tax prints
        ' 1000.
        lines.Add(Line(0, $"小計金額", 41, (sum.BilledAmount - (sum.NormalOutsideTax + sum.ReducedOutsideTax)).ToString("\\#,0")))
        lines.Add("")
        If sum.EnabledReducedTax Then
            Dim targetAmount As String = $"(   {sum.NormalTaxTargetAmount.ToString("\\#,0").PadLeft(9)})"
            lines.Add(Line(0, $"{sum.NormalTaxRate,2}%対象額", 42, targetAmount))
            ' The tax rows of a band appear only when its target amount is positive, and each of
            ' outside and inside tax prints only when non-zero.
            If sum.NormalTaxTargetAmount > 0 Then
                Dim k As String = $"{sum.NormalTaxRate,2}%消費税"
                Dim outTax As String = $" 外 {sum.NormalOutsideTax.ToString("\\#,0").PadLeft(9)} "
                Dim inTax As String = $"(内 {sum.NormalInsideTax.ToString("\\#,0").PadLeft(9)})"
                If sum.NormalOutsideTax <> 0 Then lines.Add(Line(0, k, 42, outTax))
                If sum.NormalInsideTax <> 0 Then lines.Add(Line(0, k, 42, inTax))
            End If
            If sum.ReducedTaxTargetAmount > 0 Then
                Dim k As String = $"{sum.ReducedTaxRate,2}%消費税"
                targetAmount = $"(   {sum.ReducedTaxTargetAmount.ToString("\\#,0").PadLeft(9)})"
                Dim outTax As String = $" 外 {sum.ReducedOutsideTax.ToString("\\#,0").PadLeft(9)} "
                Dim inTax As String = $"(内 {sum.ReducedInsideTax.ToString("\\#,0").PadLeft(9)})"
                lines.Add(Line(0, $"{sum.ReducedTaxRate,2}%対象額", 42, targetAmount))
                If sum.ReducedOutsideTax <> 0 Then lines.Add(Line(0, k, 42, outTax))
                If sum.ReducedInsideTax <> 0 Then lines.Add(Line(0, k, 42, inTax))
            End If

            lines.Add("------------------------------------------")
            lines.Add(Line(0, $"合計金額", 41, sum.BilledAmount.ToString("\\#,0")))
        Else
            If (sum.OutsideTax > 0) Then
                lines.Add(Line(0, $"消費税", 41, sum.OutsideTax.ToString("\\#,0")))
            End If
            lines.Add(Line(0, $"合計金額", 41, sum.BilledAmount.ToString("\\#,0")))
            If (sum.InsideTax > 0) Then
                lines.Add(Line(0, $"内消費税", 41, sum.InsideTax.ToString("\\#,0")))
            End If
        End If

        lines.Add("")

        ' Cash prints the inserted and change amounts, each only when positive. Change is wrapped
        ' in {V2}…{} to enlarge it.
        If (td.PaymentMethod = PaymentMethod.None) Then
            ' PaymentMethod = PaymentMethod.None は現金払いを意味する
            If (td.InsertedCash > 0) Then
                lines.Add(Line(0, $"現金お預かり", 41, td.InsertedCash.ToString("\\#,0")))
            End If
            If (td.ChangedCash > 0) Then
                lines.Add("{V2}" & Line(0, $"お釣り", 41, td.ChangedCash.ToString("\\#,0")) & "{}")
            End If
        Else
            If td.CreditOffline Then
                lines.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.BilledAmount.ToString("\\#,0")))
            Else
                ' Edy支払いの場合だけ料金が異なるため例外処理
                If (isProcessingIncomplete AndAlso (td.PaymentMethod = PaymentMethod.Edy)) Then
                    lines.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.BilledAmount.ToString("\\#,0")))
                Else
                    lines.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.CreditTran.ChargeAmount.ToString("\\#,0")))
                End If
                If PaymentMethodUtil.IsMobileCodePayment(td.PaymentMethod) Then
                    lines.Add(Line(0, "(No." & td.CreditTran.SequenceNo & ")", 41, ""))
                End If
            End If
        End If

        If Not (td.PaymentResult Is Nothing) Then
            ' ポイント
            If (sum.PointUse <> 0 OrElse sum.PointGain <> 0 OrElse sum.PointBalance <> 0) Then
                lines.Add("")
                If (sum.PointUse <> 0) Then
                    lines.Add(Line(0, "今回使用ポイント", 41, $"{sum.PointUse:#,0}"))
                End If
                If (sum.PointGain <> 0) Then
                    lines.Add(Line(0, "今回加算ポイント", 41, $"{sum.PointGain:#,0}"))
                End If
                If (sum.PointUse <> 0 OrElse sum.PointGain <> 0 OrElse sum.PointBalance <> 0) Then
                    lines.Add(Line(0, "現在残りポイント", 41, $"{sum.PointBalance:#,0}"))
                End If
            End If

            ' 入浴料税込見なし額
            Dim BathTaxTotal As Integer = 0
            ' BathTax is summed over the aggregated items and subtracted before the stamp-duty
            ' threshold comparison.
            For Each item In sum.Items
                BathTaxTotal += item.BathTax
            Next

            ' 印紙
            If (td.PaymentMethod = PaymentMethod.None) AndAlso
                ((sum.EnabledReducedTax AndAlso
                    (sum.BilledAmount - sum.NormalOutsideTax - sum.NormalInsideTax - sum.ReducedOutsideTax - sum.ReducedInsideTax - BathTaxTotal >= My.Settings.StampDutyThreshold)) OrElse
                (Not sum.EnabledReducedTax AndAlso
                   (sum.BilledAmount - sum.OutsideTax - sum.InsideTax - BathTaxTotal >= My.Settings.StampDutyThreshold))) Then
                ' The PrintStampDutyMarking setting decides whether the mark lines or the
                ' revenue-stamp column lines are appended.
                If My.Settings.PrintStampDutyMarking Then
                    ' 印紙欄がない場合、マークを印刷
                    lines.AddRange(MakeStampDutyMark())
                Else
                    lines.AddRange(PrintRevenueStampColumn())
                End If
            End If
            ' The trailing message block, with its leading blank line, is added only when the
            ' three message arrays hold at least one entry between them.
            If Not (td.PaymentResult.ReceiptAd2Messages.Count() + td.PaymentResult.ReceiptFooterMessages.Count() + td.PaymentResult.ReceiptAd3Messages.Count() = 0) Then
                lines.Add("")
                lines.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd2Messages))
                lines.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptFooterMessages))
                lines.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd3Messages))
            End If
        End If

        ' Contactless e-money details are appended by EmoneyInfo directly into lines, after the
        ' footer messages.
        If PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) Then
            EmoneyInfo(td.CreditTran, td.PaymentMethod, lines)
        End If

        lines.Add("")
        lines.Add($"精算機番号：{My.Settings.TerminalID}")

        ' The gate-check code is printed as a {JAN:…} token, whose value comes from
        ' GateCheckCode.GetNextVal.
        If My.Settings.PrintGateCheckCode Then
            lines.Add("")
            lines.Add("{JAN:" & GateCheckCode.GetNextVal & "}")
        End If

        lines.Add("{CUT}")

        Return String.Join("{LF}", lines.ToArray())
    End Function

End Class
