' 画面を通らずに動く職務 (ゲート、スタンドアロンの価格読み取り) と、職務が頼る規則 (エラーコード、ゲートのチェック番号)
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports Xunit
Imports SELNOTIA

<Assembly: AssemblyFixture(GetType(SettingsLoaded))>

''' <summary>
''' 設定を最初のテストより前に一度読んでおく (Mono の設定の初回読み込みは二つのスレッドから同時に走ると壊れる)。
''' </summary>
Public Class SettingsLoaded
    Public Sub New()
        ' The value is discarded; reading any setting forces the first load.
        Dim unused = KioskSettings.Settings("TerminalID")
    End Sub
End Class

''' <summary>
''' 設定は SELNOTIA の My.Settings (Friend) に実行中だけ書く
''' </summary>
Public Module KioskSettings
    ''' <summary>
    ''' The type is found by name in DataManager's assembly, and its Shared Default property is read
    ''' with a Nothing target.
    ''' </summary>
    Public ReadOnly Settings As System.Configuration.ApplicationSettingsBase =
        CType(GetType(DataManager).Assembly.GetType("SELNOTIA.My.MySettings").GetProperty("Default").GetValue(Nothing), System.Configuration.ApplicationSettingsBase)

    Public Sub SetSetting(name As String, value As Object)
        ' Writes through the indexer of the shared Default instance, so code in SELNOTIA that
        ' reads My.Settings sees the new value.
        Settings(name) = value
    End Sub

    ' DeviceManager は機器を最初の取得で作って残すので、設定を変えたら作り直させる
    Public Sub ForgetDevice(field As String)
        ' The field name must match exactly. GetField returns Nothing for an unknown name, and
        ' SetValue then fails with NullReferenceException.
        GetType(DeviceManager).GetField(field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub
End Module

<Collection("SELNOTIA settings")>
Public Class KioskJobTests

    ' 退場: GateClient.PostExit がゲート (ポートはコードで 30009 固定) に退場許可を送る
    <Fact>
    Public Sub ExitIsPostedToTheGate()
        ' Only the address comes from settings; the port is fixed at 30009, so the listener takes
        ' that port.
        SetSetting("GateHostAddress", "127.0.0.1")
        Using gate As New HttpListener
            gate.Prefixes.Add("http://127.0.0.1:30009/")
            gate.Start()
            ' PostExit runs before GetContextAsync; the started listener holds the request until
            ' it is taken.
            GateClient.PostExit("CARD0042", "42")
            Dim ctx = gate.GetContextAsync()
            Assert.True(ctx.Wait(10000), "no request")
            Dim body = New StreamReader(ctx.Result.Request.InputStream).ReadToEnd()
            ' A success reply is written and the response is closed so that the client's request
            ' completes.
            Dim answer = Encoding.UTF8.GetBytes("{""resultCode"":""0"",""errorCode"":"""",""status"":""""}")
            ctx.Result.Response.OutputStream.Write(answer, 0, answer.Length)
            ctx.Result.Response.Close()
            Assert.Equal("/gate/api/permitExit", ctx.Result.Request.Url.AbsolutePath)
            Assert.Equal("{""count"":""1"",""uidlist"":[{""uid"":""CARD0042"",""lamp"":""12"",""sound"":""60""}]}", body)
        End Using
    End Sub

    ' スタンドアロン (SystemType=STANDALONE): 読み取ったコードから価格を取り出す (既定は値そのもの、設定で JAN 形式)
    <Fact>
    Public Sub StandalonePriceIsReadFromTheScannedCode()
        SetSetting("SystemType", "STANDALONE")
        Dim dm = DataManager.GetInstance()
        ' ParseNONPLU is private, so it is invoked by reflection. Its second and third parameters
        ' are ByRef, and Invoke writes them back into args: index 1 gets the item code and index 2
        ' the price.
        Dim parse = GetType(DataManager).GetMethod("ParseNONPLU", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim args As Object() = {"1500", 0, 0}
        Assert.True(CBool(parse.Invoke(dm, args)))
        Assert.Equal(1500, args(2))
        SetSetting("NonPLUParams", "")
        ' With NonPLUParams empty the 13-digit form is parsed. "2012340015007" yields code 1234
        ' and price 1500, from the digits 1234 and 001500 after the leading 20.
        args = {"2012340015007", 0, 0}
        Assert.True(CBool(parse.Invoke(dm, args)))
        Assert.Equal({1234, 1500}, {args(1), args(2)})
        ' The same digits with 49 in place of the leading 20 are not accepted.
        Assert.False(CBool(parse.Invoke(dm, New Object() {"4912340015007", 0, 0})))
        ' Leaves NonPLUParams at ISPRICE for the tests that follow.
        SetSetting("NonPLUParams", "ISPRICE")
    End Sub

    ' 取引を支払方法ごとに保存する (支払の各状態と同じく BeginTransaction → SaveTransaction)
    Private Shared Function Store(dm As DataManager, method As PaymentMethod, amount As Integer) As TransactionData
        ' BeginTransaction comes first; the fields are then set and SaveTransaction stores them.
        ' The same object is returned so that LastCardSaleIsFoundByItsTerminal can link a card
        ' record to it.
        dm.BeginTransaction()
        With dm.TransactionData
            .PaymentMethod = method
            .BilledAmount = amount
            .Timestamp = Date.Now
            .Result = TransactionResult.Completed
        End With
        dm.SaveTransaction()
        Return dm.TransactionData
    End Function

    ' 売上集計: 現金、クレジット、電子マネー、コード決済がそれぞれの合計に入り、マルチ端末のままの取引はどこにも入らない
    <Fact>
    Public Sub SalesReportCountsEachMethodInItsTotal()
        SetSetting("SystemType", "STANDALONE")
        ' 集計は釣銭機の在高も読む: 釣銭機なしのキオスクとして
        SetSetting("MoneyUnit", "None")
        ForgetDevice("_MoneyUnit")
        Dim dm = DataManager.GetInstance()
        ' Stored transactions persist between tests, so each total is checked as the difference
        ' from a report taken first.
        Dim before = dm.GetSalesReport()
        Store(dm, PaymentMethod.Cash, 1000)
        Store(dm, PaymentMethod.CreditCard, 2000)
        Store(dm, PaymentMethod.Suica, 300)
        Store(dm, PaymentMethod.PayPay, 1500)
        Store(dm, PaymentMethod.WeChatPay, 800)
        Store(dm, PaymentMethod.MultiIF, 500)
        Dim r = dm.GetSalesReport()
        ' Each method appears once in its own total: cash 1000, credit 2000, electronic money 300,
        ' and two code payments of 1500 + 800 = 2300. The 500 multi-terminal sale shows up in none
        ' of the checked totals.
        Assert.Equal({1, 1000}, {r.NumOfTrans - before.NumOfTrans, r.TotalSales - before.TotalSales})
        Assert.Equal({1, 2000}, {r.NumOfCreditTrans - before.NumOfCreditTrans, r.TotalCreditSales - before.TotalCreditSales})
        Assert.Equal({1, 300}, {r.NumOfEmoneyTrans - before.NumOfEmoneyTrans, r.TotalEmoneySales - before.TotalEmoneySales})
        Assert.Equal({2, 2300}, {r.NumOfCodePayTrans - before.NumOfCodePayTrans, r.TotalCodePaySales - before.TotalCodePaySales})
        ' The offline electronic money count must not change.
        Assert.Equal(before.NumOfEmoneyTransOffline, r.NumOfEmoneyTransOffline)
    End Sub

    ' デビットは端末のサービス名 DebitCard で記録され (J_MupsDevice, GCATCOMMDevice)、売上集計のデビットに入る
    <Fact>
    Public Sub DebitSaleCountsInTheDebitTotal()
        SetSetting("SystemType", "STANDALONE")
        SetSetting("MoneyUnit", "None")
        ForgetDevice("_MoneyUnit")
        Dim dm = DataManager.GetInstance()
        Dim before = dm.GetSalesReport()
        ' The enum member is found by name at run time, ignoring case, and stored like any other
        ' method.
        Store(dm, CType([Enum].Parse(GetType(PaymentMethod), "DebitCard", True), PaymentMethod), 5000)
        Dim r = dm.GetSalesReport()
        Assert.Equal({1, 5000}, {r.NumOfJDebitTrans - before.NumOfJDebitTrans, r.TotalJDebitSales - before.TotalJDebitSales})
    End Sub

    ' 締め処理で回収した金種は、その日の締めごとに回収合計に入る
    <Fact>
    Public Sub EveryClosingCountsInTheCollectTotal()
        SetSetting("SystemType", "STANDALONE")
        SetSetting("MoneyUnit", "None")
        ForgetDevice("_MoneyUnit")
        Dim dm = DataManager.GetInstance()
        Dim before = dm.GetSalesReport()
        ' Collected counts are denomination:count pairs: 1000×2 + 500×1 = 2500 and 100×3 = 300.
        ' That makes 2800 in all over two closings.
        dm.DailyClosing(New PMHost.DailyClosingInfo With {.CollectCounts = "1000:2,500:1"})
        dm.DailyClosing(New PMHost.DailyClosingInfo With {.CollectCounts = "100:3"})
        Dim r = dm.GetSalesReport()
        Assert.Equal({2, 2800}, {r.NumOfCollect - before.NumOfCollect, r.TotalCollect - before.TotalCollect})
    End Sub

    ' 中断した決済の確認 (CreditResultCheckWindow): 最後のカード売上の伝票を端末番号で読み戻す
    <Fact>
    Public Sub LastCardSaleIsFoundByItsTerminal()
        SetSetting("SystemType", "STANDALONE")
        Dim dm = DataManager.GetInstance()
        Dim td = Store(dm, PaymentMethod.CreditCard, 4200)
        ' The card record is tied to the transaction just stored and carries terminal 77.
        dm.SaveCreditTransaction(New CreditTransactionData With {.TerminalNo = "77", .SlipNo = "123", .ChargeAmount = 4200,
                                 .TransactionNo = "T9001", .AccountNumber = "0042", .TrnDate = Date.Now}, td)
        Dim ct = DataManager.GetRecentCreditTransactions(PaymentMethod.CreditCard, "77")
        Assert.NotNull(ct)
        Assert.Equal({"123", "T9001", "0042"}, {ct.SlipNo, ct.TransactionNo, ct.AccountNumber})
        Assert.Equal(4200, ct.ChargeAmount)
        ' A terminal with no card sale gets Nothing.
        Assert.Null(DataManager.GetRecentCreditTransactions(PaymentMethod.CreditCard, "78"))
    End Sub

    ' エラーコード: 種類ごとの先頭桁と 4 桁ゼロ埋め、ErrorCodes.txt の * による見出し
    <Fact>
    Public Sub ErrorCodesMapToTheirFamily()
        ' App error codes start with 0 and money unit codes with 1, each zero-padded to four
        ' digits. Credit terminal codes keep their text and get a leading 6.
        Assert.Equal("00206", ErrorCodeManager.GetAppErrorCode(ErrorCode.RmsDataExpired))
        Assert.Equal("10012", ErrorCodeManager.GetMoneyUnitCode("12"))
        Assert.Equal("6S800", ErrorCodeManager.GetCreditTerminalCode("S800"))
        Assert.Equal("アプリケーションエラー", ErrorCodeManager.GetErrorMessage("00206"))
        ' An empty code yields an empty message.
        Assert.Equal("", ErrorCodeManager.GetErrorMessage(""))
    End Sub

    ' ゲートのチェック番号: 月日時, 1, 端末番号, 4 桁の通番, 重み 1・3 の検査数字 (合計が 10 の倍数)
    <Fact>
    Public Sub GateCheckCodeCarriesItsCheckDigit()
        ' Two codes taken in a row must share the prefix and carry sequence numbers one apart.
        Dim a = GateCheckCode.GetNextVal()
        Dim b = GateCheckCode.GetNextVal()
        For Each code In {a, b}
            Assert.Equal(Date.Now.ToString("MMddHH") & "11", code.Substring(0, 8))
            ' A digit at an even index weighs 1 and one at an odd index weighs 3. The weighted sum
            ' of the whole code, check digit included, must end in 0.
            Assert.Equal(0, code.Select(Function(c, i) (AscW(c) - AscW("0"c)) * If(i Mod 2 = 0, 1, 3)).Sum() Mod 10)
        Next
        ' The sequence number occupies the four characters from offset 8.
        Assert.Equal(CInt(a.Substring(8, 4)) + 1, CInt(b.Substring(8, 4)))
    End Sub
End Class
