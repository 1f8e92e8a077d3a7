' Builds the text of the terminal's printed reports and receipts: sales, deposit or withdrawal,
' collection, check-in, closing, and card-terminal sales. Each Format function assembles a list of
' lines, puts brace tags such as {V2}, {H2} or {CUT} into the text, and joins the lines with the
' {LF} tag into one string. TranslateCommands later replaces each brace tag through a
' caller-supplied function. The Print and status members here are overridable no-ops for
' subclasses to fill in. The shared _Paper80 flag chooses between the 80 and 58 layouts, and the
' header lines read My.Settings and DeviceManager.
Imports System.Collections.Generic
Imports SELNOTIA.PMHost
Imports System.Text

Partial Public MustInherit Class ReceiptPrinter

#Region "フォーマット"

    ''' <summary>
    ''' Merges the money unit's current counts with the sales figures in rep. Card and code-payment
    ''' lines appear only for enabled devices, and the report ends with a per-denomination cash
    ''' table and its total.
    ''' </summary>
    Protected Function FormatSalesReport(rep As DataManager.SalesReportData) As String
        Dim data As New List(Of String)
        Dim mu = DeviceManager.GetMoneyUnit()
        Dim cfg = mu.GetCounts()
        ' The counts string is split on both ',' and ';' into "denomination:count" entries. For
        ' example, "1000:3;500:2" sets cnt1000 to 3 and cnt500 to 2, and leaves every other
        ' counter at 0.
        Dim cntdata = cfg.Split(","c, ";"c)
        Dim cnt1 As Integer
        Dim cnt5 As Integer
        Dim cnt10 As Integer
        Dim cnt50 As Integer
        Dim cnt100 As Integer
        Dim cnt500 As Integer
        Dim cnt1000 As Integer
        Dim cnt2000 As Integer
        Dim cnt5000 As Integer
        Dim cnt10000 As Integer
        For Each sd In cntdata
            Dim st = sd.Split(":"c)
            ' Keys that match no case, including an empty entry left by a trailing separator, are
            ' skipped. A matched key must be followed by a colon and an integer, or the indexing
            ' or Integer.Parse throws.
            Select Case st(0)
                Case "1"
                    cnt1 = Integer.Parse(st(1))
                Case "5"
                    cnt5 = Integer.Parse(st(1))
                Case "10"
                    cnt10 = Integer.Parse(st(1))
                Case "50"
                    cnt50 = Integer.Parse(st(1))
                Case "100"
                    cnt100 = Integer.Parse(st(1))
                Case "500"
                    cnt500 = Integer.Parse(st(1))
                Case "1000"
                    cnt1000 = Integer.Parse(st(1))
                Case "2000"
                    cnt2000 = Integer.Parse(st(1))
                Case "5000"
                    cnt5000 = Integer.Parse(st(1))
                Case "10000"
                    cnt10000 = Integer.Parse(st(1))
            End Select
        Next
        data.Add("{V2}精算機 取引レポート{}")
        data.Add("")
        data.Add($"精算機番号：{My.Settings.TerminalID}")
        data.Add(DateTime.Now.ToString("yyyy年MM月dd日 HH時mm分"))
        data.Add("")
        ' In these lines, {x,3:0} right-aligns the count in 3 characters and {x,8:#,0}
        ' right-aligns the amount with thousands separators in 8 characters. For example, 12345
        ' prints as "  12,345".
        data.Add($"  入金(イ)    {rep.NumOfDeposit,3:0}件 {rep.TotalDeposit,8:#,0}円")
        data.Add($"  出金(ロ)    {rep.NumOfWithdraw,3:0}件 {rep.TotalWithdraw,8:#,0}円")
        data.Add($"  現金売上(ハ){rep.NumOfTrans,3:0}件 {rep.TotalSales,8:#,0}円")
        data.Add($"    (売上入金)      {rep.TotalInput,8:#,0}円")
        data.Add($"    (釣銭出金)      {rep.TotalOutput,8:#,0}円")
        data.Add($"  釣銭不足    {rep.NumOfShortage,3:0}件 {rep.TotalShortage,8:#,0}円")
        data.Add($"  ｴﾗｰ入金     {rep.NumOfErrorDeposit,3:0}件 {rep.TotalErrorDeposit,8:#,0}円")
        data.Add($"  回収(ニ)    {rep.NumOfCollect,3:0}件 {rep.TotalCollect,8:#,0}円")
        data.Add($"  繰越現金(ホ)      {rep.CarryOver,8:#,0}円")
        ' The whole cashless block, including its blank separator line, is skipped when the CAT
        ' device is disabled. Each offline line prints only when its count is nonzero.
        If DeviceManager.IsCatEnabled Then
            data.Add("")
            If DeviceManager.IsCreditEnabled Then
                ' The card lines are driven by the payment methods the credit terminal reports, so
                ' a method it does not list gets no line even when credit is enabled.
                Dim pm = DeviceManager.GetCreditTerminal.GetSupportedPaymentMethods()
                If pm.Contains(PaymentMethod.CreditCard) Then
                    data.Add($"  ｸﾚｼﾞｯﾄ売上  {rep.NumOfCreditTrans,3:0}件 {rep.TotalCreditSales,8:#,0}円")
                    If rep.NumOfCreditTransOffline <> 0 Then
                        data.Add($"  ｸﾚｼﾞｯﾄｵﾌﾗｲﾝ {rep.NumOfCreditTransOffline,3:0}件 {rep.TotalCreditSalesOffline,8:#,0}円")
                    End If
                End If
                If pm.Contains(PaymentMethod.DebitCard) Then
                    data.Add($"  ﾃﾞﾋﾞｯﾄ売上  {rep.NumOfJDebitTrans,3:0}件 {rep.TotalJDebitSales,8:#,0}円")
                    If rep.NumOfJDebitTransOffline <> 0 Then
                        data.Add($"  ﾃﾞﾋﾞｯﾄｵﾌﾗｲﾝ {rep.NumOfJDebitTransOffline,3:0}件 {rep.TotalJDebitSalesOffline,8:#,0}円")
                    End If
                End If
                If pm.Contains(PaymentMethod.UnionPay) Then
                    data.Add($"  銀聯売上    {rep.NumOfUnionPayTrans,3:0}件 {rep.TotalUnionPaySales,8:#,0}円")
                    If rep.NumOfUnionPayTransOffline <> 0 Then
                        data.Add($"  銀聯ｵﾌﾗｲﾝ   {rep.NumOfUnionPayTransOffline,3:0}件 {rep.TotalUnionPaySalesOffline,8:#,0}円")
                    End If
                End If
            End If
            If DeviceManager.IsEmoneyEnabled Then
                data.Add($"  電子ﾏﾈｰ売上 {rep.NumOfEmoneyTrans,3:0}件 {rep.TotalEmoneySales,8:#,0}円")
                If rep.NumOfEmoneyTransOffline <> 0 Then
                    data.Add($"  電子ﾏﾈｰｵﾌﾗｲﾝ{rep.NumOfEmoneyTransOffline,3:0}件 {rep.TotalEmoneySalesOffline,8:#,0}円")
                End If
            End If
            If DeviceManager.IsMobileCodePaymentEnabled() Then
                data.Add($"  ｺｰﾄﾞ決済売上{rep.NumOfCodePayTrans,3:0}件 {rep.TotalCodePaySales,8:#,0}円")
                If rep.NumOfCodePayTransOffline <> 0 Then
                    data.Add($" ｺｰﾄﾞ決済ｵﾌﾗｲﾝ{rep.NumOfCodePayTransOffline,3:0}件 {rep.TotalCodePaySalesOffline,8:#,0}円")
                End If
            End If
        End If
        data.Add("")
        ' The label under this line shows which figures make up the expected cash. The total
        ' itself comes precomputed in rep.ExpectedCash and is not recalculated here.
        data.Add($"  予定現金        {rep.ExpectedCash,10:#,0}円")
        data.Add("  (イ-ロ+ハ-ニ+ホ)")
        data.Add($"  実際現金        {rep.Cash,10:#,0}円")
        data.Add($"  違算金          {rep.DifferenceCash,10:#,0}円")
        data.Add("")
        ' When the unit cannot read its counts, the heading marks the table as expected values
        ' rather than measured ones.
        data.Add(If(mu.SupportsReadCounts, "  現金在高", "  現金在高（予定値）"))
        data.Add("      10000円  " + cnt10000.ToString.PadLeft(4) + "枚")
        data.Add("       5000円  " + cnt5000.ToString.PadLeft(4) + "枚")
        data.Add("       2000円  " + cnt2000.ToString.PadLeft(4) + "枚")
        data.Add("       1000円  " + cnt1000.ToString.PadLeft(4) + "枚")
        data.Add("        500円  " + cnt500.ToString.PadLeft(4) + "枚")
        data.Add("        100円  " + cnt100.ToString.PadLeft(4) + "枚")
        data.Add("         50円  " + cnt50.ToString.PadLeft(4) + "枚")
        data.Add("         10円  " + cnt10.ToString.PadLeft(4) + "枚")
        data.Add("          5円  " + cnt5.ToString.PadLeft(4) + "枚")
        data.Add("          1円  " + cnt1.ToString.PadLeft(4) + "枚")
        data.Add("")
        ' The counts are passed to CountToValue in ascending denomination order, from 1 yen to
        ' 10000 yen.
        data.Add("合計金額  " + MoneyUnit.CountToValue(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000).ToString("#,0") + "円")
        data.Add("{CUT}")
        ' The lines are separated by the {LF} tag instead of a newline, so the result stays a
        ' single tagged string.
        Return Join(data.ToArray, "{LF}")
    End Function

    ''' <summary>
    ''' Prints all ten denominations, including zero rows, from 10000 yen down to 1 yen. For
    ''' example, fixDifference=True and deposit=False give the title "{V2}精算機 違算金 出金{}".
    ''' </summary>
    Protected Function FormatDepositReport(deposit As Boolean, fixDifference As Boolean,
                                           cnt1 As Integer, cnt5 As Integer,
                                           cnt10 As Integer, cnt50 As Integer,
                                           cnt100 As Integer, cnt500 As Integer,
                                           cnt1000 As Integer, cnt2000 As Integer,
                                           cnt5000 As Integer, cnt10000 As Integer) As String
        Dim data As New List(Of String)
        data.Add("{V2}精算機 " + If(fixDifference, "違算金 ", "") + If(deposit, "入金", "出金") + "{}")
        data.Add("")
        data.Add($"精算機番号：{My.Settings.TerminalID}")
        data.Add(DateTime.Now.ToString("yyyy年MM月dd日 HH時mm分"))
        data.Add("")
        ' The names array and the counts array must stay in the same ascending order, because the
        ' loop indexes both with i.
        Dim ncounts = {"1円", "5円", "10円", "50円", "100円", "500円", "1000円", "2000円", "5000円", "10000円"}
        Dim counts = {cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000}
        For i As Integer = ncounts.Length - 1 To 0 Step -1
            ' The name is padded to 12 characters and the count to 4, which lines the "枚" column
            ' up across rows.
            data.Add(ncounts(i).PadLeft(12) + counts(i).ToString.PadLeft(4) + "枚")
        Next
        data.Add("")
        data.Add("合計金額  " + MoneyUnit.CountToValue(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500,
                                                    cnt1000, cnt2000, cnt5000, cnt10000).ToString("#,0") + "円")
        data.Add("{CUT}")
        Return Join(data.ToArray, "{LF}")
    End Function

    ''' <summary>
    ''' The cnt arguments are the counted pieces and the req arguments are the requested pieces for
    ''' each denomination. Only denominations with a positive request get a row.
    ''' </summary>
    Protected Function FormatCollectReport(cnt1 As Integer, cnt5 As Integer,
                                           cnt10 As Integer, cnt50 As Integer,
                                           cnt100 As Integer, cnt500 As Integer,
                                           cnt1000 As Integer, cnt2000 As Integer,
                                           cnt5000 As Integer, cnt10000 As Integer,
                                           req1 As Integer, req5 As Integer,
                                           req10 As Integer, req50 As Integer,
                                           req100 As Integer, req500 As Integer,
                                           req1000 As Integer, req2000 As Integer,
                                           req5000 As Integer, req10000 As Integer) As String
        Dim data As New List(Of String)
        data.Add("{V2}精算機 回収{}")
        data.Add("")
        data.Add($"精算機番号：{My.Settings.TerminalID}")
        data.Add(DateTime.Now.ToString("yyyy年MM月dd日 HH時mm分"))
        data.Add("")
        Dim ncounts = {"1円", "5円", "10円", "50円", "100円", "500円", "1000円", "2000円", "5000円", "10000円"}
        Dim counts = {cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000}
        Dim reqs = {req1, req5, req10, req50, req100, req500, req1000, req2000, req5000, req10000}
        For i As Integer = ncounts.Length - 1 To 0 Step -1
            If reqs(i) > 0 Then
                ' The planned count is appended only when it is below 9999 and differs from the
                ' actual count. For example, req100=20 with cnt100=18 appends " (予定 20枚)", while
                ' req100=18 appends nothing.
                data.Add(ncounts(i).PadLeft(12) + counts(i).ToString.PadLeft(4) + "枚" + If(reqs(i) < 9999 AndAlso reqs(i) <> counts(i), " (予定 " + reqs(i).ToString + "枚)", ""))
            End If
        Next
        data.Add("")
        ' The total is computed inline from every cnt argument, so it also includes pieces in
        ' denominations whose rows were hidden because their request was 0.
        data.Add("合計金額  " + (cnt1 + cnt5 * 5 + cnt10 * 10 + cnt50 * 50 + cnt100 * 100 + cnt500 * 500 + cnt1000 * 1000 + cnt2000 * 2000 + cnt5000 * 5000 + cnt10000 * 10000).ToString("#,0") + "円")
        data.Add("{CUT}")
        Return Join(data.ToArray, "{LF}")
    End Function

#End Region

    ''' <summary>
    ''' コマンドを翻訳する
    ''' </summary>
    Protected Shared Function TranslateCommands(input As String, translatefunc As Func(Of String, String)) As String
        ' Copies text unchanged and replaces each "{name}" with translatefunc(name). For example,
        ' "A{CUT}B" becomes "A" + translatefunc("CUT") + "B".
        Dim sb As New StringBuilder
        For i As Integer = 0 To input.Length - 1
            If input(i) = "{"c Then
                ' コマンド開始
                Dim j As Integer = 0
                ' The search stops at the first '}', so tags do not nest. If no '}' follows,
                ' nothing is appended for this '{' and scanning resumes at the next character.
                For j = i + 1 To input.Length - 1
                    If input(j) = "}"c Then
                        'j = End of tag
                        Dim cmdlen As Integer = j - i - 1
                        sb.Append(translatefunc.Invoke(input.Substring(i + 1, cmdlen)))
                        ' Setting i to the closing brace lets the outer loop's increment resume
                        ' just after the tag.
                        i = j
                        Exit For
                    End If
                Next
            Else
                sb.Append(input(i))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The base class always reports paper present. Subclasses that can sense paper override this
    ''' property and PaperNearEnd.
    ''' </summary>
    Public Overridable ReadOnly Property PaperEnd As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property PaperNearEnd As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The base implementation does nothing. PollStatus calls it, so an override here is what
    ''' refreshes printer state.
    ''' </summary>
    Public Overridable Sub UpdateStatus()

    End Sub

    Public Overridable Sub PrintCheckinReceipt(cr As CheckinResult)
    End Sub

    Protected Function FormatCheckinReceipt(cr As CheckinResult) As String
        If Not _Paper80 Then
            Return FormatCheckinReceipt58(cr)
        Else
            Return FormatCheckinReceipt80(cr)
        End If
    End Function

    Private Function FormatCheckinReceipt80(cr As CheckinResult) As String
        Dim s As New List(Of String)
        s.Add("{H2}" + AlignText("- ご入室伝票 -", True, "C") + "{}")
        s.Add("")
        s.Add("{H2}" + cr.CheckinTime.ToString("yyyy年MM月dd日  HH時mm分") + "{}")
        ' With business-type selection on, the room number is left out when the current check-in
        ' type appears in the comma-separated HighlightRoomNameBType setting. For example, with
        ' "2,5" and CheckInType 5, only the room name prints.
        If My.Settings.SelectBusinessType Then
            'Businesstype表示する部屋名のリスト
            Dim HighlightRoomNames As String() = My.Settings.HighlightRoomNameBType.Split(",")
            If HighlightRoomNames.Any(Function(x)
                                          Dim r = 0
                                          ' The type is read from DataManager's shared
                                          ' CheckinInfo, not from cr. Entries that are not
                                          ' integers never match.
                                          Return Integer.TryParse(x, r) AndAlso r = DataManager.GetInstance.CheckinInfo.CheckInType
                                      End Function) Then
                s.Add("{H2}お部屋   {VH2}" & cr.RoomName & "{}")
            Else
                s.Add("{H2}お部屋   {VH2}" + cr.RoomNo + "{} " + cr.RoomName + "{}")
            End If
        Else
            s.Add("{H2}お部屋   {VH2}" + cr.RoomNo + "{} " + cr.RoomName + "{}")
        End If
        s.Add(New String("-"c, 48))

        If Not CheckinConfig.ExitTimeHidden Then
            ' Hours come from Math.Floor(TotalHours), so stays past a day are kept whole. For
            ' example, 26 h 30 min prints as 26時間30分, while Minutes supplies only the remainder.
            s.Add("{H2}" + $"ご利用時間   {CInt(Math.Floor(cr.StayingTime.TotalHours)):00}時間{cr.StayingTime.Minutes:00}分" + "{}")
            ' The exit time is check-in time plus the stay, formatted as hours and minutes only,
            ' so a stay that crosses midnight shows no date.
            s.Add("{H2}" + $"ご退室予定     {cr.CheckinTime.Add(cr.StayingTime):HH時mm分}" + "{}")
        End If
        s.Add(New String("-"c, 48))
        s.Add("{H2}" + $"人数           {cr.NumberOfGuest,4}名様" + "{}")
        s.Add(New String("-"c, 48))
        s.AddRange(FormatReceiptMessages(cr.FooterMessages))
        ' The barcode text is "TT" followed by the formatted guest id. The check character
        ' computed by AddCheckDigit already accounts for the "TT" prefix.
        s.Add("{CODE39:TT" + AddCheckDigit(cr.GuestID) + "}")
        s.Add("{CUT}")
        Return Join(s.ToArray, "{LF}")
    End Function

    Private Function FormatCheckinReceipt58(cr As CheckinResult) As String
        Dim s As New List(Of String)
        s.Add("{H2}" + AlignText("- ご入室伝票 -", True, "C") + "{}")
        s.Add("")
        ' Unlike the 80 layout, the date line includes the weekday, and the room line does not
        ' depend on the business-type setting.
        s.Add(cr.CheckinTime.ToString("yyyy年MM月dd日(dddd)  HH時mm分"))
        s.Add("お部屋   {H2}" + cr.RoomNo + "{} " + cr.RoomName + "{}")
        s.Add(New String("-"c, 32))

        If Not CheckinConfig.ExitTimeHidden Then
            s.Add("ご利用時間 {H2}" + $"{CInt(Math.Floor(cr.StayingTime.TotalHours)):00}時間{cr.StayingTime.Minutes:00}分" + "{}")
            s.Add("ご退室予定     {H2}" + $"{cr.CheckinTime.Add(cr.StayingTime):HH時mm分}" + "{}")
        End If
        s.Add(New String("-"c, 32))

        s.Add("人数           {H2}" + $"{cr.NumberOfGuest,4}名様" + "{}")
        s.AddRange(FormatReceiptMessages(cr.FooterMessages))
        s.Add("{CODE39:TT" + AddCheckDigit(cr.GuestID) + "}")
        s.Add("{CUT}")
        Return Join(s.ToArray, "{LF}")
    End Function
    ''' <summary>
    ''' D4 pads the id to at least four digits without cutting longer ids. The check character is
    ''' appended only when the RequireCheckDigit setting is on.
    ''' </summary>
    Private Function AddCheckDigit(gid As Integer) As String
        Dim result As String
        If My.Settings.RequireCheckDigit Then
            Const code39Code As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%"
            ' Code 39 mod-43 check. The 58 equals the values of the "TT" prefix, since T sits at
            ' position 29 of the table. Every digit of the id is summed. For example, gid
            ' 123 gives 58+0+1+2+3 = 64, and 64 mod 43 = 21, which is "L", so the result is
            ' "0123L".
            Dim check As Integer = 58
            Dim rest As Integer = gid
            Do While rest <> 0
                check += rest Mod 10
                rest \= 10
            Loop
            check = check Mod 43
            ' After Mod 43 the index falls between 0 and 42, and the table holds exactly 43
            ' characters.
            result = gid.ToString("D4") + code39Code(check)
        Else
            result = gid.ToString("D4")
        End If
        Return result
    End Function


    Public Overridable Sub PrintClosingReport(srd As DataManager.SalesReportData, dci As DailyClosingInfo)

    End Sub

    ''' <summary>
    ''' The paper-width switch works the same way as in FormatCheckinReceipt.
    ''' </summary>
    Protected Function FormatClosingReport(srd As DataManager.SalesReportData, dci As DailyClosingInfo) As String
        If Not _Paper80 Then
            Return FormatClosingReport58(srd, dci)
        Else
            Return FormatClosingReport80(srd, dci)
        End If
    End Function

    ''' <summary>
    ''' This narrow layout prints the expected and actual amounts and the collected counts, but no
    ''' difference line and no collected total.
    ''' </summary>
    Private Function FormatClosingReport58(srd As DataManager.SalesReportData, dci As DailyClosingInfo) As String
        Dim s As New List(Of String)
        s.Add("{V2}精算機 締切{}")
        s.Add("")
        s.Add($"精算機番号：{My.Settings.TerminalID}")
        s.Add(DateTime.Now.ToString("yyyy年MM月dd日 HH時mm分"))
        s.Add("")
        s.Add("予定金額{H2}" + $"{dci.ExpectedCashAmount,10:#,0}円" + "{}")
        s.Add("実際金額{H2}" + $"{dci.ActualCashAmount,10:#,0}円" + "{}")
        s.Add("")
        s.Add(New String("-"c, 32))
        ' The collected piece counts arrive as a single string in dci.CollectCounts, and
        ' MoneyCountData turns that string into per-denomination fields.
        Dim md As New MoneyUnit.MoneyCountData(dci.CollectCounts)
        s.Add(" 10,000 × {H2}" & $"{md.C10000,7:#,0}枚" & "{}")
        s.Add("  5,000 × {H2}" & $"{md.C5000,7:#,0}枚" & "{}")
        s.Add("  2,000 × {H2}" & $"{md.C2000,7:#,0}枚" & "{}")
        s.Add("  1,000 × {H2}" & $"{md.C1000,7:#,0}枚" & "{}")
        s.Add("    500 × {H2}" & $"{md.C500,7:#,0}枚" & "{}")
        s.Add("    100 × {H2}" & $"{md.C100,7:#,0}枚" & "{}")
        s.Add("     50 × {H2}" & $"{md.C50,7:#,0}枚" & "{}")
        s.Add("     10 × {H2}" & $"{md.C10,7:#,0}枚" & "{}")
        s.Add("      5 × {H2}" & $"{md.C5,7:#,0}枚" & "{}")
        s.Add("      1 × {H2}" & $"{md.C1,7:#,0}枚" & "{}")
        s.Add("{CUT}")
        Return Join(s.ToArray, "{LF}")
    End Function

    Private Function FormatClosingReport80(srd As DataManager.SalesReportData, dci As DailyClosingInfo) As String
        Dim s As New List(Of String)
        s.Add("{V2}精算機 締切{}")
        s.Add("")
        s.Add($"精算機番号：{My.Settings.TerminalID}")
        s.Add(DateTime.Now.ToString("yyyy年MM月dd日 HH時mm分"))
        s.Add("")
        s.Add("{H2}予定金額" + $"{dci.ExpectedCashAmount,10:#,0}円" + "{}")
        s.Add("{H2}実際金額" + $"{dci.ActualCashAmount,10:#,0}円" + "{}")
        ' The difference line comes from the sales report srd, not from dci.
        s.Add("{H2}違 算 金" + $"{srd.DifferenceCash,10:#,0}円" + "{}")
        s.Add("")
        s.Add(New String("-"c, 42))
        Logger.WriteTrace("DEBUG", "cc=" & dci.CollectCounts)
        Dim md As New MoneyUnit.MoneyCountData(dci.CollectCounts)
        s.Add("{H2}回収金額" + $"{md.GetValue,10:#,0}円" + "{}")
        s.Add("")
        s.Add("{H2} 10,000 × " & $"{md.C10000,7:#,0}枚" & "{}")
        s.Add("{H2}  5,000 × " & $"{md.C5000,7:#,0}枚" & "{}")
        s.Add("{H2}  2,000 × " & $"{md.C2000,7:#,0}枚" & "{}")
        s.Add("{H2}  1,000 × " & $"{md.C1000,7:#,0}枚" & "{}")
        s.Add("{H2}    500 × " & $"{md.C500,7:#,0}枚" & "{}")
        s.Add("{H2}    100 × " & $"{md.C100,7:#,0}枚" & "{}")
        s.Add("{H2}     50 × " & $"{md.C50,7:#,0}枚" & "{}")
        s.Add("{H2}     10 × " & $"{md.C10,7:#,0}枚" & "{}")
        s.Add("{H2}      5 × " & $"{md.C5,7:#,0}枚" & "{}")
        s.Add("{H2}      1 × " & $"{md.C1,7:#,0}枚" & "{}")
        s.Add("")
        ' The amount left in the machine is the actual cash minus the collected value. For
        ' example, 150,000 actual minus 120,000 collected prints 30,000.
        s.Add("{H2}回収後在高" + $"{dci.ActualCashAmount - md.GetValue,8:#,0}円" + "{}")
        s.Add("{CUT}")
        Return Join(s.ToArray, "{LF}")
    End Function

    ''' <summary>
    ''' Any override of UpdateStatus also takes effect through polling, unless PollStatus itself is
    ''' overridden.
    ''' </summary>
    Public Overridable Sub PollStatus()
        UpdateStatus()
    End Sub

    Public Overridable Sub CATPrintSalesReport(report As DataManager.CATSalesReportData)

    End Sub

    ''' <summary>
    ''' A ReportType of 1 titles the report as an interim total, and any other value titles it as a
    ''' closing. The narrow layout uses numeric timestamps, while the wide one uses the Japanese
    ''' date form with seconds.
    ''' </summary>
    Protected Function CATFormatSalesReport(rep As DataManager.CATSalesReportData) As String
        Dim data As New List(Of String)
        If Not _Paper80 Then
            data.Add("{V2}クレジット取引レポート (" + If(rep.ReportType = 1, "中間計", " 締切 ") + "){}")
            data.Add("")
            data.Add($"精算機番号：{My.Settings.TerminalID}")
            data.Add("集計開始：" + rep.CollectStart.ToString("yyyy/MM/dd HH:mm:ss"))
            data.Add("集計終了：" + rep.CollectEnd.ToString("yyyy/MM/dd HH:mm:ss"))
            data.Add("")
        Else
            data.Add("{V2}精算機 クレジット取引レポート（" + If(rep.ReportType = 1, "中間計", "締切") + "）{}")
            data.Add("")
            data.Add($"精算機番号：{My.Settings.TerminalID}")
            data.Add("集計開始：" + rep.CollectStart.ToString("yyyy年MM月dd日 HH時mm分ss秒"))
            data.Add("集計終了：" + rep.CollectEnd.ToString("yyyy年MM月dd日 HH時mm分ss秒"))
            data.Add("")
        End If

        For Each cdat In rep.CollectDatas
            ' D3 pads the KID to three digits, so 7 prints as "007".
            data.Add("KID：" + cdat.Kid.ToString("D3"))
            ' The card code is shown in parentheses before the card name only when the code is not
            ' empty.
            data.Add(If(cdat.CardCode <> "", "(" & cdat.CardCode & ")", "") & cdat.CardName)
            data.Add($"            {cdat.SalesCount,3:0}件 {cdat.SalesTotal,10:#,0}円")
        Next

        data.Add("{CUT}")

        Return Join(data.ToArray, "{LF}")
    End Function

    ''' <summary>
    ''' This array overload with an optional reprint flag is also an empty hook for subclasses.
    ''' </summary>
    Public Overridable Sub CATPrintSalesReport(report As DataManager.CATSalesReportData(), Optional reprint As Boolean = False)

    End Sub

End Class
