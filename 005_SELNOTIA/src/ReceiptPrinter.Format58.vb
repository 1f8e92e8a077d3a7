' Builds printable receipt text as lists of lines that are joined with the {LF} token and end with
' a {CUT} token, with brace tokens such as {VH2} left inline in the text. Format58 lays out one
' room's receipt, FormatSummaryReceipt58 merges several rooms under one combined total for
' consecutive stays, and FormatRyoshusho58 builds a formal receipt document. All three share the
' same header logic: payment messages first, then a merchant-copy banner when the credit
' transaction is processing- or settlement-incomplete, then the member line. Format58 and
' FormatRyoshusho58 hand their list to ReceiptDetail58 before the cut, while the summary version
' writes its own totals, payment and footer sections.
Imports ControlRoomSystem.Translations
Imports SELNOTIA.PMHost
Imports SELNOTIA.Printer.Ticket

Partial Public MustInherit Class ReceiptPrinter
    Protected Function Format58(ByVal ri As RoomInfo, ByVal td As TransactionData) As String

        ' reducedTaxLegend turns on once any printed item has ApplyReducedTax with reduced tax
        ' enabled. outputNonZeroItem records that at least one item with a non-blank name was
        ' printed, which decides the blank line after the item list.
        Dim reducedTaxLegend As Boolean = False
        Dim outputNonZeroItem As Boolean = False

        Dim sa As New List(Of String)

        ' sa is still empty here, so the blank line below is added only when the header or Ad1
        ' groups produced lines; without a PaymentResult there is no message block at all.
        If td.PaymentResult IsNot Nothing Then
            sa.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptHeaderMessages))
            sa.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd1Messages))
            If sa.Count > 0 Then
                '連絡事項行のあとに空行を追加する
                sa.Add("")
            End If
        End If

        ' True only for a credit transaction that is processing- or settlement-incomplete. It
        ' switches on the merchant-copy banner and drops the slip number from the date line. When
        ' CreditTran is Nothing, AndAlso stops before its flags are read.
        Dim NitttsuKenyomessage As Boolean = (td.CreditTran IsNot Nothing AndAlso (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete))
        Dim isEdy As Boolean = (td.PaymentMethod = PaymentMethod.Edy)
        'Ad1 レシート継続
        If NitttsuKenyomessage Then
            '加盟店控え
            sa.Add("      {VH2}加盟店控え{}")
            ' Edy takes precedence: an Edy payment gets the Edy banner whichever incomplete flag
            ' is set. Otherwise processing-incomplete wins over settlement-incomplete when both
            ' are true.
            If isEdy Then
                '英数フォント縮小指定のため、命令文字列の前にスペースが入る
                sa.Add("")
                sa.Add(" {VH2}Edyアラームﾚｼｰﾄ{}")
            Else

                If td.CreditTran.IsProcessingIncomplete Then
                    sa.Add("")
                    sa.Add("{VH2}処理未了レシート{}")
                ElseIf td.CreditTran.IsSettlementIncomplete Then
                    sa.Add("")
                    sa.Add("  {VH2}決済未完了ﾚｼｰﾄ{}")
                End If
            End If

            sa.Add("")

        End If

        '会員コード 2020.11.09
        If ri.MemberCode <> "" Then
            ' Printed only for a non-empty member code, with GuestName following the parenthesised
            ' code on the same line.
            sa.Add("(" & ri.MemberCode & ")" & ri.GuestName & " 様")
        End If

        ' Date on the left and slip number on the right, zero-padded to nine digits, e.g. SlipNo
        ' 1234 gives No.000001234. The incomplete-payment receipt leaves the right side empty.
        If NitttsuKenyomessage Then
            sa.Add(
                Line(0,
                String.Format("{0:yyyy年MM月dd日 HH:mm}", td.Timestamp),
                32,
                ""
                )
            )
        Else
            sa.Add(
                Line(0,
                String.Format("{0:yyyy年MM月dd日 HH:mm}", td.Timestamp),
                32,
                String.Format("No.{0:D9}", td.SlipNo)
                )
            )
        End If

        sa.Add("")

        ' The location line depends on the SystemType setting. HOTEL and INSYOKU print only the
        ' room or table number, while SPARESORT and any other value also print check-in,
        ' check-out, stay length and guest count.
        Select Case My.Settings.SystemType

            Case "SPARESORT"
                sa.Add(String.Format("リストバンドNo.{0}", ri.RoomNumber.Trim()))
                ' Stay hours come from Math.Floor of TotalHours rather than the Hours component,
                ' so stays over a day keep counting: 26 h 5 min prints 26:05. The guest count is
                ' the sum of the four guest types, right-aligned in three columns.
                sa.Add(
                    String.Format("入 {0:HH:mm} 退 {1:HH:mm} 滞 {2:D2}:{3:D2} {4,3}名",
                    ri.CheckIn,
                    ri.CheckOut,
                    CInt(Math.Floor(ri.TimeStayed.TotalHours)),
                    ri.TimeStayed.Minutes,
                    ri.NumberOfGuestType1 + ri.NumberOfGuestType2 + ri.NumberOfGuestType3 + ri.NumberOfGuestType4
                    )
                )
                sa.Add("")
            Case "HOTEL"
                sa.Add(String.Format("部屋番号 {0}", ri.RoomNumber.Trim()))
                sa.Add("")
            Case "INSYOKU"
                sa.Add(String.Format("テーブル {0}", ri.RoomNumber.Trim()))
                sa.Add("")
            Case Else
                sa.Add(String.Format("部屋番号 {0}", ri.RoomNumber.Trim()))
                sa.Add(
                    String.Format("入 {0:HH:mm} 退 {1:HH:mm} 滞 {2:D2}:{3:D2} {4,3}名",
                    ri.CheckIn,
                    ri.CheckOut,
                    CInt(Math.Floor(ri.TimeStayed.TotalHours)),
                    ri.TimeStayed.Minutes,
                    ri.NumberOfGuestType1 + ri.NumberOfGuestType2 + ri.NumberOfGuestType3 + ri.NumberOfGuestType4
                    )
                )
                sa.Add("")
        End Select

        ' Names are trimmed before the check, so blank or whitespace-only names print nothing and
        ' don't count toward outputNonZeroItem.
        For Each oi As OrderItem In ri.Items
            '商品リスト１行目を表示
            oi.Name = oi.Name.Trim()
            If oi.Name <> "" Then
                outputNonZeroItem = True
                If My.Settings.SystemType = "SPARESORT" Then
                    ' In SPARESORT mode only items with a non-negative price get the HH:mm prefix,
                    ' e.g. 14:30 Beer; negative-price lines keep the bare name.
                    If oi.Price >= 0 Then
                        oi.Name = oi.Time.ToString("HH:mm") & " " & oi.Name
                    End If
                End If
                ' With reduced tax enabled, the amount column becomes a tax mark. It holds a type
                ' letter for TaxType 1, 2 or 3 (two spaces otherwise), an asterisk for
                ' reduced-rate items, and the price padded to nine characters. Example: TaxType 1,
                ' reduced, Price 1080 gives (外*    1,080).
                If ri.EnabledReducedTax Then
                    reducedTaxLegend = (reducedTaxLegend Or oi.ApplyReducedTax)
                    Dim taxmark As String = String.Format("({0}{1}{2})",
                                                          If(oi.TaxType = 1, "外", If(oi.TaxType = 2, "内", If(oi.TaxType = 3, "非", "  "))),
                                                          If(oi.ApplyReducedTax, "*", " "),
                                                          oi.Price.ToString("#,0").PadLeft(9))
                    ' When IsRange(0, 1) holds for Amount, the mark goes on the name line.
                    ' Otherwise the name line stays bare and a second line, starting at column 2,
                    ' shows unit price and quantity.
                    If oi.Amount.IsRange(0, 1) Then
                        sa.Add(Line(0, oi.Name,
                                    32, taxmark))
                    Else
                        sa.Add(Line(0, oi.Name,
                                    32, ""))
                        ' Unit price is Price divided by Amount, so Price is the line total. The
                        ' division yields a Double that #,0 rounds, e.g. Price 1000 with Amount 3
                        ' prints @333 and ×   3.
                        sa.Add(Line(2,
                                    String.Format("{0}×{1,4}",
                                                  ("@" & (oi.Price / oi.Amount).ToString("#,0")).PadLeft(9),
                                                  oi.Amount),
                                    32, taxmark))
                    End If
                Else
                    ' Without reduced tax the amount sits against column 31 instead of 32.
                    ' Multi-quantity items fit quantity and total on the name line, e.g. ×  3
                    ' 1,500 for 3 units totalling 1,500.
                    If oi.Amount.IsRange(0, 1) Then
                        sa.Add(Line(0, oi.Name, 31, oi.Price.ToString("#,0")))
                        '2020年9月9日
                    Else
                        sa.Add(Line(0, oi.Name, 31,
                                    String.Format("×{0,3} {1,10:#,0}", oi.Amount, oi.Price))
                               )
                    End If
                End If
            End If

        Next

        If reducedTaxLegend Then
            ' Printed once after the list, only if some printed item used the reduced rate; the
            ' rate is padded to two characters.
            sa.Add(Line(0, "", 31, String.Format("*印は軽減税率({0,2}%)適用商品", ri.ReducedTaxRate)))
        End If

        If outputNonZeroItem Then
            sa.Add("")
        End If

        ' Outside SPARESORT, any nonzero charge total replaces the subtotal with per-category
        ' lines, each printed only when nonzero. When all three are zero, and always in SPARESORT,
        ' a single subtotal is printed instead.
        If My.Settings.SystemType <> "SPARESORT" Then
            If ri.TotalOtherCharge <> 0 OrElse ri.TotalRoomCharge <> 0 OrElse ri.TotalFoodCharge <> 0 Then
                '3種類料金 2020年9月9日
                '登録料金
                If ri.TotalOtherCharge <> 0 Then
                    sa.Add(Line(0, "登録料金", 31, ri.TotalOtherCharge.ToString("#,0")))
                End If
                '部屋料金
                If ri.TotalRoomCharge <> 0 Then
                    sa.Add(Line(0, "部屋料金", 31, ri.TotalRoomCharge.ToString("#,0")))
                End If
                '食事料金
                If ri.TotalFoodCharge <> 0 Then
                    sa.Add(Line(0, "飲食料金", 31, ri.TotalFoodCharge.ToString("#,0")))

                End If
                sa.Add("")
            Else
                ' Subtotal is the billed amount without outside taxes; inside taxes stay in the
                ' figure. Example: BilledAmount 1,100 with NormalOutsideTax 100 and
                ' ReducedOutsideTax 0 prints 1,000.
                sa.Add(
                Line(0, "小計金額", 31, ((ri.BilledAmount - (ri.NormalOutsideTax + ri.ReducedOutsideTax)).ToString("#,0")))
            )
                sa.Add("")
            End If

        Else
            sa.Add(
                Line(0, "小計金額", 31, ((ri.BilledAmount - (ri.NormalOutsideTax + ri.ReducedOutsideTax)).ToString("#,0")))
            )
            sa.Add("")
        End If

        ' --------------------
        ReceiptDetail58(sa, ri, td)
        sa.Add("{CUT}")
        ' Lines are joined with the {LF} token rather than real newlines, giving one string that
        ' ends with {CUT}.
        Return String.Join("{LF}", sa.ToArray())
    End Function

    ' 連泊用
    Protected Function FormatSummaryReceipt58(ByVal sum As RoomInfo, ByVal list As RoomInfo(), ByVal td As TransactionData) As String

        ' sum carries the shared totals, member, points and guest count, while list supplies each
        ' room's band number, times and items. Header handling matches Format58.
        Dim sa As New List(Of String)

        If td.PaymentResult IsNot Nothing Then
            sa.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptHeaderMessages))
            sa.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd1Messages))
            If sa.Count > 0 Then
                sa.Add("")
            End If
        End If

        Dim NitttsuKenyomessage As Boolean = (td.CreditTran IsNot Nothing AndAlso (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete))
        Dim isEdy As Boolean = (td.PaymentMethod = PaymentMethod.Edy)
        ' Ad1
        If NitttsuKenyomessage Then

            sa.Add("      {VH2}加盟店控え{}")
            If isEdy Then
                '英数フォント縮小指定のため、命令文字列の前にスペースが入る
                sa.Add("")
                sa.Add(" {VH2}Edyアラームﾚｼｰﾄ{}")
            Else
                If td.CreditTran.IsProcessingIncomplete Then
                    sa.Add("")
                    sa.Add("{VH2}処理未了レシート{}")
                ElseIf td.CreditTran.IsSettlementIncomplete Then
                    sa.Add("")
                    sa.Add("  {VH2}決済未完了ﾚｼｰﾄ{}")
                End If
            End If

            sa.Add("")

        End If

        '会員コード 2020.11.09
        If sum.MemberCode <> "" Then
            sa.Add("(" & sum.MemberCode & ")" & sum.GuestName & " 様")
        End If

        ' A single line holds the payment time and the total guest count taken from sum, not from
        ' the individual rooms.
        sa.Add(String.Format("{0:yyyy年MM月dd日 HH:mm} ご利用{1,3}名",
                    td.Timestamp,
                    sum.NumberOfGuestType1 + sum.NumberOfGuestType2 + sum.NumberOfGuestType3 + sum.NumberOfGuestType4
               )
      )
        sa.Add("")

        Dim reducedTaxLegend As Boolean = False
        ' count exists only to put a dashed separator between rooms, never before the first;
        ' reducedTaxLegend gathers across every room in list.
        Dim count As Integer = 0

        For Each ri As RoomInfo In list
            Dim slipNo As Integer
            count += 1
            If count > 1 Then
                sa.Add("--------------------------------")
            End If
            ' Incomplete payments print the band number with no slip number, as in Format58.
            If NitttsuKenyomessage Then
                sa.Add(Line(0, String.Format("リストバンド {0}", ri.RoomNumber.Trim()), 31, ""))
            Else
                Dim parentBs As Integer
                ' Each room's slip number comes from SlipNoPairs, keyed by the parsed room
                ' number's canonical string, so room number 007 looks up key 7. A non-numeric room
                ' number or a missing key falls back to td.SlipNo and writes the known pairs to
                ' the trace log.
                If Not Integer.TryParse(ri.RoomNumber, parentBs) OrElse Not td.SlipNoPairs.TryGetValue(parentBs.ToString(), slipNo) Then
                    slipNo = td.SlipNo
                    Logger.WriteTrace("Debug",
                                      "cannot find matching SlipNo: find [{0}] from [{1}]",
                                      ri.RoomNumber.Trim(),
                                      String.Join(",", td.SlipNoPairs.Select(Function(kp) kp.Key & "=" & kp.Value).ToArray()))
                End If
                sa.Add(Line(0, String.Format("リストバンド {0}", ri.RoomNumber.Trim()),
                            31, String.Format("No.{0:D9}", slipNo)))
            End If

            ' Same floored-hours stay format as Format58, but without a guest count, which the
            ' summary prints once at the top.
            sa.Add(
                String.Format("入館 {0:HH:mm} 退館 {1:HH:mm} 滞在 {2:D2}:{3:D2}",
                ri.CheckIn,
                ri.CheckOut,
                CInt(Math.Floor(ri.TimeStayed.TotalHours)),
                ri.TimeStayed.Minutes
                )
            )

            sa.Add("")


            For Each oi As OrderItem In ri.Items
                '商品リスト１行目を表示

                oi.Name = oi.Name.Trim()
                ' Unlike Format58, the time prefix here is added for every non-negative price,
                ' regardless of SystemType.
                If oi.Name <> "" Then
                    '屋台村用

                    If oi.Price >= 0 Then
                        oi.Name = oi.Time.ToString("HH:mm") & " " & oi.Name
                    End If

                    ' The reduced-tax item layout is identical to Format58, but it is chosen per
                    ' room by that room's EnabledReducedTax.
                    If ri.EnabledReducedTax Then
                        reducedTaxLegend = (reducedTaxLegend Or oi.ApplyReducedTax)
                        Dim taxmark As String = String.Format("({0}{1}{2})",
                                                          If(oi.TaxType = 1, "外", If(oi.TaxType = 2, "内", If(oi.TaxType = 3, "非", "  "))),
                                                          If(oi.ApplyReducedTax, "*", " "),
                                                          oi.Price.ToString("#,0").PadLeft(9))
                        If oi.Amount.IsRange(0, 1) Then
                            sa.Add(Line(0, oi.Name, 32, taxmark))
                        Else
                            sa.Add(Line(0, oi.Name, 32, ""))
                            sa.Add(Line(2,
                                        String.Format("{0}×{1,4}",
                                                      ("@" & (oi.Price / oi.Amount).ToString("#,0")).PadLeft(9),
                                                      oi.Amount),
                                        32, taxmark))
                        End If
                    Else
                        If oi.Amount.IsRange(0, 1) Then
                            sa.Add(Line(0, oi.Name, 31, oi.Price.ToString("#,0")))
                        Else
                            sa.Add(Line(0, oi.Name, 31,
                                        String.Format("×{0,3} {1,10:#,0}", oi.Amount, oi.Price))
                                   )
                        End If
                    End If

                End If

            Next

        Next

        If reducedTaxLegend Then
            sa.Add("")
            ' The rate comes from list(0). The flag can only be set after an item from list was
            ' printed, so list is non-empty whenever this runs.
            sa.Add(Line(0, "", 31, String.Format("*印は軽減税率({0,2}%)適用商品", list(0).ReducedTaxRate)))
        End If

        ' Totals, taxes and payment below all come from sum; the subtotal uses the same formula as
        ' Format58.
        sa.Add("--------------------------------")
        sa.Add(Line(0, "小計金額", 31, ((sum.BilledAmount - (sum.NormalOutsideTax + sum.ReducedOutsideTax)).ToString("#,0"))))
        sa.Add("")
        ' The standard-rate target line always prints, even at zero, while its tax lines need a
        ' positive target and a nonzero amount. The reduced-rate block prints only when its target
        ' is positive. Outside tax is shown bare and inside tax in parentheses.
        If sum.EnabledReducedTax Then
            '軽減税率対応
            Dim NormalTaxTargetAmountString As String = String.Format("(   {0})", sum.NormalTaxTargetAmount.ToString("#,0").PadLeft(9))
            sa.Add(Line(0, String.Format("{0,2}%対象額", sum.NormalTaxRate), 32, NormalTaxTargetAmountString))
            If sum.NormalTaxTargetAmount > 0 Then
                Dim NormalTaxRateString As String = String.Format("{0,2}%消費税", sum.NormalTaxRate)
                Dim NormalOutsideTaxAmountString As String = String.Format(" 外 {0} ", sum.NormalOutsideTax.ToString("#,0").PadLeft(9))
                Dim NormalInsideTaxAmountString As String = String.Format("(内 {0})", sum.NormalInsideTax.ToString("#,0").PadLeft(9))
                If sum.NormalOutsideTax <> 0 Then
                    sa.Add(Line(0, NormalTaxRateString, 32, NormalOutsideTaxAmountString))
                End If
                If sum.NormalInsideTax <> 0 Then
                    sa.Add(Line(0, NormalTaxRateString, 32, NormalInsideTaxAmountString))
                End If
            End If
            If sum.ReducedTaxTargetAmount > 0 Then
                Dim ReducedTaxRateString As String = String.Format("{0,2}%消費税", sum.ReducedTaxRate)
                Dim ReducedTaxTargetAmountString As String = String.Format("(   {0})", sum.ReducedTaxTargetAmount.ToString("#,0").PadLeft(9))
                Dim ReducedOutsideTaxAmountString As String = String.Format(" 外 {0} ", sum.ReducedOutsideTax.ToString("#,0").PadLeft(9))
                Dim ReducedInsideTaxAmountString As String = String.Format("(内 {0})", sum.ReducedInsideTax.ToString("#,0").PadLeft(9))
                sa.Add(Line(0, String.Format("{0,2}%対象額", sum.ReducedTaxRate), 32, ReducedTaxTargetAmountString))
                If sum.ReducedOutsideTax <> 0 Then
                    sa.Add(Line(0, ReducedTaxRateString, 32, ReducedOutsideTaxAmountString))
                End If
                If sum.ReducedInsideTax <> 0 Then
                    sa.Add(Line(0, ReducedTaxRateString, 32, ReducedInsideTaxAmountString))
                End If
            End If
            sa.Add("--------------------------------")
            sa.Add(Line(0, "合計金額", 31, sum.BilledAmount.ToString("#,0")))
        Else

            ' Without reduced tax, outside tax is shown above the total and inside tax below it,
            ' each only when positive.
            If sum.OutsideTax > 0 Then
                sa.Add(Line(0, "消費税", 31, sum.OutsideTax.ToString("#,0")))
            End If
            '空行を取り除いた
            sa.Add(Line(0, "合計金額", 31, sum.BilledAmount.ToString("#,0")))


            '軽減税率にしたいので内税
            If sum.InsideTax > 0 Then
                sa.Add(Line(0, "内消費税", 31, sum.InsideTax.ToString("#,0")))
            End If
        End If

        sa.Add("")
        ' Cash prints inserted cash and change, each only when positive. The change line is
        ' wrapped in {V2} and {} as a whole.
        If td.PaymentMethod = PaymentMethod.Cash Then
            ' 現金その他
            If td.InsertedCash > 0 Then
                sa.Add(Line(0, "現金お預かり", 31, td.InsertedCash.ToString("#,0")))
            End If
            If td.ChangedCash > 0 Then
                sa.Add("{V2}" & Line(0, "お釣り", 31, td.ChangedCash.ToString("#,0")) & "{}")
            End If
        Else
            ' Offline credit and an incomplete Edy payment both print td.BilledAmount. Any other
            ' non-cash case reads CreditTran.ChargeAmount, and for mobile code payments also the
            ' sequence number, so those paths depend on CreditTran being set.
            If td.CreditOffline Then
                '障害時支払い金額不一致対応
                sa.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 31, td.BilledAmount.ToString("#,0")))
            Else
                '不一致NGで処理未了のストアドにEdyを利用していたので財産分離
                Dim Edyone As Boolean = (NitttsuKenyomessage AndAlso td.PaymentMethod = PaymentMethod.Edy)
                If Edyone Then
                    sa.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 31, td.BilledAmount.ToString("#,0")))

                Else
                    '障害時は決済結果が無いため
                    sa.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 31, td.CreditTran.ChargeAmount.ToString("#,0")))
                End If
                If PaymentMethodUtil.IsMobileCodePayment(td.PaymentMethod) Then
                    sa.Add(Line(0, "(No." & td.CreditTran.SequenceNo & ")", 31, ""))
                End If
            End If
        End If

        ' Points, stamp duty and trailer messages all need PaymentResult; without it the receipt
        ' goes straight to the e-money and terminal lines.
        If td.PaymentResult IsNot Nothing Then
            If sum.PointUse <> 0 OrElse sum.PointGain <> 0 OrElse sum.PointBalance <> 0 Then
                sa.Add("")
                If sum.PointUse <> 0 Then
                    sa.Add(Line(0, "今回使用ポイント", 31, sum.PointUse.ToString("#,0")))
                End If
                If sum.PointGain <> 0 Then
                    sa.Add(Line(0, "今回加算ポイント", 31, sum.PointGain.ToString("#,0")))
                End If
                ' Repeats the outer condition, so the balance line prints whenever the points
                ' block does, even with a zero balance.
                If sum.PointUse <> 0 OrElse sum.PointGain <> 0 OrElse sum.PointBalance <> 0 Then
                    sa.Add(Line(0, "現在残りポイント", 31, sum.PointBalance.ToString("#,0")))
                End If
            End If

            ' 入湯税がゼロ以上なら印紙は出さない。
            Dim totalBathTax As Integer = 0
            ' Bath tax is summed over sum.Items and taken out of the stamp-duty base along with
            ' the taxes.
            For Each oi As OrderItem In sum.Items
                totalBathTax += oi.BathTax
            Next
            ' Only cash payments are checked. The base is BilledAmount minus every tax of the
            ' active tax mode and minus bath tax, compared with >= against StampDutyThreshold.
            ' Example: 55,000 billed with 5,000 inside tax and 150 bath tax gives 49,850.
            ' PrintStampDutyMarking picks between a printed mark and a revenue-stamp column.
            If td.PaymentMethod = PaymentMethod.Cash Then
                If (
                    (
                        sum.EnabledReducedTax AndAlso
                        (
                            sum.BilledAmount - sum.NormalOutsideTax - sum.NormalInsideTax -
                            sum.ReducedOutsideTax - sum.ReducedInsideTax - totalBathTax >= My.Settings.StampDutyThreshold
                        )
                    ) OrElse (
                        Not sum.EnabledReducedTax AndAlso
                        (sum.BilledAmount - sum.OutsideTax - sum.InsideTax - totalBathTax >= My.Settings.StampDutyThreshold)
                    )
                ) Then
                    If My.Settings.PrintStampDutyMarking Then
                        sa.AddRange(MakeStampDutyMark())
                    Else
                        sa.AddRange(PrintRevenueStampColumn())
                    End If
                End If
            End If
            ' --------------------
            If td.PaymentResult.ReceiptAd2Messages.Count() +
                    td.PaymentResult.ReceiptFooterMessages.Count() +
                    td.PaymentResult.ReceiptAd3Messages.Count() <> 0 Then
                ' This blank line and the three groups, in the order Ad2, footer, Ad3, appear only
                ' when at least one group has messages.
                sa.Add("")
                sa.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd2Messages))
                sa.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptFooterMessages))
                sa.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd3Messages))
            End If
        End If

        ' Contactless e-money payments pass CreditTran and the list to EmoneyInfo, whether or not
        ' PaymentResult exists.
        If PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) Then
            EmoneyInfo(td.CreditTran, td.PaymentMethod, sa)
        End If

        sa.Add("")
        sa.Add(String.Format("精算機番号：{0}", My.Settings.TerminalID))

        ' GateCheckCode.GetNextVal is only called when PrintGateCheckCode is set, and its value
        ' goes inside a {JAN:...} token.
        If My.Settings.PrintGateCheckCode Then
            sa.Add("")
            sa.Add("{JAN:" & GateCheckCode.GetNextVal() & "}")
        End If
        ' --------------------

        sa.Add("{CUT}")

        Return String.Join("{LF}", sa.ToArray())
    End Function

    ' ----------------------------------------------------------------------------------------------
    Protected Function FormatRyoshusho58(ByVal ri As RoomInfo, ByVal td As TransactionData, ByVal ryi As RyoshushoInfo) As String

        ' Layout order is title, number and date, addressee blank, amount, tax breakdown, proviso
        ' and issuer names, then a detail section reusing the receipt header logic and
        ' ReceiptDetail58.
        Dim sa As New List(Of String)

        sa.Add(StrDup(8, " ") & "{VH2}領 収 書{}")

        sa.Add("")

        ' The document number is RyoshushoNo padded to nine digits. The date comes from the room's
        ' CheckOut rather than the transaction timestamp.
        sa.Add(
            Line(0, String.Format("No.{0:D9}", ryi.RyoshushoNo), 32,
            ri.CheckOut.ToString("yyyy年MM月dd日")
            )
        )
        sa.Add("")

        ' The name is left blank, with 様 placed against column 30 and an underline on the next
        ' line.
        sa.Add(Line(0, "", 30, "様"))
        sa.Add(StrDup(2, " ") & StrDup(14, "─"))

        sa.Add("")
        ' The amount is td.BilledAmount with a leading ￥ and a trailing dash, e.g. 12345 prints
        ' ￥12,345-, wrapped in the {VH2} token.
        sa.Add(StrDup(8, " ") & "{VH2}" & String.Format("￥{0:#,0}-", td.BilledAmount) & "{}")
        sa.Add(StrDup(3, " ") & StrDup(13, "─"))
        sa.Add(Line(3, "お支払い方法：" & PaymentMethodUtil.GetName(td.PaymentMethod), 32, ""))
        ' Consumption tax and bath tax are listed as included amounts, each only when nonzero.
        If ryi.TaxAmount <> 0 Then
            sa.Add(StrDup(7, " ") & String.Format("内　消費税 \{0}-", ryi.TaxAmount.ToString("#,0")))
        End If
        If ryi.TotalBathTax <> 0 Then
            sa.Add(StrDup(7, " ") & String.Format("内　入湯税 \{0}-", ryi.TotalBathTax.ToString("#,0")))
        End If
        sa.Add("")

        If ryi.Proviso <> "" Then
            sa.Add(Line(2, "但 " & ryi.Proviso, 32, ""))
        End If
        sa.Add("")
        sa.Add(Line(0, "上記正に領収いたしました", 32, ""))

        sa.Add("")
        ' Up to four issuer name lines, each skipped when empty, so the block can shrink to
        ' nothing.
        If (ryi.CorpName1 <> "") Then
            sa.Add(Line(0, ryi.CorpName1, 32, ""))
        End If
        If (ryi.CorpName2 <> "") Then
            sa.Add(Line(0, ryi.CorpName2, 32, ""))
        End If
        If (ryi.CorpName3 <> "") Then
            sa.Add(Line(0, ryi.CorpName3, 32, ""))
        End If
        If (ryi.CorpName4 <> "") Then
            sa.Add(Line(0, ryi.CorpName4, 32, ""))
        End If

        ' The receipt's slip number ties this document to the matching receipt.
        sa.Add(
            Line(0, String.Format("ﾚｼｰﾄNo.{0:D9}", td.SlipNo), 32, "")
        )

        sa.Add("")

        ' 明細処理
        sa.Add(StrDup(11, "-") & "領収書明細" & StrDup(11, "-"))

        ' Same incomplete-payment banners as Format58, but preceded by a blank line and with no
        ' trailing one inside the block, since a blank line follows unconditionally.
        Dim NitttsuKenyomessage As Boolean = (td.CreditTran IsNot Nothing AndAlso (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete))
        Dim isEdy As Boolean = (td.PaymentMethod = PaymentMethod.Edy)
        'Ad1
        If NitttsuKenyomessage Then

            sa.Add("")
            sa.Add("      {VH2}加盟店控え{}")
            If isEdy Then
                '英数フォント縮小指定のため、命令文字列の前にスペースが入る
                sa.Add("")
                sa.Add(" {VH2}Edyアラームﾚｼｰﾄ{}")
            Else
                If td.CreditTran.IsProcessingIncomplete Then
                    sa.Add("")
                    sa.Add("{VH2}処理未了レシート{}")
                ElseIf td.CreditTran.IsSettlementIncomplete Then
                    sa.Add("")
                    sa.Add("  {VH2}決済未完了ﾚｼｰﾄ{}")
                End If
            End If

        End If

        sa.Add("")

        '会員コード 2020.11.09
        If ri.MemberCode <> "" Then
            sa.Add("(" & ri.MemberCode & ")" & ri.GuestName & " 様")
        End If

        sa.Add("")
        ' The detail section comes from the same ReceiptDetail58 call as in Format58, placed after
        ' the member line.
        ReceiptDetail58(sa, ri, td)
        sa.Add("{CUT}")

        Return String.Join("{LF}", sa.ToArray())
    End Function


End Class
