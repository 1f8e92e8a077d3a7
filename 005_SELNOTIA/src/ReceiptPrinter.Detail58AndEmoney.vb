' Builds the printable text for payment receipts: the tax, payment and footer section of a 58mm
' receipt, 80mm e-money/QR slips and e-money reprints, stamp-duty frames, footer messages, and
' credit slips that are also saved. Output is a sequence of lines carrying inline brace tags such
' as {V2}...{}, {VH2}...{}, {CUT} and {JAN:...}. ReceiptDetail58 appends to the caller's list,
' while the 80mm formatters build their own list and join it with the literal {LF} tag. Every
' layout branches on the shared _Paper80 flag for 42 or 32 columns, and the 80mm-only entry points
' return an empty string on 58mm paper. The e-money detail block is shared by the 58mm receipt,
' the 80mm slip and the reprint; all three choose alarm-slip or normal wording from the card
' record's processing-incomplete and settlement-incomplete flags.
Imports SELNOTIA.ConstantUtils
Imports SELNOTIA.PMHost

Partial Public MustInherit Class ReceiptPrinter

    ''' <summary>
    ''' 消費税等明細表示を作成する (58mm)
    ''' </summary>
    ''' <param name="buf"></param>
    ''' <param name="ri"></param>
    ''' <param name="td"></param>
    Private Sub ReceiptDetail58(ByRef buf As List(Of String), ByVal ri As RoomInfo, ByVal td As TransactionData)
        Dim is_credit As Boolean
        Dim sAmount As String

        ' With reduced-rate tax enabled, each rate gets its own target-amount row plus separate
        ' outside (外) and inside (内) tax rows, and zero tax amounts are suppressed. Otherwise a
        ' single consumption-tax summary is printed around the total.
        If ri.EnabledReducedTax Then

            ' The amount gets thousands separators and is right-aligned to 9 characters inside
            ' parentheses, so 12345 becomes "(      12,345)". The ", 2" alignment on the rate
            ' right-aligns it in two characters: 8 prints as " 8" and 10 prints as "10".
            sAmount = $"(   {ri.NormalTaxTargetAmount.ToString("#,0").PadLeft(9)})"
            buf.Add(Line(0, $"{ri.NormalTaxRate, 2}%対象額", 32, sAmount))
            ' The standard-rate target row prints even when the amount is zero, but its tax rows
            ' only appear for a positive target amount.
            If ri.NormalTaxTargetAmount > 0 Then
                Dim tax_name As String = $"{ri.NormalTaxRate, 2}%消費税"
                Dim outside_text As String = $" 外 {ri.NormalOutsideTax.ToString("#,0").PadLeft(9)} "
                Dim inside_text As String = $"(内 {ri.NormalInsideTax.ToString("#,0").PadLeft(9)})"
                If ri.NormalOutsideTax <> 0 Then
                    buf.Add(Line(0, tax_name, 32, outside_text))
                End If
                If ri.NormalInsideTax <> 0 Then
                    buf.Add(Line(0, tax_name, 32, inside_text))
                End If
            End If
            ' Unlike the standard rate, the reduced-rate block is skipped entirely, target row
            ' included, when the reduced target amount is not positive.
            If ri.ReducedTaxTargetAmount > 0 Then
                Dim tax_name As String = $"{ri.ReducedTaxRate, 2}%消費税"
                sAmount = $"(   {ri.ReducedTaxTargetAmount.ToString("#,0").PadLeft(9)})"
                Dim outside_text As String = $" 外 {ri.ReducedOutsideTax.ToString("#,0").PadLeft(9)} "
                Dim inside_text As String = $"(内 {ri.ReducedInsideTax.ToString("#,0").PadLeft(9)})"
                buf.Add(Line(0, $"{ri.ReducedTaxRate, 2}%対象額", 32, sAmount))
                If ri.ReducedOutsideTax <> 0 Then
                    buf.Add(Line(0, tax_name, 32, outside_text))
                End If
                If ri.ReducedInsideTax <> 0 Then
                    buf.Add(Line(0, tax_name, 32, inside_text))
                End If
            End If
            ' The rule is 32 dashes, the same 58mm line width that AlignText and MakeStampDutyMark
            ' use.
            buf.Add("--------------------------------")
            buf.Add(Line(0, "合計金額", 31, ri.BilledAmount.ToString("#,0")))

        Else

            ' Outside tax is listed above the total as an added amount and inside tax below it as
            ' an included portion; each row is printed only when positive.
            If ri.OutsideTax > 0 Then
                buf.Add(Line(0, "消費税", 31, ri.OutsideTax.ToString("#,0")))
            End If
            buf.Add(Line(0, "合計金額", 31, ri.BilledAmount.ToString("#,0")))
            If ri.InsideTax > 0 Then
                buf.Add(Line(0, "内消費税", 31, ri.InsideTax.ToString("#,0")))
            End If
        End If
        buf.Add("")
        ' The flag is true only when a card record exists and is marked processing-incomplete or
        ' settlement-incomplete; below, it decides which amount an Edy payment row shows.
        is_credit = (td.CreditTran IsNot Nothing AndAlso _
            (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete))
        ' Cash shows the money tendered and the change, each only when positive; the change row is
        ' wrapped in a {V2}...{} tag pair.
        If td.PaymentMethod = PaymentMethod.Cash Then
            If td.InsertedCash > 0 Then
                buf.Add(Line(0, "現金お預かり", 31, td.InsertedCash.ToString("#,0")))
            End If
            If td.ChangedCash > 0 Then
                buf.Add("{V2}" & Line(0, "お釣り", 31, td.ChangedCash.ToString("#,0")) & "{}")
            End If
        Else
            ' Offline card payments print the billed amount. Online payments print the card
            ' record's charge amount, except an incomplete Edy transaction, which falls back to
            ' the billed amount. Mobile code payments also get the card record's sequence number
            ' on its own row.
            If td.CreditOffline Then
                buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 31, td.BilledAmount.ToString("#,0")))
            Else
                If is_credit AndAlso (td.PaymentMethod = PaymentMethod.Edy) Then
                    buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 31, td.BilledAmount.ToString("#,0")))
                Else
                    buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 31, td.CreditTran.ChargeAmount.ToString("#,0")))
                End If
                If PaymentMethodUtil.IsMobileCodePayment(td.PaymentMethod) Then
                    buf.Add(Line(0, "(No." & td.CreditTran.SequenceNo & ")", 31, ""))
                End If
            End If
        End If

        ' Points, the stamp-duty frame and the receipt messages are emitted only when a payment
        ' result exists.
        If td.PaymentResult IsNot Nothing Then
            ' ポイント
            If ri.PointUse <> 0 OrElse ri.PointGain <> 0 OrElse ri.PointBalance <> 0 Then
                buf.Add("")
                If ri.PointUse <> 0 Then buf.Add(Line(0, "今回使用ポイント", 31, ri.PointUse.ToString("#,0")))
                If ri.PointGain <> 0 Then buf.Add(Line(0, "今回加算ポイント", 31, ri.PointGain.ToString("#,0")))
                ' This condition repeats the outer one, so the balance row appears whenever the
                ' point block is entered, even when the balance itself is zero.
                If ri.PointUse <> 0 OrElse ri.PointGain <> 0 OrElse ri.PointBalance <> 0 Then buf.Add(Line(0, "現在残りポイント", 31, ri.PointBalance.ToString("#,0")))
            End If

            ' Bath tax is summed over every order item so that it can be excluded from the
            ' stamp-duty base below.
            Dim total_bath_tax As Integer = 0 ' 入湯税対象額

            ' 入湯税対象額を集計する
            For Each item As OrderItem In ri.Items
                total_bath_tax += item.BathTax
            Next item

            ' 消費増税R01対応 NOTE:現金以外の場合は印紙なし 
            If td.PaymentMethod = PaymentMethod.Cash _
                AndAlso (ri.EnabledReducedTax AndAlso _
                        ri.BilledAmount - ri.NormalOutsideTax - ri.NormalInsideTax - ri.ReducedOutsideTax - ri.ReducedInsideTax - total_bath_tax >= My.Settings.StampDutyThreshold _
                        OrElse _
                         Not ri.EnabledReducedTax AndAlso _
                         ri.BilledAmount - ri.OutsideTax - ri.InsideTax - total_bath_tax >= My.Settings.StampDutyThreshold) Then

                ' In the enclosing test AndAlso binds tighter than OrElse, so for cash it reads:
                ' (reduced tax on and the bill minus both rates' taxes and bath tax reaches the
                ' threshold) or (reduced tax off and the bill minus outside tax, inside tax and
                ' bath tax reaches the threshold). For example, a 55,000 bill with 5,000 standard
                ' inside tax and no bath tax compares 50,000 against StampDutyThreshold. The
                ' PrintStampDutyMarking setting then chooses the framed text from settings over
                ' the fixed 収入印紙 box.
                If My.Settings.PrintStampDutyMarking Then
                    buf.AddRange(MakeStampDutyMark())
                Else
                    buf.AddRange(PrintRevenueStampColumn())
                End If
            End If

            ' The three lists are counted together, so the separating blank line appears only when
            ' at least one list holds a message; they print in the order Ad2, footer, Ad3.
            If td.PaymentResult.ReceiptAd2Messages.Count + _
                td.PaymentResult.ReceiptFooterMessages.Count + _
                td.PaymentResult.ReceiptAd3Messages.Count <> 0 Then
                buf.Add("")
                buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd2Messages))
                buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptFooterMessages))
                buf.AddRange(FormatReceiptMessages(td.PaymentResult.ReceiptAd3Messages))
            End If
        End If
        ' Edy・WAONの場合:
        If PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod) Then
            ' The e-money block is appended for contactless e-money methods whether or not a
            ' payment result exists.
            EmoneyInfo(td.CreditTran, td.PaymentMethod, buf) ' (削)11, (追加)11
        End If

        buf.Add("")
        buf.Add($"精算機番号：{My.Settings.TerminalID}")

        ' 出入庫番号
        If My.Settings.PrintGateCheckCode Then
            buf.Add("")
            ' The gate check code is placed inside a {JAN:...} tag, and only when the
            ' PrintGateCheckCode setting is on.
            buf.Add("{JAN:" & GateCheckCode.GetNextVal() & "}")
        End If
    End Sub

    ''' <summary>
    ''' アラームレシートと決済完了レシートを作成する
    ''' </summary>
    Protected Function FormatEmoneyAndQRInfo(ByVal ri As RoomInfo, ByVal td As TransactionData) As String
        ' Only 80mm paper has this slip; on 58mm an empty string is returned, and callers must
        ' treat that as nothing to print.
        Dim ret As String = ""
        If Not _Paper80 Then
            Return ""
        End If
        ret = FormatEmoneyAndQRInfo80(ri, td)
        Return ret
    End Function

    ''' <summary>
    ''' アラームレシートと決済完了レシートを作成する (80mm)
    ''' 
    ''' 決済完了レシート:
    '''   2017/01/01 00:00                    No.012345678（レシートNo) 
    '''   
    '''       合計金額                         \1,000（合計金額）
    '''   
    '''       現金                             \1,000（入金額)
    '''       お釣り                              \0（おつり)
    '''       
    '''       (電子マネー情報)
    '''   
    '''       精算機番号：120
    ''' 
    ''' アラームレシート:
    '''   2017/01/01 00:00
    '''         加盟店控え
    '''               
    '''      処理未了伝票（エラーのとき）
    '''      決済未完了伝票（決済に失敗したとき)
    '''   
    '''       (電子マネー情報)
    '''   
    ''' </summary>
    ''' <param name="ri"></param>
    ''' <param name="td"></param>
    ''' <returns></returns>
    Private Function FormatEmoneyAndQRInfo80(ByVal ri As RoomInfo, ByVal td As TransactionData) As String
        Dim buf As New List(Of String)
        ' Incompleteness switches the output to a merchant-copy alarm slip whose title depends on
        ' method and flag. Edy is checked first, then processing-incomplete, then
        ' settlement-incomplete.
        Dim is_transfer_incomplete As Boolean = (td.CreditTran IsNot Nothing AndAlso (td.CreditTran.IsProcessingIncomplete OrElse td.CreditTran.IsSettlementIncomplete))
        Dim is_edy As Boolean = (td.PaymentMethod = PaymentMethod.Edy)

        If is_transfer_incomplete Then
            ' アラームレシート
            buf.Add("        {VH2}加盟店控え{}")
            If is_edy Then
                buf.Add("")
                buf.Add("{VH2}Edyアラームレシート{}")
            ElseIf td.CreditTran.IsProcessingIncomplete Then
                buf.Add("")
                buf.Add("  {VH2}処理未了レシート{}")
            ElseIf td.CreditTran.IsSettlementIncomplete Then
                buf.Add("")
                buf.Add("{VH2}決済未完了レシート{}")
            End If
            buf.Add("")
        End If

        If (is_transfer_incomplete) Then
            ' Alarm slips omit the slip number. Completed slips print it zero-padded to nine
            ' digits, so slip 12345 shows as No.000012345.
            buf.Add(Line(0, $"{td.Timestamp:yyyy年MM月dd日 HH:mm}", 41, ""))
        Else
            buf.Add(Line(0, $"{td.Timestamp:yyyy年MM月dd日 HH:mm}", 41, $"No.{td.SlipNo:D9}"))
        End If

        ' 合計金額
        buf.Add("")
        ' Both the total and the payment-method row use the billed amount here, whereas the 58mm
        ' path prints the card charge amount for online payments.
        buf.Add(Line(0, "合計金額", 41, td.BilledAmount.ToString("#,0")))

        ' 支払金額
        buf.Add(Line(0, PaymentMethodUtil.GetName(td.PaymentMethod), 41, td.BilledAmount.ToString("#,0")))

        ' The sequence number is read from td.CreditTran, so mobile code payments need a card
        ' record to be present.
        If (PaymentMethodUtil.IsMobileCodePayment(td.PaymentMethod)) Then
            buf.Add(Line(0, "(No." & td.CreditTran.SequenceNo & ")", 41, ""))
        End If

        ' 電子マネー情報 
        buf.Add("")
        If (PaymentMethodUtil.IsContactlessEmoneyPayment(td.PaymentMethod)) Then
            ' Edy・WAONの場合:
            EmoneyInfo(td.CreditTran, td.PaymentMethod, buf) ' (削)11, (追加)11
        End If

        buf.Add("")
        buf.Add($"精算機番号：{My.Settings.TerminalID}")
        ' An empty entry follows {CUT}, so the {LF} join leaves one trailing line feed after the
        ' cut tag.
        buf.Add("{CUT}")
        buf.Add("") ' line feed
        ' Entries are joined with the literal {LF} tag, not newline characters, which makes the
        ' result one tagged string.
        Return String.Join("{LF}", buf.ToArray)
    End Function


    ''' <summary>
    ''' 電子マネーの再発行レシートを作成する
    '''  CreditTransactionData を渡されます。Permission クレジットの状態が渡されます。
    ''' </summary>
    Protected Function FormatEmoneyReprint(ByVal ct As CreditTransactionData) As String
        ' As with the payment slip, reprints exist only on 80mm paper; 58mm returns an empty
        ' string.
        Dim ret As String = ""
        If Not _Paper80 Then
            Return ""
        End If
        ret = FormatEmoneyReprint80(ct)
        Return ret
    End Function

    ''' <summary>
    ''' 電子マネーの再発行レシートを作成する (80mm)
    ''' </summary>
    ''' <param name="ct"></param>
    ''' <returns></returns>
    Private Function FormatEmoneyReprint80(ByVal ct As CreditTransactionData) As String
        Dim buf As New List(Of String)
        ' Incompleteness comes from ct itself rather than from the transaction data, so the
        ' reprint reflects the state of the card record passed in.
        Dim is_transfer_incomplete As Boolean = (ct.IsProcessingIncomplete OrElse ct.IsSettlementIncomplete)
        Dim is_edy As Boolean = (ct.Method = PaymentMethod.Edy)
        ' The current transaction comes from the DataManager singleton and may be Nothing. When it
        ' is, the confirmation checklist and the bottom merchant-copy label are left out.
        Dim td As TransactionData = DataManager.GetInstance().TransactionData

        If is_transfer_incomplete Then
            ' アラームレシート
            buf.Add("           {VH2}加盟店控え{}")
            If is_edy Then
                buf.Add("")
                buf.Add("{VH2}Edyアラームレシート{}")
            ElseIf ct.IsProcessingIncomplete Then
                buf.Add("")
                buf.Add("     {VH2}処理未了レシート{}")
            ElseIf ct.IsSettlementIncomplete Then
                buf.Add("")
                buf.Add("{VH2}決済未完了レシート{}")
            End If
            buf.Add("")
        Else
            ' For completed transactions the card-ID and payment labels vary by method; for
            ' example, TransitIC gives カード番号 and 交通系支払. Methods not listed keep カードID and the
            ' method name followed by 支払.
            Dim additional_msg As String = PaymentMethodUtil.GetName(ct.Method) & "支払"
            Dim cardid_name As String = "カードID"
            Select Case ct.Method
                Case PaymentMethod.ID
                    cardid_name = "会員番号"
                Case PaymentMethod.TransitIC
                    cardid_name = "カード番号"
                    additional_msg = "交通系支払"
                Case PaymentMethod.Edy
                    cardid_name = "Edy番号"
                Case PaymentMethod.Waon
                    cardid_name = "WAONカードID"
                Case PaymentMethod.Nanaco
                    cardid_name = "nanaco番号"
            End Select
            ' 再発行レシートは「消費」されるボタンを押したときのみ発行できる
            ' したがって transaction data は取得できると仮定する
            If td IsNot Nothing Then
                buf.Add("")
                ' The checklist asks for a match on card ID, amount and time of use. The amount
                ' comes from td.BilledAmount and the time from td.ErrorDate, formatted yy/MM/dd
                ' HH:mm:ss.
                buf.Add("{V2}!!以下①～③を確認して全ての条件に{}")
                buf.Add("{V2}一致する場合のみ、ｾﾙﾌﾚｼﾞ画面の{}")
                buf.Add("{V2}「会計済」ﾎﾞﾀﾝをおしてください。{}")
                buf.Add("{V2}一致していない場合は、ｾﾙﾌﾚｼﾞ画面の{}")
                buf.Add("{V2}「復帰」ﾎﾞﾀﾝを押し、有人レジで{}")
                buf.Add("{V2}改めてお会計をしてください。{}")
                buf.Add("")
                buf.Add("{V2}　①" & cardid_name & "がお客様が所持している{}")
                buf.Add("{V2}　　" & cardid_name & "と一致している{}")
                buf.Add("")
                buf.Add("{V2}　②" & additional_msg & "が" & td.BilledAmount.ToString("#,0") & "円{}")
                buf.Add("")
                buf.Add("{V2}　③「ご利用日」が「" & td.ErrorDate.ToString("yy/MM/dd HH:mm:ss") & "」{}")
                buf.Add("{V2}　　 周辺の日時になっている{}")
                buf.Add("")
            End If
        End If


        ' Edy・WAONの場合:
        EmoneyInfo(ct, ct.Method, buf)
        buf.Add("")
        buf.Add($"精算機番号：{My.Settings.TerminalID}")

        buf.Add("")
        If td IsNot Nothing Then
            ' The {V2} merchant-copy label is printed only when transaction data exists, the same
            ' condition that gates the checklist.
            buf.Add(Line(0, "", 47, "{V2}加盟店控え{}"))
            buf.Add("")
        End If
        buf.Add("{CUT}")

        ' Unlike FormatEmoneyAndQRInfo80, no empty entry follows {CUT}, so the joined string ends
        ' with the cut tag itself.
        Return String.Join("{LF}", buf.ToArray)
    End Function

    ''' <summary>
    ''' 電子マネー情報を作成する
    ''' </summary>
    Private Sub EmoneyInfo(ByVal ct As CreditTransactionData, ByVal pm As PaymentMethod, ByVal buf As List(Of String)) ' (削)11, (追加)11
        Logger.WriteTrace("DEBUG", "EmoneyInfo") ' (追加)11

        ' EmoneyInfo appends into the caller's list instead of returning text, so the block lands
        ' wherever the caller has reached in its slip.
        Dim is_transfer_incomplete As Boolean = (ct.IsProcessingIncomplete OrElse ct.IsSettlementIncomplete)
        Dim slip_name As String = PaymentMethodUtil.GetName(pm)

        ' タイトル
        If ct.IsProcessingIncomplete Then
            ' Processing-incomplete takes precedence over settlement-incomplete when both flags
            ' are set; a complete transaction gets 取引伝票.
            slip_name &= "未了伝票"
        ElseIf ct.IsSettlementIncomplete Then
            slip_name &= "決済未完了伝票"
        Else
            slip_name &= "取引伝票"
        End If

        ' 項目
        Dim terminal_name As String = "SPRWID"
        ' These defaults apply to any method not named in the Select Case below, and each case
        ' overrides only the labels it sets.
        Dim transaction_name As String = "取引通番"
        Dim sprw_name As String = "カード番号"
        Dim charge_name As String = PaymentMethodUtil.GetName(pm) & "支払"
        Dim before_name As String = PaymentMethodUtil.GetName(pm) & "決済前残高"
        Dim after_name As String = PaymentMethodUtil.GetName(pm) & "残高"
        Dim card_seq_name As String = "カード取引通番"

        Select Case pm
            Case PaymentMethod.QuicPay
                sprw_name = "カードID"
            Case PaymentMethod.ID
                sprw_name = "会員番号"
            Case PaymentMethod.TransitIC
                terminal_name = "店舗端末ID"
                charge_name = "交通系支払"
                before_name = "交通系支払前残高"
                after_name = "交通系支払後残高"
            Case PaymentMethod.Edy
                terminal_name = "上位端末ID"
                transaction_name = "Edy取引通番"
                sprw_name = "Edy番号"
                charge_name = "Edy支払"
                before_name = "取引前残高"
                after_name = "取引後残高"
                If is_transfer_incomplete Then
                    ' For an incomplete Edy transaction the whole title is replaced, not just its
                    ' suffix.
                    slip_name = "Edyｱﾗｰﾑﾚｼｰﾄ"
                End If
            Case PaymentMethod.Waon
                sprw_name = "WAONカードID"
            Case PaymentMethod.Nanaco
                terminal_name = "上位端末ID"
                sprw_name = "nanaco番号"
        End Select

        ' 出力を作る
        Dim offset As Integer = 0
        ' Rows are 42 columns on 80mm paper and 32 on 58mm; offset stays 0 on both.
        Dim len1 As Integer = 42
        Dim len2 As Integer = 42
        If Not _Paper80 Then
            offset = 0
            len1 = 32
            len2 = 32
        End If

        If Not is_transfer_incomplete Then
            ' A completed transaction that lacks its slip number or card number gets a warning
            ' that payment details may be missing; incomplete transactions skip this check.
            If ct.SlipNo = "" OrElse ct.MemberCode = "" Then
                buf.Add("")
                buf.Add("エラーがあったため決済情報が")
                buf.Add("欠落している可能性があります")
            End If
        End If

        buf.Add("")
        ' The title is centred over len2 columns by Shift_JIS byte width, so double-byte
        ' characters count as two.
        buf.Add(Util.CenteringSJIS(slip_name, len2))

        With ct
            buf.Add(Line(offset, "加盟店名", len1, .MerchantName))
            If .MerchantTelNo <> "" Then
                buf.Add(Line(offset, "加盟店TEL", len1, .MerchantTelNo))
            End If
            buf.Add(Line(offset, "ご利用日", len1, .TrnDate.ToString))
            buf.Add(Line(offset, "端末番号", len1, .TerminalNo))
            If (.SprwID <> "") Then
                buf.Add(Line(offset, terminal_name, len1, .SprwID))
            End If
            buf.Add(Line(offset, "伝票番号", len1, .SlipNo))

            If is_transfer_incomplete Then
                ' Incomplete transactions print MemberCode2 in the card-number row; completed ones
                ' print MemberCode.
                buf.Add(Line(offset, sprw_name, len1, .MemberCode2))
            Else
                buf.Add(Line(offset, sprw_name, len1, .MemberCode))
            End If

            If (.TransactionNo <> "") Then
                buf.Add(Line(offset, transaction_name, len1, .TransactionNo))
            End If
            ' AuthNo and Expiration are skipped when blank or whitespace-only. SprwID,
            ' TransactionNo and MerchantTelNo are compared with "" untrimmed.
            If .AuthNo.Trim <> "" Then
                buf.Add(Line(offset, "承認番号", len1, .AuthNo))
            End If
            If .Expiration.Trim <> "" Then
                buf.Add(Line(offset, "有効期限", len1, .Expiration))
            End If

            ' Only TransitIC, Edy, WAON and nanaco get the card sequence number and a large-print
            ' amount row.
            If pm = PaymentMethod.TransitIC OrElse pm = PaymentMethod.Edy OrElse pm = PaymentMethod.Waon OrElse pm = PaymentMethod.Nanaco Then ' (追加)11
                buf.Add(Line(offset, card_seq_name, len1, .CardSeqNo))
                ' The width grows by 12 to cover tag characters: "{V2}" and "{}" add six
                ' characters to each of the two tagged parts. In the .NET format " \\#,0", the
                ' doubled backslash escapes to a literal backslash, so 1000 prints as " \1,000".
                buf.Add(Line(offset, "{V2}金額{}", len1 + 12, "{V2}" & .ChargeAmount.ToString(" \\#,0") & "{}"))
            End If

            If is_transfer_incomplete AndAlso pm = PaymentMethod.Edy Then
                ' TransactionType "10" maps to 支払 and any other value to 取消; incomplete Edy
                ' transactions get the ｱﾗｰﾑ form.
                buf.Add(Line(offset, "取引種別", len1, If(.TransactionType = "10", "支払ｱﾗｰﾑ", "取消ｱﾗｰﾑ")))
            Else
                buf.Add(Line(offset, "取引種別", len1, If(.TransactionType = "10", "支払", "取消")))
            End If

            If pm = PaymentMethod.Edy Then
                buf.Add("Edy残高は以下のとおりです")
            End If
            If .BeforeBalance.Trim <> "" Then
                ' Balances are strings, converted with CInt only when non-blank; a non-numeric
                ' value makes CInt throw InvalidCastException. The charge row prints
                ' unconditionally.
                buf.Add(Line(offset, before_name, len1, CInt(.BeforeBalance).ToString("\\#,0")))
            End If
            buf.Add(Line(offset, charge_name, len1, .ChargeAmount.ToString("\\#,0")))
            If .AfterBalance.Trim <> "" Then
                buf.Add(Line(offset, after_name, len1, CInt(.AfterBalance).ToString("\\#,0")))
            End If

            ' WAON point rows appear only for completed transactions, and PointMessage is added
            ' verbatim as its own line.
            If pm = PaymentMethod.Waon AndAlso Not is_transfer_incomplete Then
                ' WAONポイント
                buf.Add("")
                buf.Add(Line(offset, "ポイント対象金額", len1, .PointTradeValue.ToString("\\#,0")))
                buf.Add(Line(offset, "今回ポイント", len1, .AddPoint.ToString("#,0")))
                buf.Add("")
                buf.Add(.PointMessage)
            End If
        End With
    End Sub

    ''' <summary>
    ''' 電子マネー情報を作成する
    ''' </summary>
    Private Function EmoneyInfoText(ByVal ct As CreditTransactionData, ByVal pm As PaymentMethod) As String
        ' Builds the same block as EmoneyInfo but returns it as a {LF}-joined string with a
        ' trailing blank entry.
        Logger.WriteTrace("DEBUG", "EmoneyInfoText")

        Dim buf As New List(Of String)
        Dim is_transfer_incomplete As Boolean = (ct.IsProcessingIncomplete OrElse ct.IsSettlementIncomplete)
        Dim slip_name As String = PaymentMethodUtil.GetName(pm)

        ' タイトル
        If ct.IsProcessingIncomplete Then
            slip_name &= "未了伝票"
        ElseIf ct.IsSettlementIncomplete Then
            slip_name &= "決済未完了伝票"
        Else
            slip_name &= "取引伝票"
        End If

        ' 項目
        Dim terminal_name As String = "SPRWID"
        Dim transaction_name As String = "取引通番"
        Dim sprw_name As String = "カード番号"
        Dim charge_name As String = PaymentMethodUtil.GetName(pm) & "支払"
        Dim before_name As String = PaymentMethodUtil.GetName(pm) & "決済前残高"
        Dim after_name As String = PaymentMethodUtil.GetName(pm) & "残高"
        Dim card_seq_name As String = "カード取引通番"

        Select Case pm
            Case PaymentMethod.QuicPay
                sprw_name = "カードID"
            Case PaymentMethod.ID
                sprw_name = "会員番号"
            Case PaymentMethod.TransitIC
                terminal_name = "店舗端末ID"
                charge_name = "交通系支払"
                before_name = "交通系支払前残高"
                after_name = "交通系支払後残高"
            Case PaymentMethod.Edy
                terminal_name = "上位端末ID"
                transaction_name = "Edy取引通番"
                sprw_name = "Edy番号"
                charge_name = "Edy支払"
                before_name = "取引前残高"
                after_name = "取引後残高"
                If is_transfer_incomplete Then
                    slip_name = "Edyｱﾗｰﾑﾚｼｰﾄ"
                End If
            Case PaymentMethod.Waon
                sprw_name = "WAONカードID"
            Case PaymentMethod.Nanaco
                terminal_name = "上位端末ID"
                sprw_name = "nanaco番号"
        End Select

        ' 出力を作る
        Dim offset As Integer = 0
        Dim len1 As Integer = 42
        Dim len2 As Integer = 42
        If Not _Paper80 Then
            offset = 0
            len1 = 32
            len2 = 32
        End If

        If Not is_transfer_incomplete Then
            If ct.SlipNo = "" OrElse ct.MemberCode = "" Then
                buf.Add("")
                buf.Add("エラーがあったため決済情報が")
                buf.Add("欠落している可能性があります")
            End If
        End If

        buf.Add("")
        buf.Add(Util.CenteringSJIS(slip_name, len2))

        With ct
            buf.Add(Line(offset, "加盟店名", len1, .MerchantName))
            If .MerchantTelNo <> "" Then
                buf.Add(Line(offset, "加盟店TEL", len1, .MerchantTelNo))
            End If
            buf.Add(Line(offset, "ご利用日", len1, .TrnDate.ToString))
            buf.Add(Line(offset, "端末番号", len1, .TerminalNo))
            If (.SprwID <> "") Then
                buf.Add(Line(offset, terminal_name, len1, .SprwID))
            End If
            buf.Add(Line(offset, "伝票番号", len1, .SlipNo))

            If is_transfer_incomplete Then
                buf.Add(Line(offset, sprw_name, len1, .MemberCode2))
            Else
                buf.Add(Line(offset, sprw_name, len1, .MemberCode))
            End If

            If (.TransactionNo <> "") Then
                buf.Add(Line(offset, transaction_name, len1, .TransactionNo))
            End If
            If .AuthNo.Trim <> "" Then
                buf.Add(Line(offset, "承認番号", len1, .AuthNo))
            End If
            If .Expiration.Trim <> "" Then
                buf.Add(Line(offset, "有効期限", len1, .Expiration))
            End If

            If pm = PaymentMethod.TransitIC OrElse pm = PaymentMethod.Edy OrElse pm = PaymentMethod.Waon OrElse pm = PaymentMethod.Nanaco Then ' (追加)11
                buf.Add(Line(offset, card_seq_name, len1, .CardSeqNo))
                buf.Add(Line(offset, "{V2}金額{}", len1 + 12, "{V2}" & .ChargeAmount.ToString(" \\#,0") & "{}"))
            End If

            If is_transfer_incomplete AndAlso pm = PaymentMethod.Edy Then
                buf.Add(Line(offset, "取引種別", len1, If(.TransactionType = "10", "支払ｱﾗｰﾑ", "取消ｱﾗｰﾑ")))
            Else
                buf.Add(Line(offset, "取引種別", len1, If(.TransactionType = "10", "支払", "取消")))
            End If

            If pm = PaymentMethod.Edy Then
                buf.Add("Edy残高は以下のとおりです")
            End If
            If .BeforeBalance.Trim <> "" Then
                buf.Add(Line(offset, before_name, len1, CInt(.BeforeBalance).ToString("\\#,0")))
            End If
            buf.Add(Line(offset, charge_name, len1, .ChargeAmount.ToString("\\#,0")))
            If .AfterBalance.Trim <> "" Then
                buf.Add(Line(offset, after_name, len1, CInt(.AfterBalance).ToString("\\#,0")))
            End If

            ' Unlike EmoneyInfo, the point-target and earned-point rows depend on a positive
            ' PointTradeValue. The blank line and PointMessage still print for every completed
            ' WAON transaction.
            If pm = PaymentMethod.Waon AndAlso Not is_transfer_incomplete Then
                ' WAONポイント
                If .PointTradeValue > 0 Then
                    buf.Add("")
                    buf.Add(Line(offset, "ポイント対象金額", len1, .PointTradeValue.ToString("\\#,0")))
                    buf.Add(Line(offset, "今回ポイント", len1, .AddPoint.ToString("#,0")))
                End If
                buf.Add("")
                buf.Add(.PointMessage)
            End If

        End With
        buf.Add("")

        Return String.Join("{LF}", buf.ToArray)
    End Function

    ''' <summary>
    ''' 枠付き(印紙貼付)を作成する（収入印紙）
    ''' </summary>
    Private Function MakeStampDutyMark() As IEnumerable(Of String)

        ' StampDutyFormat is split on the two-character sequence backslash-n, because VB string
        ' literals have no escapes; each piece becomes one framed line.
        Dim txt As String = My.Settings.StampDutyFormat

        Dim lines() As String = txt.Split(New String() {"\n"}, StringSplitOptions.None)

        ' The frame width is the largest Shift_JIS byte length after {...} tags are removed, since
        ' tags take no print columns. Odd widths round up to even (13 becomes 14), because each ─
        ' counts as two bytes and lenm\2 of them must span lenm columns.
        Dim lenm As Integer = lines.Select(Function(s) Util.LenBSJIS(Text.RegularExpressions.Regex.Replace(s, "{.*?}", ""))).Max()
        lenm += (lenm And 1)

        Dim maxc As Integer = 32
        If _Paper80 Then
            maxc = 42
        End If
        ' Four columns go to the two double-byte side characters, and half of what remains becomes
        ' the left margin; lenm 14 on 58mm gives (32-14-4)\2 = 7 spaces. A width above maxc-4
        ' makes the count negative, and New String then throws an ArgumentOutOfRangeException.
        Dim pad As String = New String(" ", (maxc - lenm - 4) \ 2)

        Dim l As New List(Of String)
        ' When _IsIMU is set, the frame opens with {LINESPACING:25} and closes with
        ' {LINESPACING:30}; otherwise only the {FEED0}/{FEED1} tags surround it.
        If _IsIMU = True Then
            l.Add("{LINESPACING:25}{FEED0}" & pad & "┌" & New String("─", lenm \ 2) & "┐")
        Else
            l.Add("{FEED0}" & pad & "┌" & New String("─", lenm \ 2) & "┐")
        End If

        l.Add(pad & "│" & New String(" ", lenm) & "│")
        For Each s As String In lines
            ' Content lines are inserted as written, tags included; only the width calculation
            ' strips tags.
            l.Add(pad & "│" & s & "│")
        Next
        l.Add(pad & "│" & New String(" ", lenm) & "│")
        If _IsIMU = True Then
            l.Add(pad & "└" & New String("─", lenm \ 2) & "┘{FEED1}{LINESPACING:30}")
        Else
            l.Add(pad & "└" & New String("─", lenm \ 2) & "┘{FEED1}")
        End If

        Return l
    End Function

    ''' <summary>
    ''' 枠付き(印紙貼付)を作成する（収入印紙）
    ''' </summary>
    Private Function PrintRevenueStampColumn() As IEnumerable(Of String)

        ' head is 12 Shift_JIS bytes (two spaces, four double-byte characters, two spaces), which
        ' is why lenh is fixed at 12 and the borders use six ─.
        Dim head As String = "  収入印紙  "

        Dim lenh As Integer = 12

        Dim maxc As Integer = 32
        If _Paper80 Then
            maxc = 42
        End If
        ' The left margin is (32-12-4)\2 = 8 spaces on 58mm and (42-12-4)\2 = 13 on 80mm.
        Dim pad As String = New String(" ", (maxc - lenh - 4) \ 2)

        Dim l As New List(Of String)
        If _IsIMU = True Then
            l.Add("{LINESPACING:25}{FEED0}" & pad & "┌" & New String("─", lenh \ 2) & "┐")
        Else
            l.Add("{FEED0}" & pad & "┌" & New String("─", lenh \ 2) & "┐")
        End If

        ' One blank row sits above the heading and three below it, leaving empty space inside the
        ' frame.
        l.Add(pad & "│" & New String(" ", lenh) & "│")
        l.Add(pad & "│" & head & "│")
        l.Add(pad & "│" & New String(" ", lenh) & "│")
        l.Add(pad & "│" & New String(" ", lenh) & "│")
        l.Add(pad & "│" & New String(" ", lenh) & "│")
        If _IsIMU = True Then
            l.Add(pad & "└" & New String("─", lenh \ 2) & "┘{FEED1}{LINESPACING:30}")
        Else
            l.Add(pad & "└" & New String("─", lenh \ 2) & "┘{FEED1}")
        End If

        Return l
    End Function

    ''' <summary>
    ''' アドウェア2・フッタのメッセージを整形する
    ''' </summary>
    ''' <param name="input">元になるメッセージ</param>
    ''' <returns>印刷用の文字列</returns>
    Private Function FormatReceiptMessages(input As IEnumerable(Of String)) As String()
        ' Each message's first character selects the size ("1" plain, "2" {V2}, "3" {VH2}) and its
        ' second is the alignment code passed to AlignText; the rest is text. For example,
        ' "3CWelcome" becomes "{VH2}", the padded "Welcome", then "{}". Empty messages are
        ' dropped, while single-character messages and unknown size codes pass through unchanged,
        ' prefix included. Nothing input yields an empty array.
        Dim output As New List(Of String)
        If input IsNot Nothing Then
            For Each msg As String In input
                If msg <> "" Then
                    If msg.Length >= 2 Then
                        Dim i As String = msg.Substring(0, 1)
                        Dim k As String = msg.Substring(1, 1)

                        Dim text As String = msg.Substring(2)
                        Dim text_out As String = Nothing

                        If i = "1" Then
                            ' small char
                            text_out = AlignText(text, False, k)
                        ElseIf i = "2" Then
                            text_out = "{V2}" & AlignText(text, False, k) & "{}"
                        ElseIf i = "3" Then
                            text_out = "{VH2}" & AlignText(text, True, k) & "{}"
                        Else
                            ' 通常の出力
                            text_out = msg
                        End If
                        output.Add(text_out)
                    Else
                        output.Add(msg)
                    End If
                End If
            Next
        End If
        Return output.ToArray
    End Function

    ''' <summary>
    ''' 行揃え
    ''' </summary>
    ''' <param name="text">揃える文字列</param>
    ''' <param name="wide">倍角文字の場合は True</param>
    ''' <param name="align">行揃え L/C/R</param>
    ''' <returns>揃えられた文字列</returns>
    Private Function AlignText(text As String, wide As Boolean, align As String) As String
        ' "L" and any code other than "C" or "R" leave the text unpadded; only left padding is
        ' ever added.
        If align = "L" Then
            Return text
        End If
        Dim sw As Integer = 32
        If _Paper80 Then
            sw = 42
        End If
        ' Width is counted in Shift_JIS bytes and doubled for wide text. For a 10-byte wide text
        ' centred on 58mm, (32-20)\2 = 6 is halved to 3 spaces, because the spaces sit inside the
        ' double-width tag. Text as wide as the line or wider gets a non-positive pad and is
        ' returned as is.
        Dim calced As Integer = Util.LenBSJIS(text)
        If wide Then
            calced *= 2 ' Bigの場合だけ横2倍
        End If
        Dim pad As Integer = 0
        If align = "C" Then
            pad = (sw - calced) \ 2
            If wide Then
                pad = pad \ 2
            End If
        ElseIf align = "R" Then
            pad = sw - calced
            If wide Then
                pad = pad \ 2
            End If
        End If
        If pad > 0 Then
            Return New String(" ", pad) & text
        Else
            Return text
        End If
    End Function

    ''' <summary>
    ''' Picks the 58mm or 80mm credit slip. When DataManager holds a current transaction, the slip
    ''' text is saved under that transaction's ID with the current time, and it is returned whether
    ''' or not it was saved.
    ''' </summary>
    Protected Function FormatCredit(ctd As CreditTransactionData, Optional print_sign As Boolean = False) As String
        Dim ret As String = ""
        If Not _Paper80 Then
            ret = FormatCredit58(ctd, print_sign)
        Else
            ret = FormatCredit80(ctd, print_sign)
        End If

        If DataManager.GetInstance().TransactionData IsNot Nothing Then
            DataManager.GetInstance().SaveReceipt(DataManager.GetInstance().TransactionData.ID, ret, Now)
        End If
        Return ret
    End Function

End Class
