' Builds the printable text for card-terminal sales reports, balance inquiries, failure slips,
' exit tickets, low-cash warnings and e-money trouble receipts. Each Format function collects
' lines in a List(Of String) and joins them with "{LF}", and every receipt ends with "{CUT}".
' Braced tags such as {V2}, {VH2}, {H2}, {BD} and {JAN:…} stay embedded in the text, and "{}"
' closes a styled run. Layout mostly branches on the shared _Paper80 field, using label/value
' widths of 32 for the narrow layout and 42 for the wide one. The matching overridable Print subs
' are empty here, so the formatted text is not sent to a printer in this file.
Imports System.Xml

Partial Public MustInherit Class ReceiptPrinter

    ''' <summary>
    ''' Event data for a print failure, carrying a code and a free-text description as plain
    ''' strings.
    ''' </summary>
    Public Class PrintErrorEventArgs
        Inherits EventArgs

        Public Property ErrorCode() As String
        Public Property ErrorDescription() As String
    End Class

    ''' <summary>
    ''' Handler signature for events that use PrintErrorEventArgs.
    ''' </summary>
    Public Delegate Sub PrintErrorEventHandler(ByVal sender As Object, ByVal e As PrintErrorEventArgs)

    ''' <summary>
    ''' Builds the CAT sales report, with one section per element of csr. The title line is written
    ''' only for the first record, and its ReportType decides the "中間計" or "締切" label. Later
    ''' sections are separated by a blank line. When reprint is True, a right-placed double-height
    ''' marker is added before the cut.
    ''' </summary>
    Protected Function CATFormatSalesReport(ByVal csr() As DataManager.CATSalesReportData,
                                            Optional ByVal reprint As Boolean = False) As String

        Dim reportLines As New System.Collections.Generic.List(Of String)
        ' Becomes False after the first section, so the title and terminal header print once per
        ' report rather than once per payment type.
        Dim firstRecord As Boolean = True
        Dim termString As String = ""
        Dim sprwString As String = ""
        '端末番号とSPRWIDを取得しておく
        '情報がない場合は帳票上の印字項目毎見出しを印字しない
        For Each it As DataManager.CATSalesReportData In csr
            ' Keeps the first non-empty TermNo found in any record. The header then prints one
            ' terminal number even if the records differ, and prints an empty value if none has
            ' one.
            If it.TermNo <> "" AndAlso termString = "" Then
                termString = it.TermNo
            End If

            If termString <> "" AndAlso sprwString <> "" Then
                Exit For
            End If
        Next
        '取引区分毎の集計データ
        For Each [cType] As DataManager.CATSalesReportData In csr
            ' The narrow layout uses slash-separated timestamps and shows no SPRW/upstream ID. The
            ' 80 mm branch adds an output time and per-brand ID lines.
            If Not _Paper80 Then
                If firstRecord Then
                    firstRecord = False
                    reportLines.Add("{V2}" & "クレジット取引レポート (" & If([cType].ReportType = 1, "中間計", " 締切 ") & "){}")
                    reportLines.Add("")
                    reportLines.Add(String.Format("精算機番号：{0}", My.MySettings.Default.TerminalID))
                    reportLines.Add(String.Format("端末番号：{0}", termString))
                    reportLines.Add("")
                Else
                    reportLines.Add("")
                End If
                reportLines.Add("■" & PaymentMethodUtil.GetName([cType].PaymentType))
                reportLines.Add("集計開始：" & [cType].CollectStart.ToString("yyyy/MM/dd HH:mm:ss"))
                reportLines.Add("集計終了：" & [cType].CollectEnd.ToString("yyyy/MM/dd HH:mm:ss"))
                reportLines.Add("")
            Else
                '80パラ用
                If firstRecord Then
                    firstRecord = False
                    reportLines.Add("{V2}精算機 クレジット取引レポート（" & If([cType].ReportType = 1, "中間計", "締切") & "）{}")
                    reportLines.Add("")
                    reportLines.Add(String.Format("精算機番号：{0}", My.MySettings.Default.TerminalID))
                    reportLines.Add(String.Format("端末番号：{0}", termString))
                    reportLines.Add("出力日時：" & Now.ToString("yyyy年MM月dd日 HH時mm分ss秒"))
                    reportLines.Add("")
                Else
                    reportLines.Add("")
                End If

                reportLines.Add("■" & PaymentMethodUtil.GetName([cType].PaymentType))
                ' Only Edy and nanaco label SprwID as an upstream terminal number, and only WAON
                ' labels it SPRWID. Every other payment type prints no ID line.
                If [cType].PaymentType = PaymentMethod.Edy OrElse [cType].PaymentType = PaymentMethod.Nanaco Then
                    reportLines.Add(String.Format("上位端末番号：{0}", [cType].SprwID))
                ElseIf [cType].PaymentType = PaymentMethod.Waon Then
                    reportLines.Add(String.Format("SPRWID：{0}", [cType].SprwID))
                End If
                reportLines.Add("集計開始：" & [cType].CollectStart.ToString("yyyy年MM月dd日 HH時mm分ss秒"))
                reportLines.Add("集計終了：" & [cType].CollectEnd.ToString("yyyy年MM月dd日 HH時mm分ss秒"))
                reportLines.Add("")
            End If
            'Kid毎データ
            For Each it As DataManager.CATCollectData In [cType].CollectDatas
                If it.Kid <> 0 Then
                    ' "D3" zero-pads the KID to three digits, for example Kid 7 prints "KID：007".
                    reportLines.Add("KID：" & it.Kid.ToString("D3"))
                    reportLines.Add(If(it.CardCode <> "", "(" & it.CardCode & ")", "") & it.CardName)
                    ' Count is right-aligned in 3 columns and the amount in 10 with thousands
                    ' separators. For example, 5 and 12345 give "  5件     12,345円" after the 12
                    ' leading spaces.
                    reportLines.Add(String.Format("            {0,3:0}件 {1,10:#,0}円", it.SalesCount, it.SalesTotal))
                ElseIf it.CardName = "" Then
                    reportLines.Add("")
                ElseIf it.CardName.IndexOf("ポイント") >= 0 OrElse it.CardName.IndexOf("ﾎﾟｲﾝﾄ") >= 0 Then
                    reportLines.Add(it.CardName)
                    ' For point rows, SalesCount and SalesTotal are both printed with the "Ｐ"
                    ' unit, and the total is wrapped in parentheses on the right.
                    reportLines.Add(Line(0, String.Format("{0,10:#,0} Ｐ", it.SalesCount), 30, "(" & String.Format("{0,10:#,0} Ｐ)", it.SalesTotal)))
                Else
                    reportLines.Add(Line(0, it.CardName, 30, String.Format("{0,3:0}件 {1,10:#,0}円", it.SalesCount, it.SalesTotal)))
                End If
            Next
            ' The Edy center-success line is appended after that section's rows, once per Edy
            ' section.
            If [cType].PaymentType = PaymentMethod.Edy Then
                reportLines.Add("Edyセンタ通信に成功しました")
            End If
        Next
        If reprint Then
            reportLines.Add("")
            reportLines.Add(Line(0, "", 47, "{V2}（再印字）{}"))
        End If

        reportLines.Add("")
        reportLines.Add("{CUT}")

        ' Lines are joined with the "{LF}" tag rather than a real newline, so the printer side
        ' must interpret the tag.
        Return String.Join("{LF}", reportLines.ToArray)
    End Function

    ''' <summary>
    ''' Empty overridable hook, so calling it on this class prints nothing.
    ''' </summary>
    Public Overridable Sub CATPrintReadValue(ByVal td As TransactionData)

    End Sub
    ''' <summary>
    ''' Formats a balance-inquiry slip from td.CreditTran, which must not be Nothing because its
    ''' members are read without a check. Non-Edy methods keep the generic card-number and balance
    ''' labels, while Edy swaps in Edy-specific wording.
    ''' </summary>
    Protected Function CATFormatReadValue(ByVal td As TransactionData) As String

        Dim ret As New System.Collections.Generic.List(Of String)


        Dim headerString As String = "カード番号"
        Dim balanceString As String = "残高"
        Dim isEdy As Boolean = (td.PaymentMethod = PaymentMethod.Edy)

        Select Case td.PaymentMethod
            Case PaymentMethod.Edy
                headerString = "Edy番号"
                balanceString = "Edy残高"
            Case Else
        End Select

        If Not _Paper80 Then
            ' The title is centered in 32 SJIS byte columns by Util.CenteringSJIS, so full-width
            ' characters count double.
            ret.Add(Util.CenteringSJIS(PaymentMethodUtil.GetName(td.PaymentMethod) & "残高照会", 32))
            With td.CreditTran
                ret.Add(Line(0, "加盟店名", 32, .MerchantName))
                ' The phone row is omitted when MerchantTelNo is empty, and balance and point rows
                ' are likewise skipped when blank. The slip therefore shrinks to the fields the
                ' terminal returned.
                If td.CreditTran.MerchantTelNo <> "" Then
                    ret.Add(Line(0, "加盟店TEL", 32, .MerchantTelNo))
                End If
                ret.Add(Line(0, "ご利用日", 32, .TrnDate.ToString))
                ret.Add(Line(0, headerString, 32, .MemberCode))
                ' AfterBalance is trimmed before the test, so a whitespace-only balance is treated
                ' as missing. TotalPoint is compared untrimmed.
                If .AfterBalance.Trim <> "" Then
                    ret.Add(Line(0, balanceString, 32, .AfterBalance))
                End If
                If .TotalPoint <> "" Then
                    ret.Add(Line(0, "ポイント", 32, .TotalPoint))
                End If
            End With
        Else
            ' On 80 mm paper, Edy gets its own receipt title with a leading blank line, plus
            ' upstream terminal ID, unique ID and transaction-type rows that other brands do not
            ' print.
            If isEdy Then
                ret.Add("")
                ret.Add(Util.CenteringSJIS("Edy残高照会レシート", 42))
            Else
                ret.Add(Util.CenteringSJIS(PaymentMethodUtil.GetName(td.PaymentMethod) & "残高照会", 42))
            End If
            With td.CreditTran
                ret.Add(Line(0, "加盟店名", 42, .MerchantName))
                If td.CreditTran.MerchantTelNo <> "" Then
                    ret.Add(Line(0, "加盟店TEL", 42, .MerchantTelNo))
                End If
                ret.Add(Line(0, "照会日時", 42, .TrnDate.ToString))

                If isEdy Then
                    ret.Add(Line(0, "上位端末ID", 42, .TerminalNo))
                    ret.Add(Line(0, "ユニークID", 42, .UniqueId))
                    ret.Add(Line(0, "取引種別", 42, "残高照会"))
                End If

                ret.Add(Line(0, headerString, 42, .MemberCode))
                If .AfterBalance.Trim <> "" Then
                    ret.Add(Line(0, balanceString, 42, .AfterBalance))
                End If
                If .TotalPoint <> "" Then
                    ret.Add(Line(0, "ポイント", 42, .TotalPoint))
                End If
            End With
        End If

        ' The terminal ID footer is shared by both layouts.
        ret.Add("")
        ret.Add(String.Format("精算機番号：{0}", My.MySettings.Default.TerminalID))
        ret.Add("{CUT}")

        Return String.Join("{LF}", ret.ToArray)
    End Function

    Public Overridable Sub CATPrintError(ByVal td As TransactionData)

    End Sub
    ''' <summary>
    ''' Formats the failure slip ("障害伝票") from td.CreditTran. It lists failure info lines, non-zero
    ''' result codes, a non-empty error code, the wrapped error message and, if requested, the
    ''' help-desk text. The 80 mm branch prefixes every line with five spaces and also prints the
    ''' payment method and billed amount.
    ''' </summary>
    Protected Function CATFormatError(ByVal td As TransactionData) As String

        Dim ret As New System.Collections.Generic.List(Of String)
        ' Used by both branches' shared footer, so even the narrow layout's closing lines start
        ' with five spaces.
        Dim spaces As String = Space(5)
        If Not _Paper80 Then
            With td.CreditTran
                ret.Add("        {VH2}障害伝票{}")
                ret.Add("")
                ret.Add(td.CreditTran.TrnDate.ToString("yyyy年MM月dd日 HH時mm分"))
                ret.Add("")
                ' FAILURE_INFO is optional, and when it is Nothing that block is simply skipped.
                If .FAILURE_INFO IsNot Nothing Then
                    For Each str As String In .FAILURE_INFO
                        ret.Add(str)
                    Next
                End If
                ' Zero result codes and an empty error code are treated as "no value" and not
                ' printed, so a real code of 0 cannot appear on the slip.
                If .ResultCode <> 0 Then
                    ret.Add(String.Format("結果コード：{0}", .ResultCode))
                End If
                If .ResultCodeExtended <> 0 Then
                    ret.Add(String.Format("結果拡張コード：{0}", .ResultCodeExtended))
                End If
                If .ErrorCode <> "" Then
                    ret.Add(String.Format("エラーコード：{0}", .ErrorCode))
                End If
                ret.Add("")
                ' Splits on CRLF only, so a message using bare LF stays one logical line and is
                ' wrapped purely by width.
                Dim msgs As String() = Split(.ErrorMsg, Constants.vbCrLf)
                For Each msg As String In msgs
                    ' Each message line is cut into chunks of Util.SubStrSJIS(msg, 0, 32), and
                    ' each chunk is removed from the front of msg until only whitespace is left. A blank or
                    ' whitespace-only line prints nothing.
                    While (Util.LenBSJIS(msg.Trim()) > 0)
                        Dim subMsg As String = Util.SubStrSJIS(msg, 0, 32)
                        msg = msg.Substring(subMsg.Length)
                        ret.Add(subMsg)
                    End While
                Next
                If td.CreditTran.PrintHelpDesc Then
                    ' The setting is split on the two-character sequence backslash-n, not on a
                    ' newline character. Each resulting piece prints as its own line.
                    Dim descs() As String = My.MySettings.Default.CATHelpDesc.Split(New String() {"\n"}, StringSplitOptions.None)
                    ret.Add("")
                    ret.Add(String.Format("端末識別番号：{0}", My.MySettings.Default.CATTerminalNo))
                    ret.Add("")
                    For Each desc As String In descs
                        ret.Add(desc)
                    Next
                End If
            End With
        Else
            With td.CreditTran
                ret.Add(spaces & "          {VH2}障害伝票{}")
                ret.Add(spaces)
                ret.Add(spaces & td.CreditTran.TrnDate.ToString("yyyy年MM月dd日 HH時mm分"))
                ret.Add(spaces)
                If .FAILURE_INFO IsNot Nothing Then
                    For Each str As String In .FAILURE_INFO
                        ret.Add(spaces & str)
                    Next
                End If

                ret.Add(String.Format(spaces & "支払方法：{0}", PaymentMethodUtil.GetName(td.PaymentMethod)))
                ' Billed amount uses a minimum 5-column field with separators, for example 1200
                ' prints as "1,200円".
                ret.Add(String.Format(spaces & "請求金額：{0,5:#,0}円", td.BilledAmount))
                ret.Add(spaces)

                If .ResultCode <> 0 Then
                    ret.Add(String.Format(spaces & "結果コード：{0}", .ResultCode))
                End If

                If .ResultCodeExtended <> 0 Then
                    ret.Add(String.Format(spaces & "結果拡張コード：{0}", .ResultCodeExtended))
                End If

                If .ErrorCode <> "" Then
                    ret.Add(String.Format(spaces & "エラーコード：{0}", .ErrorCode))
                End If

                ret.Add(spaces)

                'ErrorMsg の 改行を反映→複数行に変更（前から空白がオフ）
                Dim msgs As String() = Split(.ErrorMsg, Constants.vbCrLf)
                For Each msg As String In msgs
                    While (Util.LenBSJIS(msg.Trim()) > 0)
                        ' Same chunking as the narrow layout, but 38 units wide, since the
                        ' five-space prefix takes part of the 80 mm line.
                        Dim subMsg As String = Util.SubStrSJIS(msg, 0, 38)
                        msg = msg.Substring(subMsg.Length)
                        ret.Add(spaces & subMsg)
                    End While
                Next

                If td.CreditTran.PrintHelpDesc Then
                    Dim descs() As String = My.MySettings.Default.CATHelpDesc.Split(New String() {"\n"}, StringSplitOptions.None)
                    ret.Add(spaces)
                    ret.Add(spaces & String.Format("端末識別番号：{0}", My.MySettings.Default.CATTerminalNo))
                    ret.Add(spaces)
                    For Each desc As String In descs
                        ret.Add(spaces & desc)
                    Next
                End If
            End With
        End If
        ret.Add(spaces)
        ret.Add(String.Format(spaces & "精算機番号：{0}", My.MySettings.Default.TerminalID))
        ret.Add(spaces)
        ' The store-copy label is passed to Line with width 47 and an empty left side, to push it
        ' to the right edge.
        ret.Add(Line(0, "", 47, "{V2}加盟店控え{}"))
        ret.Add(spaces)
        ret.Add("{CUT}")

        Return String.Join("{LF}", ret.ToArray)
    End Function

    Public Overridable Sub PrintGateHostTicket(ByVal list As IEnumerable(Of PMHost.RoomInfo))

    End Sub

    ''' <summary>
    ''' Builds an exit ticket with check-in and check-out times, the wristband number and a JAN
    ''' barcode derived from the room number.
    ''' </summary>
    Protected Function FormatGateHostTicket(ByVal ri As PMHost.RoomInfo) As String

        Dim ret As New System.Collections.Generic.List(Of String)

        ' Room numbers are padded to at least four digits, for example "12" becomes "0012".
        ' PadLeft never truncates, so longer numbers keep their length.
        Dim roomNum As String = ri.RoomNumber.Trim().PadLeft(4, "0"c)
        If (My.MySettings.Default.RequireCheckDigit) Then
            ' With the setting on, an extra check digit from Util.GetSparesortCheckDigit is
            ' appended, giving five characters for a four-digit room.
            roomNum &= Util.GetSparesortCheckDigit(roomNum)
        End If
        ' The value is padded to seven digits and then gets a JAN check digit, giving the 8-digit
        ' JAN-8 form. For example, "0012" becomes "0000012" plus its check digit when the setting
        ' is off, or "0012" plus the digit, padded to seven, plus the JAN digit when on.
        roomNum = roomNum.PadLeft(7, "0"c)
        roomNum &= Util.GetJanCheckDigit(roomNum)

        ret.Add("{H2}" & AlignText("- 退館レシート -", True, "C") & "{}")
        ret.Add("")
        ret.Add("入館 " & ri.CheckIn.ToString("yyyy年MM月dd日 HH時mm分"))
        ret.Add("退館 " & ri.CheckOut.ToString("yyyy年MM月dd日 HH時mm分"))
        ' The wristband line prints the raw RoomNumber, untrimmed and unpadded, while the barcode
        ' uses the normalized value.
        ret.Add("リストバンドNo." & ri.RoomNumber)
        ret.Add("")
        ret.Add("{JAN:" & roomNum & "}")

        ret.Add("")
        ret.Add(String.Format("精算機番号：{0}", My.MySettings.Default.TerminalID))
        ret.Add("{CUT}")

        Return String.Join("{LF}", ret.ToArray)

    End Function

    Public Overridable Sub PrintMoneyCollectAfterNearEndMessage(ByVal msg As String)

    End Sub

    ''' <summary>
    ''' Only the 80 mm layout gets the low-cash warning title, terminal ID, time and msg. On narrow
    ''' paper the result is just a blank line and a cut, so msg is not printed.
    ''' </summary>
    Protected Function FormatMoneyCollectAfterNearEndMessage(ByVal msg As String) As String

        Dim ret As New System.Collections.Generic.List(Of String)

        If _Paper80 Then
            ret.Add("{VH2}精算機　在高不足警告{}")
            ret.Add("")
            ret.Add(String.Format("精算機番号：{0}", My.MySettings.Default.TerminalID))
            ret.Add(Now.ToString("yyyy年MM月dd日 HH時mm分"))
            ret.Add("")
            ret.Add(msg)
        End If
        ret.Add("")
        ret.Add("{CUT}")
        Return String.Join("{LF}", ret.ToArray)
    End Function

    ''' <summary>
    ''' Returns the formatted error receipt text without printing it.
    ''' </summary>
    Public Overridable Function ErrorReceipt(ByVal td As TransactionData) As String
        Return ErrorReceiptFormat(td)
    End Function

    Public Overridable Sub PrintErrorReceipt(ByVal td As TransactionData)

    End Sub

    ''' <summary>
    ''' Builds the hand-to-staff error receipt. The header, date and error code come first, then
    ''' optional e-money details, then payment facts. A guidance block is chosen by outcome:
    ''' completed, contactless e-money, card needing a result check, or anything else.
    ''' </summary>
    Protected Function ErrorReceiptFormat(ByVal td As TransactionData) As String
        Dim ret As New System.Collections.Generic.List(Of String)
        ' For contactless e-money with terminal data, the big failure header is replaced by
        ' terminal details printed further down.
        Dim noHeader As Boolean = (PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) AndAlso td.CreditTran IsNot Nothing)

        Dim spaces As String = Space(5)

        DeviceManager.GetCreditTerminal()

        ret.Add("{V2}このレシートを係員にお渡しください{}")
        ret.Add("")
        ' The card-terminal transaction time is preferred, and td.ErrorDate is used when there is
        ' no terminal data.
        If td.CreditTran IsNot Nothing Then
            ret.Add(td.CreditTran.TrnDate.ToString("yyyy年MM月dd日 HH時mm分"))
        Else
            ret.Add(td.ErrorDate.ToString("yyyy年MM月dd日 HH時mm分"))
        End If

        ret.Add("")
        If Not noHeader Then
            ret.Add(spaces & "        {VH2}障害伝票{}")
        End If

        ret.Add("")
        ret.Add("ｴﾗｰｺｰﾄﾞ:" & td.ErrorCode)
        ret.Add("")
        ret.Add(td.ErrorMessage)
        ret.Add("")
        ret.Add("-----------------------------------------")

        If noHeader Then
            With td.CreditTran
                ' This writes td.PaymentMethod into the caller's CreditTran as a side effect
                ' before the details are printed.
                .Method = td.PaymentMethod
                ' Terminal details and their separator are printed only when a terminal number was
                ' recorded.
                If .TerminalNo IsNot Nothing AndAlso .TerminalNo <> "" Then
                    EmoneyInfo(td.CreditTran, td.CreditTran.Method, ret)
                    ret.Add("")
                    ret.Add("-----------------------------------------")
                End If
            End With
        End If
        ret.Add("")
        ret.Add("・決済日時：" & td.StartTime.ToString("yyyy/MM/dd HH:mm:ss"))
        ' MultiIF transactions are shown under the credit card name rather than their own.
        If td.PaymentMethod = PaymentMethod.MultiIF Then
            ret.Add("・支払方法：" & PaymentMethodUtil.GetName(PaymentMethod.CreditCard))
        Else
            ret.Add("・支払方法：" & PaymentMethodUtil.GetName(td.PaymentMethod))
        End If
        ret.Add("・請求金額：" & td.BilledAmount.ToString("#,0") & "円")
        ret.Add("")
        ret.Add("-----------------------------------------")

        ' A completed result wins over every other branch, so the receipt says the sale is already
        ' registered even for e-money or card errors.
        If td.Result = TransactionResult.Completed Then

            ret.Add("精算機では会計登録済みです")
            ret.Add("有人ﾚｼﾞで会計登録する必要はありません")

        ElseIf PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) Then
            ' Reads the current transaction from the DataManager singleton, not td. The advice
            ' therefore reflects the terminal's latest state, which can differ from the td passed
            ' in.
            Dim ctNew As CreditTransactionData = DataManager.GetInstance().TransactionData.CreditTran
            ' With no current terminal data, the receipt only suggests a possible terminal
            ' disconnection and asks staff to run the settlement check.
            If ctNew Is Nothing Then
                ret.Add("精算機とクレジット端末の切断の")
                ret.Add("可能性があります。")
                ret.Add("接続の確認後、決済成立確認を行ない")
                ret.Add("決済の状況を確認してください。")
            Else
                ' Result-check-required takes priority over the processing-incomplete state. Only
                ' one of the three messages is printed.
                If td.IsCATResultCheckRequired Then
                    ret.Add("ｸﾚｼﾞｯﾄ端末でエラーが発生しました")
                    ret.Add("")
                    ret.Add("精算機の会計は未登録ですが、")
                    ret.Add(PaymentMethodUtil.GetName(td.PaymentMethod) & "の決済は成立している")
                    ret.Add("可能性があります。")
                    ret.Add("")
                    ret.Add("「決済成立確認」ボタンを押して、")
                    ret.Add("決済状況の確認をしてください。")
                ElseIf ctNew.IsProcessingIncomplete Then
                    ret.Add("取引が不明な状態で終了しました。")
                    ret.Add("")
                    ret.Add("残高照会を行い、カードの残高を")
                    ret.Add("確認してください。")
                    ret.Add("")
                    ret.Add("本伝票に印字された取引前残高と")
                    ret.Add("残高照会の結果が一致する場合は、")
                    ret.Add("有人レジにて会計をしてください。")
                    ret.Add("")
                    ret.Add("結果が異なる場合は、取引は成立して")
                    ret.Add("います。")
                    ret.Add("")
                    ret.Add("残高照会にてエラーが発生する場合は、")
                    ret.Add("ご契約会社様へ必ず問い合わせを")
                    ret.Add("行ってください。")
                    ret.Add("")
                    ret.Add("不明な点がある場合は、")
                    ret.Add("GMO-FGヘルプデスクへ連絡ください。")
                    ret.Add("TEL:0120-044-877")
                ElseIf td.ErrorMessage <> ctNew.ErrorMsg Then
                    ret.Add(ctNew.ErrorMsg)
                End If
            End If
        ElseIf PaymentMethodUtil.IsCardPayment(td.PaymentMethod) Then
            ' For card payments without a required result check, this branch adds nothing, so no
            ' registration guidance is printed.
            If td.IsCATResultCheckRequired Then
                Dim cardName As String = "ｸﾚｼﾞｯﾄ"
                Select Case td.PaymentMethod
                    Case PaymentMethod.DebitCard
                        cardName = "Jﾃﾞﾋﾞｯﾄ"
                    Case Else
                End Select
                ret.Add("")
                ret.Add("・ｸﾚｼﾞｯﾄ端末でエラーが発生しました")
                ret.Add("")
                ret.Add("　精算機の会計は未登録ですが、")
                ret.Add("　" & cardName & "の決済は成立している")
                ret.Add("　可能性があります。")
                ret.Add("")
                ret.Add("　「決済成立確認」ボタンを押して、")
                ret.Add("　決済状況の確認をしてください。")
                ' The MultiIF method name is omitted here, matching the credit-card substitution
                ' used above.
                If td.PaymentMethod <> PaymentMethod.MultiIF Then
                    ret.Add("　支払方法：" & PaymentMethodUtil.GetName(td.PaymentMethod))
                End If
            End If
        Else
            ' Cash and any other non-card methods fall through to "not registered, settle at the
            ' staffed register".
            ret.Add("精算機では会計未登録です")
            ret.Add("有人レジにて会計登録をしてください")
        End If

        Select Case td.Result
            Case Else
        End Select

        ret.Add("")
        ret.Add("精算機番号：" & My.MySettings.Default.TerminalID)
        ret.Add("")
        ret.Add(Line(0, "", 47, "{V2}加盟店控え{}"))
        ret.Add("")
        ret.Add("{CUT}")

        Return String.Join("{LF}", ret.ToArray)
    End Function

    ''' <summary>
    ''' 印字待ちの伝票を印字し、成功したら処理完了とする
    ''' </summary>
    ''' <param name="ct"></param>
    ''' <param name="pm"></param>
    ''' <remarks></remarks>
    Public Overridable Sub PrintProcessingIncompleteReceipt(ct As CreditTransactionData, pm As PaymentMethod)

    End Sub

    ''' <summary>
    ''' Builds the e-money "processing incomplete" receipt. It shows the balance before the
    ''' transaction, the current balance and the charge, then step-by-step rules for staff to decide
    ''' "会計済" or "未会計" from how the balance changed.
    ''' </summary>
    Public Function ProcessingIncompleteReceipt(ct As CreditTransactionData, pm As PaymentMethod) As String
        Logger.WriteTrace("DEBUG", "ProcessingIncompleteReceipt")

        Dim ret As New List(Of String)
        Dim pos As Integer = 0
        Dim width As Integer = 42

        ' A blank or whitespace-only balance is treated as 0 so CInt does not fail on it, for
        ' example "1500" gives "1,500円". A non-numeric value would still throw from CInt.
        Dim before As String = CInt(If(ct.BeforeBalance.Trim() = "", "0", ct.BeforeBalance)).ToString("#,0") & "円"
        Dim after As String = CInt(If(ct.AfterBalance.Trim() = "", "0", ct.AfterBalance)).ToString("#,0") & "円"
        Dim charge As String = ct.ChargeAmount.ToString("#,0") & "円"

        ret.Add("")
        ret.Add("  　  {V2}※電子マネー障害レシート※{}")
        ret.Add("")
        ret.Add("出力日時 " & Now.ToString("yyyy/MM/dd HH:mm:ss"))
        ret.Add("")
        ret.Add(PaymentMethodUtil.GetName(pm) & "の決済成立が")
        ret.Add("確認できませんでした。")
        ret.Add("")
        ret.Add("決済前残高が取得できなかったか")
        ret.Add("ｴﾗｰ発生後、残高照会を行う前に")
        ret.Add("お客様が残高のチャージ又は")
        ret.Add("別端末での残高の利用を行った")
        ret.Add("可能性があります。")
        ret.Add("")
        ' Blank balances print "未取得" in the summary rows, but the guidance text below always
        ' embeds the after value, which shows "0円" when AfterBalance was blank.
        If ct.BeforeBalance.Trim() = "" Then
            ret.Add(Line(pos, "決済前残高", width, "未取得"))
        Else
            ret.Add(Line(pos, "決済前残高", width, before))
        End If
        If ct.AfterBalance.Trim() = "" Then
            ret.Add(Line(pos, "現在残高", width, "未取得"))
        Else
            ret.Add(Line(pos, "現在残高", width, after))
        End If
        ' ChargeAmount is formatted directly with separators. Unlike the balances, it is not
        ' parsed from text.
        ret.Add(Line(pos, "決済金額", width, charge))
        ret.Add("")
        ret.Add("お客様へエラー発生後の")
        ret.Add("利用状況を確認してください。")
        ret.Add("")
        ret.Add("■決済前残高が「未取得」の場合")
        ret.Add("")
        ret.Add("　お客様から決済前の残高をお聞きして")
        ret.Add("　残高が減少している場合は「会計済」ﾎﾞﾀﾝを")
        ret.Add("　おしてください。減少していない場合は")
        ret.Add("　{BD}「未会計」{}ﾎﾞﾀﾝを押し")
        ret.Add("　有人レジでお会計をしてください。")
        ret.Add("")
        ret.Add("■お客様が残高をチャージしていた場合")
        ret.Add("")
        ret.Add("　【決済前残高+ﾁｬｰｼﾞ額-")
        ret.Add("　決済金額】が現在残高" & after & "と")
        ret.Add("　一致する場合は画面の")
        ret.Add("　{BD}「会計済」{}ﾎﾞﾀﾝをおしてください。")
        ret.Add("")
        ret.Add("　【決済前残高+ﾁｬｰｼﾞ額】が")
        ret.Add("　現在残高の" & after & "と一致する")
        ret.Add("  場合は精算機画面の")
        ret.Add("　{BD}「未会計」{}ﾎﾞﾀﾝを押し")
        ret.Add("　有人レジでお会計をしてください。")
        ret.Add("")
        ret.Add("■お客様が残高を利用していた場合")
        ret.Add("")
        ret.Add("　【決済前残高-利用額-")
        ret.Add("　決済金額】が現在残高" & after & "と")
        ret.Add("　一致する場合は精算機画面の")
        ret.Add("　{BD}「会計済」{}ﾎﾞﾀﾝをおしてください。")
        ret.Add("")
        ret.Add("　【決済前残高-利用額】が")
        ret.Add("　現在残高の" & after & "と一致する")
        ret.Add("  場合は精算機画面の")
        ret.Add("　{BD}「未会計」{}ﾎﾞﾀﾝを押し")
        ret.Add("　有人レジでお会計をしてください。")
        ret.Add("")
        ret.Add("■お客様が残高のﾁｬｰｼﾞと利用をしていた場合")
        ret.Add("")
        ret.Add("　【決済前残高+ﾁｬｰｼﾞ額-")
        ret.Add("　利用額-決済金額】が")
        ret.Add("  現在残高" & after & "と一致する場合は")
        ret.Add("  精算機画面の{BD}「会計済」{}ﾎﾞﾀﾝを")
        ret.Add("　おしてください。")
        ret.Add("")
        ret.Add("　【決済前残高+ﾁｬｰｼﾞ額-")
        ret.Add("　利用額】が現在残高の" & after & "と")
        ret.Add("　一致する場合は精算機画面の")
        ret.Add("　{BD}「未会計」{}ﾎﾞﾀﾝを押し")
        ret.Add("　有人レジでお会計をしてください。")
        ret.Add("")
        ret.Add("精算機番号：" & My.MySettings.Default.TerminalID)
        ret.Add("")
        ret.Add(Line(pos, "", 47, "{V2}加盟店控え{}"))
        ret.Add("")
        ret.Add("{CUT}")
        Return String.Join("{LF}", ret.ToArray)
    End Function

    Public Overridable Sub PrintSettlementIncompleteReceipt(td As TransactionData, pm As PaymentMethod)

    End Sub

    ''' <summary>
    ''' Builds the e-money "settlement not confirmed" receipt. It asks staff to retry the settlement
    ''' check and lists the transaction start time, the method name from pm and td.BilledAmount to
    ''' pass on when calling for help.
    ''' </summary>
    Public Function SettlementIncompleteReceipt(td As TransactionData, pm As PaymentMethod) As String
        Logger.WriteTrace("DEBUG", "SettlementIncompleteReceipt")

        Dim ret As New List(Of String)
        ret.Add(" 　   {V2}※電子マネー障害レシート※{}")
        ret.Add("")
        ret.Add("出力日時 " & Now.ToString("yyyy/MM/dd HH:mm:ss"))
        ret.Add("")
        ret.Add(PaymentMethodUtil.GetName(pm) & "の決済成立が")
        ret.Add("確認できませんでした。")
        ret.Add("ｸﾚｼﾞｯﾄ端末の画面を確認して")
        ret.Add("もう一度{BD}「決済成立確認」{}ボタンを")
        ret.Add("押してください。")
        ret.Add("")
        ret.Add("ｸﾚｼﾞｯﾄ端末の故障などで決済の")
        ret.Add("成立が確認できない場合は")
        ret.Add("ヘルプデスクに連絡して決済の")
        ret.Add("成立を確認してください。")
        ret.Add("")
        ret.Add("GMO-FGヘルプデスク")
        ret.Add("TEL 0120 - 044 - 877")
        ret.Add("")
        ret.Add("※※ヘルプデスクへは以下の情報を")
        ret.Add("伝えてください※※")
        ret.Add("")
        ret.Add("・端末識別番号：ｸﾚｼﾞｯﾄ端末に")
        ret.Add("    貼付されているシールに記載の")
        ret.Add("    １３桁の数字")
        ret.Add("　　※番号は以下のように")
        ret.Add("　　　区切られています。")
        ret.Add("   　　 00000-000-00000")
        ' The start time is marked as approximate ("周辺"), since the exact settlement moment is
        ' unknown.
        ret.Add("・決済日時：" & td.StartTime.ToString("yyyy/MM/dd HH:mm:ss") & "周辺")
        ret.Add("・支払い方法：" & PaymentMethodUtil.GetName(pm))
        ret.Add("・支払い金額：" & td.BilledAmount.ToString("#,0") & "円")
        ret.Add("")
        ret.Add("決済が成立している場合は")
        ret.Add("精算機画面の{BD}「会計済」{}ﾎﾞﾀﾝを")
        ret.Add("おしてください。")
        ret.Add("")
        ret.Add("決済が成立していない場合は")
        ret.Add("精算機画面の{BD}「復帰」{}ﾎﾞﾀﾝを押し")
        ret.Add("有人レジでお会計をしてください。")
        ret.Add("")
        ret.Add("")
        ret.Add("精算機番号：" & My.MySettings.Default.TerminalID)
        ret.Add("")
        ' The store-copy marker is placed the same way as on the other error receipts, before the
        ' final cut.
        ret.Add(Line(0, "", 47, "{V2}加盟店控え{}"))
        ret.Add("")
        ret.Add("{CUT}")

        Return String.Join("{LF}", ret.ToArray)
    End Function

End Class
