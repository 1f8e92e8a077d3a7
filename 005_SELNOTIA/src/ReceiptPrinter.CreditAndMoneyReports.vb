' Builds the text of receipts for the printer: card transaction slips in a 58mm layout (32
' columns) and an 80mm layout (42 columns), plus a report of the cash held in the money unit. Each
' method collects lines in a List(Of String), writes printer markup inside braces as plain text
' ({V2}, {H2}, {FEED0}, {FEED1}, {LINESPACING:n}, with {} closing a span), adds {CUT} as the last
' line and joins everything with "{LF}" into one string. Both slip formatters read every printed
' field from the CreditTransactionData they are given. The print_sign flag turns the copy label
' into the financial-institution copy and adds a signature box. The 80mm slip also reads the
' shared TransactionData from DataManager to print a check notice above the slip.
Imports Newtonsoft.Json

Partial Public MustInherit Class ReceiptPrinter
    Inherits Printer

    ''' <summary> クレジット取引報告書の作成 (58mmプリンタ専用) </summary>
    Private Function FormatCredit58(ByVal ctd As CreditTransactionData, ByVal print_sign As Boolean) As String
        ' Each entry becomes one printed line once the entries are joined with "{LF}" at the end.
        Dim report As New List(Of String)

        '決済失敗時の警告表記
        If Not ctd Is Nothing AndAlso (ctd.IsProcessingIncomplete OrElse ctd.IsSettlementIncomplete) Then
            ' When processing or settlement did not finish, this error banner goes above the slip,
            ' and the full slip is still printed after it, so the printout is marked as a
            ' transaction that did not go through.
            report.Add("")
            report.Add("{VH2} **決済エラー**{}")
            report.Add("")
            report.Add("   この取引は成立していません")
            report.Add("")
        End If

        ' master is the copy label. It is centred in the header and printed again at the right of
        ' the footer. With print_sign the fixed financial-institution label replaces ctd.Receipt
        ' in both places.
        Dim master As String = ctd.Receipt
        If print_sign Then
            master = "金融機関控"
        End If

        '通常の報告書を印字
        report.Add("{FEED0}" & Util.CenteringSJIS(ctd.Title, 32))
        ' The label is centred in 16 columns, half of the 32-column width, because the {H2} span
        ' prints it at double width.
        report.Add("{H2}" & Util.CenteringSJIS(master, 16) & "{}")
        ' There are three layouts. Debit cards show a bank and account with no expiry column.
        ' UnionPay adds its own number, process sequence and send time. Every other method gets
        ' the bilingual card-company layout.
        Select Case ctd.Method 'カードの種類で分割
            Case PaymentMethod.DebitCard 'デビットカードの場合
                If ctd.MerchantName <> "" Then
                    report.Add("────────────────")
                    report.Add(Line(0, "加盟店名", 32, ctd.MerchantName))
                    report.Add(Line(0, "", 32, ctd.MerchantTelNo))
                End If
                report.Add("────────────────")
                report.Add(Line(0, "ご利用日", 32, $"{ctd.TrnDate:yy/MM/dd HH:mm:ss}"))
                report.Add("────────────────")
                report.Add(Line(0, "金融機関名", 32, ctd.CompanyName))
                report.Add(Line(0, "口座番号", 32, ctd.MaskedMemberCode))
                report.Add(Line(0, "端末番号", 32, ctd.TerminalNo))
                report.Add("─────┬────┬─────")
                report.Add(" 伝票番号 │        │ 承認番号")
                report.Add($"   {ctd.SlipNo:@@@@@}  │        │  {ctd.AuthNo:@@@@@@}")
                report.Add("─────┼────┼─────")
                report.Add(" 取引区分 │        │ 商品区分")
                report.Add($"{Util.CenteringSJIS(ctd.TransactionType, 10):@@@@@@@@@@}│        │   {ctd.ProductDiv:@@@@}")
                report.Add("─────┴────┴─────")
                ' In VB "\\" is two backslashes. In the custom numeric format the first escapes
                ' the second, so 1234 prints as "\1,234", and the backslash shows as a yen sign on
                ' Japanese printer fonts.
                report.Add(Line(0, "金額", 32, ctd.ChargeAmount.ToString("\\#,0")))
                report.Add("────────────────")
                report.Add("{V2}" & Line(0, "合計金額", 32, ctd.ChargeAmount.ToString("\\#,0")) & "{}")
            Case PaymentMethod.UnionPay 'UnionPayの場合
                If ctd.MerchantName <> "" Then
                    report.Add("────────────────")
                    report.Add(Line(0, "加盟店名", 32, ctd.MerchantName))
                    report.Add(Line(0, "MERCHANT", 32, ctd.MerchantTelNo))
                End If
                report.Add("────────────────")
                report.Add(Line(0, "ご利用日 DATE", 32, $"{ctd.TrnDate:yy/MM/dd HH:mm:ss}"))
                report.Add("────────────────")
                report.Add(Line(0, "金融機関", 32, ctd.CompanyName))
                report.Add("BANK NAME")
                report.Add(Line(0, "ｶｰﾄﾞ番号", 32, ctd.MaskedMemberCode))
                report.Add("CARD NO")
                report.Add(Line(0, "端末番号 TERMINAL", 32, ctd.TerminalNo))
                report.Add("──────┬─────┬──────")
                report.Add("  伝票番号  │ 有効期限 │  承認番号")
                report.Add($"    {ctd.SlipNo:@@@@@}   │   {ctd.MaskedExpiration:@@@@@}  │   {ctd.AuthNo:@@@@@@}")
                report.Add("  SLIP NO.  │ EXP DATE │  AUTH NO")
                report.Add("──────┼─────┼──────")
                report.Add("  銀聯番号  │ 処理通番 │  取引内容")
                report.Add($"   {ctd.CUP_NO:@@@@@@}   │  {ctd.CUP_PROCESS_SEQ:@@@@@@}  │ {Util.CenteringSJIS(ctd.TransactionType, 10):@@@@@@@@@@}")
                report.Add("            │ TRANS NO │  TXN TYPE")
                report.Add("──────┴─────┴──────")
                report.Add(Line(0, "銀聯送信日時", 32, ctd.CUP_SEND_DATE))
                report.Add("────────────────")
                ' The width is 32 + 10 because the two arguments carry 10 markup characters
                ' ("{V2}" 4 + "{}" 2 + "{V2}" 4) that are not printed. The closing "{}" is
                ' appended after Line returns.
                report.Add(Line(0, "{V2}合計金額{} TOTAL AMOUNT", 42, "{V2}" & ctd.ChargeAmount.ToString("\\#,0")) & "{}")
            Case Else
                If ctd.MerchantName <> "" Then
                    report.Add("────────────────")
                    report.Add(Line(0, "加盟店名", 32, ctd.MerchantName))
                    report.Add(Line(0, "MERCHANT", 32, ctd.MerchantTelNo))
                End If
                report.Add("────────────────")
                report.Add(Line(0, "ご利用日 DATE", 32, $"{ctd.TrnDate:yy/MM/dd HH:mm:ss}"))
                report.Add("────────────────")
                report.Add(Line(0, "ｶｰﾄﾞ会社", 32, ctd.CompanyName))
                report.Add("CARD COMPANY")
                report.Add(Line(0, "ｶｰﾄﾞ番号", 32, ctd.MaskedMemberCode))
                report.Add("CARD NO")
                report.Add(Line(0, "端末番号 TERMINAL", 32, ctd.TerminalNo))
                report.Add("──────┬─────┬──────")
                report.Add("  伝票番号  │ 有効期限 │  承認番号")
                report.Add($"    {ctd.SlipNo:@@@@@}   │   {ctd.MaskedExpiration:@@@@@}  │   {ctd.AuthNo:@@@@@@}")
                report.Add("  SLIP NO.  │ EXP DATE │  APP CODE")
                report.Add("──────┼─────┼──────")
                report.Add("  取引区分  │ 支払区分 │  商品区分")
                report.Add($" {Util.CenteringSJIS(ctd.TransactionType, 10):@@@@@@@@@@} │   一括   │    {ctd.ProductDiv:@@@@}")
                report.Add("  TRAN TYPE │ PMT TYPE │  COM CODE")
                report.Add("──────┴─────┴──────")
                report.Add(Line(0, "金額 AMOUNT", 32, ctd.ChargeAmount.ToString("\\#,0")))
                report.Add("────────────────")
                report.Add("{V2}" & Line(0, "合計金額", 32, ctd.ChargeAmount.ToString("\\#,0")) & "{}")
                report.Add("TOTAL AMOUNT")
        End Select

        'ブランドに応じてIC or NFC印字方法を変更
        If ctd.Inform1 & ctd.Inform2 & ctd.Inform3 <> "" Then
            report.Add("────────────────")
            If ctd.Inform1 <> "" Then
                report.Add(Util.SubStrSJIS(ctd.Inform1, 0, 32))
            End If
            If ctd.Inform2 <> "" Then
                report.Add(Util.SubStrSJIS(ctd.Inform2, 0, 32))
            End If
            If ctd.Inform3 <> "" Then
                report.Add(Util.SubStrSJIS(ctd.Inform3, 0, 32))
            End If
        End If

        'カード会社のコピー指定時は署名欄を追加
        If print_sign Then
            ' The signature box is printed only on the print_sign copy. It comes after the totals
            ' and before the chip data.
            report.Add("────────────────")
            report.Add("┌──────────────┐")
            report.Add("{V2}│ご署名                      │{}")
            report.Add("│SIGNATURE                   │")
            report.Add("│                            │")
            report.Add("│                            │")
            report.Add("└──────────────┘")
        End If

        'こちらは全ブランド共通
        'NFC用追加
        If ctd.AID & ctd.CardSeqNo & ctd.ATC & ctd.ApplicationLabel <> "" Then
            report.Add("────────────────")
            If ctd.AID <> "" Then report.Add(Line(0, "AID", 32, ctd.AID))
            If ctd.CardSeqNo <> "" AndAlso ctd.ATC <> "" Then
                report.Add(Line(0, $"C{ctd.CardSeqNo:@@}  A{ctd.ATC:@@@@@@@@@@}", 32, ctd.ApplicationLabel))
            ElseIf ctd.CardSeqNo <> "" Then
                report.Add(Line(0, $"C{ctd.CardSeqNo:@@}", 32, ctd.ApplicationLabel))
            Else
                report.Add(Line(0, $"A{ctd.ATC:@@@@@@@@@@}", 32, ctd.ApplicationLabel))
            End If
        End If

        'NFC用追加(ラベル)
        If ctd.NFCLabel <> "" Then
            ' On the 58mm layout the "NFC" heading and the label take two lines. The 80mm layout
            ' puts them on one line.
            report.Add("NFC")
            report.Add(ctd.NFCLabel)
        End If

        report.Add("────────────────")
        If ctd.ARC <> "" Then
            ' The footer puts ARC on the left and the copy label on the right. Without an ARC,
            ' only the right-aligned label is printed. {FEED1} follows in both cases before the
            ' cut.
            report.Add(Line(0, $"ARC : {ctd.ARC:@@}", 32, master) & "{FEED1}")
        Else
            report.Add(Line(0, "", 32, master) & "{FEED1}")
        End If

        report.Add("{CUT}")
        ' Lines are separated by the "{LF}" token, not by newline characters, and no separator
        ' follows the final {CUT}.
        Return String.Join("{LF}", report.ToArray())
    End Function 'FormatCredit58(ByVal ctd As CreditTransactionData, ByVal print_sign As Boolean) As String

    ''' <summary> クレジット取引報告書の作成 (80mmプリンタ専用) </summary>
    Private Function FormatCredit80(ByVal ctd As CreditTransactionData, ByVal print_sign As Boolean) As String
        Dim report As New List(Of String)
        ' This is the 80mm column count. It replaces the fixed 32 used by the 58mm slip, and every
        ' Line call and header width below is derived from it.
        Dim linelen As Integer = 42 '幅

        '決済失敗時の警告表記
        If Not ctd Is Nothing AndAlso (ctd.IsProcessingIncomplete OrElse ctd.IsSettlementIncomplete) Then
            ' The 80mm error banner is two lines without the blank spacer lines used in the 58mm
            ' version.
            report.Add("{VH2}  **決済エラー**{}")
            report.Add("この取引は成立していません")
        End If

        'カード金額不一致時
        Dim dtm As TransactionData = DataManager.GetInstance().TransactionData
        If dtm IsNot Nothing AndAlso dtm.IsCATResultCheckRequired AndAlso PaymentMethodUtil.IsCardPayment(dtm.PaymentMethod) Then
            report.Add("")
            report.Add("{V2}!!以下①～③を確認して全ての条件に{}")
            report.Add("{V2}一致する場合のみ、POSで精算機MENUの{}")
            report.Add("{V2}「会計取消」を実施してください。{}")
            report.Add("{V2}一致していない場合はｾﾙﾌﾚｼﾞの{}")
            report.Add("{V2}「復帰」ﾎﾞﾀﾝを押し、有人ﾚｼﾞで改めて{}")
            report.Add("{V2}お会計をしてください。!!{}")
            report.Add("")
            ' Debit payments are checked against the account number. Every other card payment is
            ' checked against the card number, matching what the slip body prints for each method.
            If dtm.PaymentMethod = PaymentMethod.DebitCard Then
                report.Add("{V2}　①口座番号がお客様のカードと一致{}")
                report.Add("{V2}　　している{}")
            Else
                report.Add("{V2}　①ｶｰﾄﾞ番号がお客様が所持している{}")
                report.Add("{V2}　　ｶｰﾄﾞ番号と一致している{}")
            End If
            report.Add("")
            ' The expected amount uses "#,0" with a trailing 円, so 1234 prints as "決済金額が1,234円"
            ' with no yen-sign prefix.
            report.Add("{V2}　②決済金額が" & dtm.BilledAmount.ToString("#,0") & "円{}")
            report.Add("")
            ' The quoted date is split across two lines. This line opens the quote and the next
            ' one closes it, so both must change together.
            report.Add("{V2}　③「ご利用日」が「" & dtm.ErrorDate.ToString("yy/MM/dd HH:mm:ss") & "{}")
            report.Add("{V2}　　」周辺の日時になっている{}")
            report.Add("")
        End If

        Dim master As String = ctd.Receipt
        If print_sign Then
            master = "金融機関控"
        End If

        '通常の報告書を印字
        report.Add("{FEED0}" & Space(0) & Util.CenteringSJIS(ctd.Title, linelen))
        ' Space(0) is an empty string. The / operator gives the Double 21.5, and CInt rounds
        ' halves to even, so the label is centred in 22 columns for the double-width {H2} span.
        report.Add(Space(0) & "{H2}" & Util.CenteringSJIS(master, CInt((linelen + 1) / 2)) & "{}")
        Select Case ctd.Method 'カードの種類で分割
            Case PaymentMethod.DebitCard 'デビットカードの場合
                If ctd.MerchantName <> "" Then
                    report.Add("─────────────────────")
                    report.Add(Line(0, "加盟店名", linelen, ctd.MerchantName))
                    report.Add(Line(0, "", linelen, ctd.MerchantTelNo))
                End If
                report.Add("─────────────────────")
                report.Add(Line(0, "ご利用日", linelen, $"{ctd.TrnDate:yy/MM/dd HH:mm:ss}"))
                report.Add("─────────────────────")
                report.Add(Line(0, "金融機関名", linelen, ctd.CompanyName))
                report.Add(Line(0, "口座番号", linelen, ctd.MaskedMemberCode))
                report.Add(Line(0, "端末番号", linelen, ctd.TerminalNo))
                ' Line spacing drops to 25 at the top border of the table and is set back to 30 on
                ' its bottom border. Everything printed after the table therefore keeps the
                ' spacing of 30, and the two tokens have to stay paired.
                report.Add("{LINESPACING:25}{FEED0}───────┬─────┬───────")
                report.Add("   伝票番号   │          │   承認番号")
                report.Add($"     {ctd.SlipNo:@@@@@}    │          │     {ctd.AuthNo:@@@@@@}")
                report.Add("───────┼─────┼───────")
                report.Add("   取引区分   │          │   商品区分")
                report.Add($"  {Util.CenteringSJIS(ctd.TransactionType, 10):@@@@@@@@@@}  │          │     {ctd.ProductDiv:@@@@}")
                report.Add("───────┴─────┴───────{FEED1}{LINESPACING:30}")
                report.Add(Line(0, "金額", linelen, ctd.ChargeAmount.ToString("\\#,0")))
                report.Add("─────────────────────")
                report.Add("{V2}" & Line(0, "合計金額", linelen, ctd.ChargeAmount.ToString("\\#,0")) & "{}")
            Case PaymentMethod.UnionPay 'UnionPayの場合
                If ctd.MerchantName <> "" Then
                    report.Add("─────────────────────")
                    report.Add(Line(0, "加盟店名", linelen, ctd.MerchantName))
                    report.Add(Line(0, "MERCHANT", linelen, ctd.MerchantTelNo))
                End If
                report.Add("─────────────────────")
                report.Add(Line(0, "ご利用日 DATE", linelen, $"{ctd.TrnDate:yy/MM/dd HH:mm:ss}"))
                report.Add("─────────────────────")
                report.Add(Line(0, "金融機関", linelen, ctd.CompanyName))
                report.Add("BANK NAME")
                report.Add(Line(0, "ｶｰﾄﾞ番号", linelen, ctd.MaskedMemberCode))
                report.Add("CARD NO")
                report.Add(Line(0, "端末番号 TERMINAL", linelen, ctd.TerminalNo))
                report.Add("{LINESPACING:25}{FEED0}───────┬──────┬──────")
                report.Add("   伝票番号   │  有効期限  │  承認番号")
                report.Add($"     {ctd.SlipNo:@@@@@}    │    {ctd.MaskedExpiration:@@@@@}   │   {ctd.AuthNo:@@@@@@}")
                report.Add("   SLIP NO.   │  EXP DATE  │  AUTH NO")
                report.Add("───────┼──────┼──────")
                report.Add("   銀聯番号   │  処理通番  │  取引内容")
                ' The process-sequence field here has seven @ placeholders where the 58mm UnionPay
                ' row has six.
                report.Add($"    {ctd.CUP_NO:@@@@@@}    │   {ctd.CUP_PROCESS_SEQ:@@@@@@@}  │ {Util.CenteringSJIS(ctd.TransactionType, 10):@@@@@@@@@@}")
                report.Add("              │  TRANS NO  │  TXN TYPE")
                report.Add("───────┴──────┴──────{FEED1}{LINESPACING:30}")
                report.Add(Line(0, "銀聯送信日時", linelen, ctd.CUP_SEND_DATE))
                report.Add("─────────────────────")
                ' The width is 42 + 10 to offset the 10 markup characters inside the arguments, as
                ' in the 58mm version. The amount format has a leading space, so 1234 becomes "
                ' \1,234".
                report.Add(Line(0, "{V2}合計金額{} TOTAL AMOUNT", linelen + 10, "{V2}" & ctd.ChargeAmount.ToString(" \\#,0")) & "{}")
            Case Else
                If ctd.MerchantName <> "" Then
                    report.Add("─────────────────────")
                    report.Add(Line(0, "加盟店名", linelen, ctd.MerchantName))
                    report.Add(Line(0, "MERCHANT", linelen, ctd.MerchantTelNo))
                End If
                report.Add("─────────────────────")
                report.Add(Line(0, "ご利用日 DATE", linelen, $"{ctd.TrnDate:yy/MM/dd HH:mm:ss}"))
                report.Add("─────────────────────")
                report.Add(Line(0, "ｶｰﾄﾞ会社", linelen, ctd.CompanyName))
                report.Add("CARD COMPANY")
                report.Add(Line(0, "ｶｰﾄﾞ番号", linelen, ctd.MaskedMemberCode))
                report.Add("CARD NO")
                report.Add(Line(0, "端末番号 TERMINAL", linelen, ctd.TerminalNo))
                report.Add("{LINESPACING:25}{FEED0}───────┬─────┬───────")
                report.Add("   伝票番号   │ 有効期限 │   承認番号")
                report.Add($"     {ctd.SlipNo:@@@@@}    │   {ctd.MaskedExpiration:@@@@@}  │    {ctd.AuthNo:@@@@@@}")
                report.Add("   SLIP NO.   │ EXP DATE │   APP CODE")
                report.Add("───────┼─────┼───────")
                report.Add("   取引区分   │ 支払区分 │   商品区分")
                report.Add($"  {Util.CenteringSJIS(ctd.TransactionType, 10):@@@@@@@@@@}  │   一括   │     {ctd.ProductDiv:@@@@}")
                report.Add("   TRAN TYPE  │ PMT TYPE │   COM CODE")
                report.Add("───────┴─────┴───────{FEED1}{LINESPACING:30}")
                report.Add(Line(0, "金額 AMOUNT", linelen, ctd.ChargeAmount.ToString("\\#,0")))
                report.Add("─────────────────────")
                report.Add("{V2}" & Line(0, "合計金額", linelen, ctd.ChargeAmount.ToString("\\#,0")) & "{}")
                report.Add("TOTAL AMOUNT")
        End Select

        'ブランドに応じてIC or NFC印字方法を変更
        If ctd.Inform1 & ctd.Inform2 & ctd.Inform3 <> "" Then
            report.Add("─────────────────────")
            If ctd.Inform1 <> "" Then
                ' Chip lines are cut to 36 columns here, not to the full 42-column width.
                report.Add(Util.SubStrSJIS(ctd.Inform1, 0, 36) & "")
            End If
            If ctd.Inform2 <> "" Then
                report.Add(Util.SubStrSJIS(ctd.Inform2, 0, 36) & "")
            End If
            If ctd.Inform3 <> "" Then
                report.Add(Util.SubStrSJIS(ctd.Inform3, 0, 36) & "")
            End If
        End If

        'カード会社のコピー指定時は署名欄を追加
        If print_sign Then
            report.Add("─────────────────────")
            ' As with the tables, the signature box is printed at line spacing 25, and spacing
            ' goes back to 30 after its bottom border.
            report.Add("{LINESPACING:25}{FEED0}┌───────────────────┐")
            report.Add("{V2}│ご署名                                │{}")
            report.Add("│SIGNATURE                             │")
            report.Add("│                                      │")
            report.Add("│                                      │")
            report.Add("└───────────────────┘{FEED1}{LINESPACING:30}")
        End If

        'こちらは全ブランド共通
        'NFC用追加
        If ctd.AID & ctd.CardSeqNo & ctd.ATC & ctd.ApplicationLabel <> "" Then
            report.Add("─────────────────────")
            If ctd.AID <> "" Then report.Add(Line(0, "AID", linelen, ctd.AID))
            If ctd.CardSeqNo <> "" AndAlso ctd.ATC <> "" Then
                report.Add(Line(0, $"C{ctd.CardSeqNo:@@}  A{ctd.ATC:@@@@@@@@@@}", linelen, ctd.ApplicationLabel))
            ElseIf ctd.CardSeqNo <> "" Then
                report.Add(Line(0, $"C{ctd.CardSeqNo:@@}", linelen, ctd.ApplicationLabel))
            Else
                report.Add(Line(0, $"A{ctd.ATC:@@@@@@@@@@}", linelen, ctd.ApplicationLabel))
            End If
        End If

        'NFC用追加(ラベル)
        If ctd.NFCLabel <> "" Then
            report.Add($"NFC {ctd.NFCLabel:@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@}")
        End If

        report.Add("─────────────────────")
        If ctd.ARC <> "" Then
            ' The footer is the same as in the 58mm slip, but right-aligned across the 42-column
            ' width.
            report.Add(Line(0, $"ARC : {ctd.ARC:@@}", linelen, master) & "{FEED1}")
        Else
            report.Add(Line(0, "", linelen, master) & "{FEED1}")
        End If
        report.Add("{CUT}")
        Return String.Join("{LF}", report.ToArray())
    End Function 'FormatCredit80(ByVal ctd As CreditTransactionData, ByVal print_sign As Boolean) As String

    ''' <summary> 在高レポートの作成 </summary>
    Protected Function FormatMoneyReport() As String
        ' This report does not use any transaction data. It reads the money unit's current counts
        ' and prints one line per denomination and then their total.
        Dim report As New List(Of String)

        ' Any denomination missing from the counts string stays at 0, so it still prints as a zero
        ' line and adds nothing to the total.
        Dim money1 As Integer = 0
        Dim money5 As Integer = 0
        Dim money10 As Integer = 0
        Dim money50 As Integer = 0
        Dim money100 As Integer = 0
        Dim money500 As Integer = 0
        Dim money1000 As Integer = 0
        Dim money2000 As Integer = 0
        Dim money5000 As Integer = 0
        Dim money10000 As Integer = 0

        ' Entries are separated by ',' or ';' and each entry is "denomination:count". For example,
        ' "1000:3;100:12" sets money1000 = 3 and money100 = 12. Empty entries and unknown
        ' denominations match no Case and are skipped. If a denomination appears twice, the later
        ' entry wins. Integer.Parse throws on a count that is not numeric.
        Dim counts = DeviceManager.GetMoneyUnit().GetCounts().Split(",;".ToCharArray)

        For Each item In counts
            Dim temp = item.Split(":"c)
            Select Case temp(0)
                Case "1"
                    money1 = Integer.Parse(temp(1))
                Case "5"
                    money5 = Integer.Parse(temp(1))
                Case "10"
                    money10 = Integer.Parse(temp(1))
                Case "50"
                    money50 = Integer.Parse(temp(1))
                Case "100"
                    money100 = Integer.Parse(temp(1))
                Case "500"
                    money500 = Integer.Parse(temp(1))
                Case "1000"
                    money1000 = Integer.Parse(temp(1))
                Case "2000"
                    money2000 = Integer.Parse(temp(1))
                Case "5000"
                    money5000 = Integer.Parse(temp(1))
                Case "10000"
                    money10000 = Integer.Parse(temp(1))
            End Select
        Next

        report.Add("{V2}精算機 在高レポート{}")
        report.Add("")

        ' The terminal number comes from the application settings, and the time stamp is the local
        ' time at which the report is built.
        report.Add(String.Format("精算機番号：{0}", My.Settings.TerminalID))
        report.Add(DateTime.Now.ToString("yyyy年MM月dd日 HH時mm分現在"))
        report.Add("")
        ' PadLeft(4) right-aligns counts of up to four digits under each other. A longer count
        ' pushes the 枚 suffix to the right on that line only.
        report.Add("  10000円  " + money10000.ToString.PadLeft(4) & "枚")
        report.Add("   5000円  " + money5000.ToString.PadLeft(4) & "枚")
        report.Add("   2000円  " + money2000.ToString.PadLeft(4) & "枚")
        report.Add("   1000円  " + money1000.ToString.PadLeft(4) & "枚")
        report.Add("    500円  " + money500.ToString.PadLeft(4) & "枚")
        report.Add("    100円  " + money100.ToString.PadLeft(4) & "枚")
        report.Add("     50円  " + money50.ToString.PadLeft(4) & "枚")
        report.Add("     10円  " + money10.ToString.PadLeft(4) & "枚")
        report.Add("      5円  " + money5.ToString.PadLeft(4) & "枚")
        report.Add("      1円  " + money1.ToString.PadLeft(4) & "枚")

        report.Add("")

        ' The total is the sum of count × face value in Integer arithmetic. With 3 × 1000 and 12 ×
        ' 100 it is 4200, printed as "合計金額  4,200円".
        report.Add("合計金額  " + _
            (money1 +
            (money5 * 5) +
            (money10 * 10) +
            (money50 * 50) +
            (money100 * 100) +
            (money500 * 500) +
            (money1000 * 1000) +
            (money2000 * 2000) +
            (money5000 * 5000) +
            (money10000 * 10000)).ToString("#,0") & "円")
        ' The report ends with {CUT} and is joined with "{LF}", like the credit slips, so it goes
        ' through the same printer markup handling.
        report.Add("{CUT}")
        Return String.Join("{LF}", report.ToArray())
    End Function
End Class
