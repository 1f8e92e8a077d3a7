' Builds the text of a 領収書 (receipt) as one string of lines joined by "{LF}" tokens, with inline
' brace tokens such as {VH2}, {V2}, {CUT} and {JAN:...} left for whatever consumes the string.
' FormatRyoshusho80 writes the header part: number, date, amount, payment method, tax notes,
' proviso, company lines and slip number. It then passes the same list to ReceiptDetail80, which
' appends items, tax summary, payment, points, stamp-duty area, messages and terminal ID, before
' the cut token is added. ReceiptDetail80CyviVel fills a list in a similar way with a different
' tax layout and copy marks. All three methods derive "retry print" from the credit transaction's
' incomplete flags in the same way.
Imports SELNOTIA.PeripheralsIF

Partial Public MustInherit Class ReceiptPrinter

#Region "領収書印字データ作成"

    ''' <summary>
    ''' Lines are gathered in a list and joined only at the end, so the detail method can append to
    ''' the same list in place. The result has no real newlines; "{LF}" separates lines.
    ''' </summary>
    Protected Function FormatRyoshusho80(ByVal ri As PMHost.RoomInfo, ByVal td As TransactionData, ByVal ryi As PMHost.RyoshushoInfo) As String

        Dim res As New List(Of String)

        res.Add(StrDup(10, " ") & "{VH2}領 収 書{}")
        res.Add("")

        ' D9 zero-pads the receipt number to nine digits, e.g. 123 becomes "No.000000123". The
        ' date shown is the room's check-out date, not the current date.
        res.Add(Line(0, String.Format("No.{0:D9}", ryi.RyoshushoNo), 42, ri.CheckOut.ToString("yyyy年MM月dd日")))

        res.Add("")
        res.Add(StrDup(32, " ") & "様")

        res.Add(StrDup(2, " ") & StrDup(16, "─"))

        res.Add("")
        ' The billed amount comes from the transaction, not from RoomInfo. "#,0" groups thousands
        ' with no decimals, e.g. 12345 prints as "￥12,345-".
        res.Add(StrDup(9, " ") & "{VH2}" & String.Format("￥{0:#,0}-", td.BilledAmount) & "{}")
        res.Add(StrDup(4, " ") & StrDup(14, "─"))

        res.Add(Line(4, "お支払い方法：" & PaymentMethodUtil.GetName(td.PaymentMethod), 42, ""))

        res.Add("")
        ' The consumption tax and bath tax notes are printed only when nonzero. Both amounts come
        ' from RyoshushoInfo rather than being summed from the items.
        If ryi.TaxAmount <> 0 Then
            res.Add(StrDup(9, " ") & String.Format("内　消費税 \{0}-", ryi.TaxAmount.ToString("#,0")))
        End If
        If ryi.TotalBathTax <> 0 Then
            res.Add(StrDup(9, " ") & String.Format("内　入湯税 \{0}-", ryi.TotalBathTax.ToString("#,0")))
        End If

        res.Add("")
        ' The proviso line is omitted when it is an empty string. This comparison also treats
        ' Nothing as empty in VB.
        If ryi.Proviso <> "" Then
            res.Add(Line(2, "但 " + ryi.Proviso, 42, ""))
        End If

        res.Add("")
        res.Add(Line(0, "上記正に領収いたしました", 42, ""))

        res.Add("")
        ' Up to four company name lines are printed, and each blank one is skipped, so the header
        ' height varies with how many are set.
        If ryi.CorpName1 <> "" Then
            res.Add(Line(0, ryi.CorpName1, 42, ""))
        End If
        If ryi.CorpName2 <> "" Then
            res.Add(Line(0, ryi.CorpName2, 42, ""))
        End If
        If ryi.CorpName3 <> "" Then
            res.Add(Line(0, ryi.CorpName3, 42, ""))
        End If
        If ryi.CorpName4 <> "" Then
            res.Add(Line(0, ryi.CorpName4, 42, ""))
        End If

        res.Add(Line(0, String.Format("ﾚｼｰﾄNo.{0:D9}", td.SlipNo), 42, ""))
        res.Add("")
        res.Add("   " + StrDup(10, "-") + "領収書明細" + StrDup(10, "-") + "   ")

        ' Retry print applies only when a credit transaction exists and is either
        ' processing-incomplete or settlement-incomplete. A cash sale without a credit transaction
        ' therefore never gets the merchant-copy headings.
        Dim retryPrint As Boolean = td.CreditTran IsNot Nothing AndAlso (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete)
        Dim retryPrintEdy As Boolean = (td.PaymentMethod = PaymentMethod.Edy)

        ' In retry print, a merchant-copy title is added, followed by one sub-heading. Edy payment
        ' takes precedence over the two incomplete-state headings, and processing-incomplete is
        ' checked before settlement-incomplete.
        If retryPrint Then
            res.Add("")
            res.Add("        {VH2}加盟店控え{}")
            If retryPrintEdy Then
                res.Add("")
                res.Add("{VH2}Edyアラームレシート{}")
            Else
                If td.CreditTran.IsProcessingIncomplete Then
                    res.Add("")
                    res.Add("  {VH2}処理未了レシート{}")
                ElseIf td.CreditTran.IsSettlementIncomplete Then
                    res.Add("")
                    res.Add("{VH2}決済未完了レシート{}")
                End If
            End If
        End If

        res.Add("")

        ' The detail lines are appended to res in place. Everything after this call comes after
        ' the full detail block.
        ReceiptDetail80(res, ri, td)

        ' The cut token is added last, so it follows every detail and footer line.
        res.Add("{CUT}")

        Return String.Join("{LF}", res.ToArray)
    End Function


    ''' <summary>
    ''' Appends the detail block for FormatRyoshusho80. buf must already hold the header lines;
    ''' nothing is returned, and each line is added to buf.
    ''' </summary>
    Private Sub ReceiptDetail80(ByRef buf As List(Of String), ByVal ri As PMHost.RoomInfo, ByVal td As TransactionData)

        Dim containsReducedTaxItem As Boolean
        Dim notEmpty As Boolean

        ' Each item name is trimmed and written back to item.Name. Items whose trimmed name is
        ' empty are skipped entirely, and notEmpty records whether any line was printed.
        For Each item In ri.Items
            item.Name = item.Name.Trim
            If item.Name <> "" Then
                notEmpty = True
                ' On SPARESORT systems the item's time in HH:mm form is placed before the name,
                ' e.g. "14:05 Massage". This is done only for non-negative prices.
                If SystemType.IsSPARESORT AndAlso item.Price >= 0 Then
                    item.Name = item.Time.ToString("HH:mm") + " " & item.Name       '利用項目の行頭に時刻を付加する
                End If

                ' The printed price excludes bath tax, which gets its own line below. For example,
                ' Price 1650 with BathTax 150 prints 1,500.
                Dim uPrice As Integer = item.Price - item.BathTax
                Dim m As String
                ' With reduced tax enabled, positive-price items show a tag in parentheses. It
                ' holds the tax type (1 外, 2 内, 3 非, otherwise blank), "*" if reduced tax applies,
                ' and the price padded to 9 characters. For example: "(外*   \1,500)". The literal
                ' "\\" in the format string emits a single backslash before the number.
                If ri.EnabledReducedTax AndAlso item.Price > 0 Then
                    containsReducedTaxItem = containsReducedTaxItem Or item.ApplyReducedTax
                    m = String.Format("({0}{1}{2})", If(item.TaxType = 1, "外", If(item.TaxType = 2, "内", If(item.TaxType = 3, "非", "  "))), If(item.ApplyReducedTax, "*", " "), uPrice.ToString("\\#,0").PadLeft(9))
                    ' Single-quantity items and the "割引金額" line are printed on one line. Other
                    ' items get a name line plus a unit-price line. The unit price uses floating
                    ' division rounded by "#,0", e.g. 1000 / 3 prints "@333 ×   3".
                    If item.Amount.IsRange(0, 1) OrElse item.Name = "割引金額" Then
                        buf.Add(Line(0, item.Name, 42, m))
                    Else
                        buf.Add(Line(0, item.Name, 42, ""))
                        buf.Add(Line(6, String.Format("{0}×{1,4}", ("@" & (uPrice / item.Amount).ToString("#,0")).PadLeft(9), item.Amount), 42, m))
                    End If
                Else
                    ' Without reduced tax, or for zero or negative prices, no tax tag is shown.
                    ' Only the bath-tax-excluded price is printed, with 41 passed to Line instead
                    ' of 42.
                    If item.Amount.IsRange(0, 1) Then
                        buf.Add(Line(0, item.Name, 41, uPrice.ToString("\\#,0")))
                    Else
                        buf.Add(Line(0, item.Name, 41, ""))
                        buf.Add(Line(20, String.Format("×{0,4}", item.Amount), 41, uPrice.ToString("\\#,0").PadLeft(9)))
                    End If
                End If
                ' When an item carries bath tax, an indented "内入湯税" line shows it in parentheses
                ' under that item.
                If item.BathTax <> 0 Then
                    buf.Add(Line(6, "内入湯税", 42, "(" & item.BathTax.ToString("\\#,0").PadLeft(12) & ")"))
                End If
            End If
        Next

        ' The reduced-rate footnote is printed once, and only if at least one printed
        ' positive-price item had ApplyReducedTax while reduced tax was enabled.
        If containsReducedTaxItem Then
            buf.Add(Line(0, "", 41, String.Format("*印は軽減税率({0,2}%)適用商品", ri.ReducedTaxRate)))
        End If

        If notEmpty Then
            buf.Add("")
        End If

        ' Outside SPARESORT, category totals are listed whenever any of them is nonzero, and each
        ' zero category is skipped. Otherwise a subtotal is printed, except on STANDALONE systems.
        ' The subtotal is BilledAmount minus both outside taxes, e.g. 11,000 − (1,000 + 0) =
        ' 10,000.
        If Not (My.MySettings.Default.SystemType = "SPARESORT") AndAlso (ri.TotalOtherCharge <> 0 OrElse ri.TotalRoomCharge <> 0 OrElse ri.TotalFoodCharge <> 0) Then

            If ri.TotalOtherCharge <> 0 Then
                buf.Add(Line(0, "登録料金", 41, ri.TotalOtherCharge.ToString("\\#,0")))
            End If
            If ri.TotalRoomCharge <> 0 Then
                buf.Add(Line(0, "部屋料金", 41, ri.TotalRoomCharge.ToString("\\#,0")))
            End If
            If ri.TotalFoodCharge <> 0 Then
                buf.Add(Line(0, "飲食料金", 41, ri.TotalFoodCharge.ToString("\\#,0")))
            End If
            buf.Add("")
        Else
            If Not SystemType.IsSTANDALONE Then
                buf.Add(Line(0, "小計金額", 41, (ri.BilledAmount - (ri.NormalOutsideTax + ri.ReducedOutsideTax)).ToString("\\#,0")))
                buf.Add("")
            End If
        End If

        ' The reduced-tax layout always prints the normal-rate target amount, even when it is 0.
        ' It prints the normal tax lines only for a positive target, and each outside or inside
        ' line only when nonzero.
        If ri.EnabledReducedTax Then '軽減税率対応

            Dim s As String = String.Format("(   {0})", ri.NormalTaxTargetAmount.ToString("\\#,0").PadLeft(9))
            buf.Add(Line(0, String.Format("{0,2}%対象額", ri.NormalTaxRate), 42, s))

            If ri.NormalTaxTargetAmount > 0 Then
                Dim normalTaxLabel As String = String.Format("{0,2}%消費税", ri.NormalTaxRate)
                Dim normalOutsideTaxText As String = String.Format(" 外 {0} ", ri.NormalOutsideTax.ToString("\\#,0").PadLeft(9))
                Dim normalInsideTaxText As String = String.Format("(内 {0})", ri.NormalInsideTax.ToString("\\#,0").PadLeft(9))

                If ri.NormalOutsideTax <> 0 Then
                    buf.Add(Line(0, normalTaxLabel, 42, normalOutsideTaxText))
                End If
                If ri.NormalInsideTax <> 0 Then
                    buf.Add(Line(0, normalTaxLabel, 42, normalInsideTaxText))
                End If
            End If

            ' The reduced-rate section appears only for a positive reduced target amount. Its
            ' outside and inside tax lines follow the same nonzero rule as the normal rate.
            If ri.ReducedTaxTargetAmount > 0 Then

                Dim reducedTaxLabel As String = String.Format("{0,2}%消費税", ri.ReducedTaxRate)
                Dim reducedTargetText As String = String.Format("(   {0})", ri.ReducedTaxTargetAmount.ToString("\\#,0").PadLeft(9))
                Dim reducedOutsideTaxText As String = String.Format(" 外 {0} ", ri.ReducedOutsideTax.ToString("\\#,0").PadLeft(9))
                Dim reducedInsideTaxText As String = String.Format("(内 {0})", ri.ReducedInsideTax.ToString("\\#,0").PadLeft(9))

                buf.Add(Line(0, String.Format("{0,2}%対象額", ri.ReducedTaxRate), 42, reducedTargetText))
                If ri.ReducedOutsideTax <> 0 Then
                    buf.Add(Line(0, reducedTaxLabel, 42, reducedOutsideTaxText))
                End If
                If ri.ReducedInsideTax <> 0 Then
                    buf.Add(Line(0, reducedTaxLabel, 42, reducedInsideTaxText))
                End If

            End If

            buf.Add("------------------------------------------")

            buf.Add(Line(0, "合計金額", 41, ri.BilledAmount.ToString("\\#,0")))

        Else

            ' The single-rate layout prints outside tax before the total and inside tax after it.
            ' Each is printed only when positive.
            If ri.OutsideTax > 0 Then
                buf.Add(Line(0, "消費税", 41, ri.OutsideTax.ToString("\\#,0")))
            End If
            buf.Add(Line(0, "合計金額", 41, ri.BilledAmount.ToString("\\#,0")))
            If ri.InsideTax > 0 Then
                buf.Add(Line(0, "内消費税", 41, ri.InsideTax.ToString("\\#,0")))
            End If

        End If

        buf.Add("")

        ' Same retry-print rule as the header. Here it decides whether an Edy payment line shows
        ' the billed amount instead of the credit transaction's charge amount.
        Dim retryPrint As Boolean = td.CreditTran IsNot Nothing AndAlso (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete)

        ' Cash shows inserted cash and change, each only when positive, with the change wrapped in
        ' {V2}. Offline credit shows the billed amount. Every other method reads td.CreditTran
        ' directly, so it must be set for those payments.
        If td.PaymentMethod = PaymentMethod.Cash Then
            If td.InsertedCash > 0 Then
                buf.Add(Line(0, "現金お預かり", 41, td.InsertedCash.ToString("\\#,0")))
            End If
            If td.ChangedCash > 0 Then
                buf.Add("{V2}" & Line(0, "お釣り", 41, td.ChangedCash.ToString("\\#,0")) & "{}")
            End If
        ElseIf td.CreditOffline Then
            buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.BilledAmount.ToString("\\#,0")))
        Else
            If retryPrint AndAlso (td.PaymentMethod = PaymentMethod.Edy) Then
                buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.BilledAmount.ToString("\\#,0")))
            Else
                buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.CreditTran.ChargeAmount.ToString("\\#,0")))
            End If
            ' Mobile code payments add the transaction's sequence number on its own line.
            If PaymentMethodUtil.IsMobileCodePayment(td.PaymentMethod) Then
                buf.Add(Line(0, "(No." + td.CreditTran.SequenceNo + ")", 41, ""))
            End If
        End If

        ' Points, stamp duty and messages are printed only when a payment result exists. Without
        ' one, the block goes straight to e-money info and the terminal ID.
        If td.PaymentResult IsNot Nothing Then

            ' The inner balance condition repeats the outer one, so the balance line is always
            ' printed whenever any point figure is nonzero, even if the balance itself is 0.
            If ri.PointUse <> 0 OrElse ri.PointGain <> 0 OrElse ri.PointBalance <> 0 Then
                buf.Add("")
                If ri.PointUse <> 0 Then
                    buf.Add(Line(0, "今回使用ポイント", 41, ri.PointUse.ToString("#,0")))
                End If
                If ri.PointGain <> 0 Then
                    buf.Add(Line(0, "今回加算ポイント", 41, ri.PointGain.ToString("#,0")))
                End If
                If ri.PointUse <> 0 OrElse ri.PointGain <> 0 OrElse ri.PointBalance <> 0 Then
                    buf.Add(Line(0, "現在残りポイント", 41, ri.PointBalance.ToString("#,0")))
                End If
            End If

            ' Bath tax is summed from every item, including those skipped above for empty names,
            ' so that it can be taken out of the stamp-duty base.
            Dim totalBathTax As Integer = 0
            For Each item In ri.Items
                totalBathTax = totalBathTax + item.BathTax
            Next

            ' The stamp-duty check applies only to cash. The base is the billed amount minus all
            ' consumption tax and bath tax. For example, 55,150 − 5,000 − 150 = 50,000 is compared
            ' with StampDutyThreshold. At or above it, the PrintStampDutyMarking setting chooses
            ' between a stamp-duty mark and a revenue stamp column.
            If td.PaymentMethod = PaymentMethod.Cash Then
                If ri.EnabledReducedTax Then
                    Dim claimed As Integer = ri.BilledAmount - ri.NormalOutsideTax - ri.NormalInsideTax - ri.ReducedOutsideTax - ri.ReducedInsideTax - totalBathTax
                    If claimed >= My.MySettings.Default.StampDutyThreshold Then '収入印紙が必要な金額の場合
                        If My.MySettings.Default.PrintStampDutyMarking Then '印紙不要の時省略する設定
                            buf.AddRange(MakeStampDutyMark())
                        Else
                            buf.AddRange(PrintRevenueStampColumn())
                        End If
                    End If
                Else
                    Dim claimed As Integer = ri.BilledAmount - ri.OutsideTax - ri.InsideTax - totalBathTax
                    If claimed >= My.MySettings.Default.StampDutyThreshold Then '収入印紙が必要な金額の場合
                        If My.MySettings.Default.PrintStampDutyMarking Then '印紙不要の時省略する設定
                            buf.AddRange(MakeStampDutyMark())
                        Else
                            buf.AddRange(PrintRevenueStampColumn())
                        End If
                    End If
                End If
            End If

            ' Messages from the payment result are added only on non-STANDALONE systems, and only
            ' when at least one of the three lists has an entry. They are printed in the order
            ' ad2, footer, ad3, after a single blank line.
            If Not SystemType.IsSTANDALONE AndAlso td.PaymentResult.ReceiptAd2Messages.Concat(td.PaymentResult.ReceiptFooterMessages).Concat(td.PaymentResult.ReceiptAd3Messages).Count > 0 Then '[2016/02/16] 広告が設定されている場合
                buf.Add("")
                buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd2Messages))
                buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptFooterMessages))
                buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd3Messages))
            End If

            ' Each setting is split on CRLF into lines. An empty setting gives an empty array, so
            ' no blank separator line is printed when all three are empty.
            Dim msgs_ad2() As String = If(My.MySettings.Default.ReceiptAd2Messages = "", {}, Split(My.MySettings.Default.ReceiptAd2Messages, vbCrLf))
            Dim msgs_ft() As String = If(My.MySettings.Default.ReceiptFooterMessages = "", {}, Split(My.MySettings.Default.ReceiptFooterMessages, vbCrLf))
            Dim msgs_ad3() As String = If(My.MySettings.Default.ReceiptAd3Messages = "", {}, Split(My.MySettings.Default.ReceiptAd3Messages, vbCrLf))

            If msgs_ad2.Concat(msgs_ft).Concat(msgs_ad3).Count > 0 Then
                buf.Add("")
                buf.AddRange(FormatReceiptMessages(msgs_ad2))
                buf.AddRange(FormatReceiptMessages(msgs_ft))
                buf.AddRange(FormatReceiptMessages(msgs_ad3))
            End If
        End If

        ' Contactless e-money payments append terminal details from the credit transaction via
        ' EmoneyInfo, whether or not a payment result exists.
        If PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) Then
            '非接触系電子マネーの場合、端末番号、機器付番を印字する
            EmoneyInfo(td.CreditTran, td.PaymentMethod, buf)
        End If

        buf.Add("")
        buf.Add(String.Format("精算機番号：{0}", My.MySettings.Default.TerminalID))

        ' When enabled, a JAN token is printed holding the value returned by
        ' GateCheckCode.GetNextVal, so each receipt printed with this setting makes that call
        ' once.
        If My.MySettings.Default.PrintGateCheckCode Then

            buf.Add("")
            buf.Add("{JAN:" + GateCheckCode.GetNextVal() + "}")

        End If

    End Sub

    ''' <summary>
    ''' An alternative detail block with the same inputs and the same contract as ReceiptDetail80.
    ''' It uses a room-charge line, tax tags without reduced-rate marks, a normal-rate tax summary,
    ''' and copy or reprint marks at the end.
    ''' </summary>
    Private Sub ReceiptDetail80CyviVel(ByRef buf As List(Of String), ByVal ri As PMHost.RoomInfo, ByVal td As TransactionData)

        buf.Add("")
        ' The room charge line carries the room's tax-type tag (1 外, 2 内, 3 非, otherwise blank)
        ' and a 9-wide amount, and is printed only when nonzero.
        If ri.TotalRoomCharge <> 0 Then ' 部屋料金が0でない場合
            Dim roomChargeText As String = String.Format("{0} {1}", If(ri.RoomTaxType = 1, "外", If(ri.RoomTaxType = 2, "内", If(ri.RoomTaxType = 3, "非", "  "))), ri.TotalRoomCharge.ToString("#,0").PadLeft(9))
            buf.Add(Line(0, "Receipt_RoomCharge", 41, roomChargeText)) '部屋料金
        End If

        For Each item In ri.Items
            item.Name = item.Name.Trim
            If item.Name <> "" Then
                Dim uPrice As Integer = item.Price - item.BathTax
                ' Positive-price items print the full Price, including bath tax, with a tax-type
                ' tag. Quantities with absolute value above 1 get a "×n" prefix. Zero and negative
                ' prices print without a tag, and the amount is right-aligned in 10 characters
                ' when a quantity is shown.
                If item.Price > 0 Then '(0円を除く)
                    Dim m As String = String.Format("{0} {1}", If(item.TaxType = 1, "外", If(item.TaxType = 2, "内", If(item.TaxType = 3, "非", "  "))), item.Price.ToString("#,0").PadLeft(9))
                    If Math.Abs(item.Amount) <= 1 Then '0 or 1
                        buf.Add(Line(0, item.Name, 41, m))
                    Else
                        buf.Add(Line(0, item.Name, 41, String.Format("×{0,3} {1}", item.Amount, m)))
                    End If
                Else '0円の場合
                    If Math.Abs(item.Amount) <= 1 Then '0 or 1
                        buf.Add(Line(0, item.Name, 41, item.Price.ToString("#,0")))
                    Else
                        buf.Add(Line(0, item.Name, 41, String.Format("×{0,3} {1,10:#,0}", item.Amount, item.Price)))
                    End If
                End If
            End If
        Next

        buf.Add("------------------------------------------")
        Dim containsReducedTaxItem As Boolean
        If containsReducedTaxItem Then
            buf.Add("")
        End If

        Dim normalTaxRateString As String = String.Format("{0,2}%消費税", ri.NormalTaxRate)

        '消費税10パーセント対応 2019 0926
        If ri.OutsideTax > 0 Then
            Dim s1 As String = String.Format("(外 {0})", ri.NormalTaxOutsideTarget.ToString("#,0").PadLeft(9))
            buf.Add(Line(0, String.Format("{0,2}%対象額", ri.NormalTaxRate), 41, s1)) '一般対象額
            Dim s2 As String = String.Format(" 外 {0} ", ri.OutsideTax.ToString("#,0").PadLeft(9))
            buf.Add(Line(0, normalTaxRateString, 41, s2)) '一般消費税額
        End If
        If ri.InsideTax > 0 Then
            Dim s1 As String = String.Format("(内 {0})", ri.NormalTaxInsideTarget.ToString("#,0").PadLeft(9))
            buf.Add(Line(0, String.Format("{0,2}%対象額", ri.NormalTaxRate), 41, s1)) '一般対象額
        End If

        ' The tax shown in parentheses under the total is outside plus inside tax, e.g. 1,000 +
        ' 500 = 1,500.
        Dim tax As Integer = ri.OutsideTax + ri.InsideTax '消費税10パーセント対応 2019 0926

        buf.Add("------------------------------------------")
        ' A negative billed amount is printed as 0 because of Math.Max. The tax line below is not
        ' clamped.
        buf.Add(Line(0, String.Format("{0,2}%合計金額", ri.NormalTaxRate), 41, Math.Max(0, ri.BilledAmount).ToString("#,0"))) '一般合計金額

        buf.Add(Line(0, "(内消費税額", 42, tax.ToString("#,0") & ")"))

        buf.Add("")

        Dim retryPrint As Boolean = td.CreditTran IsNot Nothing AndAlso (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete)

        If td.PaymentMethod = PaymentMethod.Cash Then
            If td.InsertedCash > 0 Then
                buf.Add(Line(0, "現金お預かり", 41, td.InsertedCash.ToString("\\#,0")))
            End If
            If td.ChangedCash > 0 Then
                buf.Add("{V2}" & Line(0, "お釣り", 41, td.ChangedCash.ToString("\\#,0")) & "{}")
            End If
        ElseIf td.CreditOffline Then
            buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.BilledAmount.ToString("\\#,0")))
        Else
            If retryPrint AndAlso (td.PaymentMethod = PaymentMethod.Edy) Then
                buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.BilledAmount.ToString("\\#,0")))
            Else
                buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.CreditTran.ChargeAmount.ToString("\\#,0")))
            End If
            If PaymentMethodUtil.IsMobileCodePayment(td.PaymentMethod) Then
                buf.Add(Line(0, "(No." + td.CreditTran.SequenceNo + ")", 41, ""))
            End If
        End If

        If td.PaymentResult IsNot Nothing Then

            If ri.PointUse <> 0 OrElse ri.PointGain <> 0 OrElse ri.PointBalance <> 0 Then
                buf.Add("")
                If ri.PointUse <> 0 Then
                    buf.Add(Line(0, "今回使用ポイント", 41, ri.PointUse.ToString("#,0")))
                End If
                If ri.PointGain <> 0 Then
                    buf.Add(Line(0, "今回加算ポイント", 41, ri.PointGain.ToString("#,0")))
                End If
                If ri.PointUse <> 0 OrElse ri.PointGain <> 0 OrElse ri.PointBalance <> 0 Then
                    buf.Add(Line(0, "現在残りポイント", 41, ri.PointBalance.ToString("#,0")))
                End If
            End If

            ' The stamp-duty mark here is based on cash actually kept, inserted minus change, e.g.
            ' 60,000 − 5,000 = 55,000. It needs PrintStampDutyMarking to be set. For non-cash
            ' payments both figures are normally 0, so the mark is printed only when the threshold
            ' is 0 or less.
            If My.MySettings.Default.PrintStampDutyMarking AndAlso td.InsertedCash - td.ChangedCash >= My.MySettings.Default.StampDutyThreshold Then   '印紙不要の時省略する設定  '[2016/01/26] 並び順の入れ替え
                buf.AddRange(MakeStampDutyMark())
            End If

            buf.Add("")

            ' Unlike ReceiptDetail80, payment-result messages are added regardless of system type,
            ' and a blank line always comes before them.
            buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd2Messages))
            buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptFooterMessages))
            buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd3Messages))

            Dim msgs_ad2() As String = If(My.MySettings.Default.ReceiptAd2Messages = "", {}, Split(My.MySettings.Default.ReceiptAd2Messages, vbCrLf))
            Dim msgs_ft() As String = If(My.MySettings.Default.ReceiptFooterMessages = "", {}, Split(My.MySettings.Default.ReceiptFooterMessages, vbCrLf))
            Dim msgs_ad3() As String = If(My.MySettings.Default.ReceiptAd3Messages = "", {}, Split(My.MySettings.Default.ReceiptAd3Messages, vbCrLf))

            If msgs_ad2.Concat(msgs_ft).Concat(msgs_ad3).Count > 0 Then
                buf.Add("")
                buf.AddRange(FormatReceiptMessages(msgs_ad2))
                buf.AddRange(FormatReceiptMessages(msgs_ft))
                buf.AddRange(FormatReceiptMessages(msgs_ad3))
            End If

        End If

        If PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) Then
            '非接触系電子マネーの場合、端末番号、機器付番を印字する
            EmoneyInfo(td.CreditTran, td.PaymentMethod, buf)
        End If

        buf.Add("")
        buf.Add(String.Format("精算機番号：{0}", My.MySettings.Default.TerminalID))

        If My.MySettings.Default.PrintGateCheckCode Then

            buf.Add("")
            buf.Add("{JAN:" + GateCheckCode.GetNextVal() + "}")

        End If

        ' The customer-copy mark is printed only outside retry print. The reprint mark is printed
        ' whenever the credit transaction is flagged as a reprint, so a reprint of a normal sale
        ' shows both marks.
        If Not retryPrint Then
            buf.Add("")
            buf.Add(Line(0, "", 47, "{V2}お客様控え{}"))
        End If

        If td.CreditTran IsNot Nothing AndAlso td.CreditTran.Reprint Then
            buf.Add(Line(0, "", 47, "{V2}（再印字）{}"))
        End If

        buf.Add("")

    End Sub

#End Region

End Class
