' 決済Web API（POST /mchpos/signIn, pay, payQuery, revoke, refund）の代替サーバ。
' 127.0.0.1 だけで待ち受け、ライセンスと認証コード残高をデータファイルから読み、
' 端末・取引・返金番号・Nonce を受けた要求から覚えて応答する。
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

Module PaymentApi

    Class License
        Public ApiKey, EntCode, ShopCode As String
    End Class

    Class Device
        Public License As License
        Public SecretKey, DeviceNo As String
    End Class

    Class AuthCode
        Public TradeType, Confirm As String
        Public Balance As Long
    End Class

    Class Trade
        Public DeviceId, TradeNo, AuthCode, TradeType, TradeState, TradeTime, OutTradeNo As String
        Public Amount, Refunded As Long
    End Class

    ''' <summary>
    ''' Licences come from the data file, but devices, trades, refund numbers and nonces are held
    ''' only in memory, so every sign-in and trade is lost when this process stops, unlike a real
    ''' payment service.
    ''' </summary>
    Private ReadOnly Licenses As New Dictionary(Of String, License)
    Private ReadOnly Codes As New Dictionary(Of String, AuthCode)
    Private ReadOnly Devices As New Dictionary(Of String, Device)
    Private ReadOnly Trades As New Dictionary(Of String, Trade)
    Private ReadOnly RefundNos As New HashSet(Of String)
    Private ReadOnly Nonces As New HashSet(Of String)
    Private OutTradeSeq As Integer = 0

    '要求ごとの項目（Sign を含む）
    Private ReadOnly Fields As New Dictionary(Of String, String()) From {
        {"signIn", {"AppVersion", "DeviceId", "LicenseNo", "Nonce", "Sign"}},
        {"pay", {"AuthCode", "DeviceId", "Nonce", "OrderAmount", "Sign", "TradeNo"}},
        {"payQuery", {"DeviceId", "Nonce", "Sign", "TradeNo"}},
        {"revoke", {"DeviceId", "Nonce", "OrderAmount", "Sign", "TradeNo"}},
        {"refund", {"DeviceId", "Nonce", "PayDeviceId", "RefundFee", "RefundNo", "Sign", "TradeNo"}}
    }

    Private ReadOnly Descs As New Dictionary(Of String, String) From {
        {"SUCCESS", "成功"},
        {"PARAM_ERROR", "パラメータエラーです"},
        {"POS_SIGN_ERROR", "署名エラーです"},
        {"POS_NEED_SIGNIN", "先にサインインの操作が必要です"},
        {"TRADE_NO_USED", "取引番号が重複しています"},
        {"AUTH_CODE_ERROR", "決済認証コードのエラーです"},
        {"AUTH_CODE_INVALID", "決済認証コードが無効です"},
        {"EXCEED_MAX_LIMIT", "1日の支払限度額を超えています"},
        {"NOTENOUGH", "残高不足です"},
        {"USERPAYING", "お客様が支払中です"},
        {"ORDERNOTEXIST", "取引が見つかりません"},
        {"NOTPAY", "お客様がキャンセルしました"},
        {"PAYERROR", "支払に失敗しました"},
        {"TRADE_NO_INVALID", "取引番号が無効です"},
        {"ORDERREVERSED", "取引は既に取消されています"},
        {"REVOKE_EXPIRE", "取消期間が過ぎています"},
        {"REFUND_NO_USED", "返金番号が重複しています"},
        {"REFUND_FEE_INVALID", "返金金額が無効です"}
    }

    '引数：待受ポート [データファイル]
    Sub Main(args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 18100)
        Dim dataFile As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PaymentApi.dat"))
        For Each line As String In File.ReadAllLines(dataFile, Encoding.UTF8)
            Dim v As String() = line.Split(","c)
            Select Case v(0)
                Case "LICENSE"
                    Licenses(v(1)) = New License With {.ApiKey = v(2), .EntCode = v(3), .ShopCode = v(4)}
                Case "CODE"
                    ' Customer confirmation is played from this fifth column. When it is not
                    ' empty, pay answers USERPAYING, and payQuery later settles the trade from the
                    ' column (DECLINE gives NOTPAY) instead of from anything a customer does.
                    Codes(v(1)) = New AuthCode With {.TradeType = v(2), .Balance = CLng(v(3)), .Confirm = If(v.Length > 4, v(4), "")}
            End Select
        Next
        Dim listener As New HttpListener
        ' Listening on the loopback address means only programs on this machine can reach this
        ' server, unlike a hosted payment service.
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        listener.Start()
        Console.WriteLine("PaymentApi listening on http://127.0.0.1:{0}/ ({1} licences, {2} codes)", port, Licenses.Count, Codes.Count)
        While True
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim body As String
            Dim op As String = ctx.Request.Url.AbsolutePath.Substring(1).Replace("mchpos/", "")
            Try
                If ctx.Request.HttpMethod <> "POST" OrElse ctx.Request.Url.AbsolutePath <> "/mchpos/" & op OrElse Not Fields.ContainsKey(op) Then
                    status = 404
                    body = "Not Found"
                Else
                    Dim json As New JavaScriptSerializer
                    Dim q As Dictionary(Of String, Object)
                    Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                        q = json.Deserialize(Of Dictionary(Of String, Object))(sr.ReadToEnd())
                    End Using
                    Dim ans As Dictionary(Of String, Object) = Reply(op, q)
                    body = json.Serialize(ans)
                    Console.WriteLine("{0} {1} {2}", op, If(q Is Nothing, "", Str(q, "DeviceId")), ans("Result"))
                End If
            Catch ex As Exception
                status = 500
                body = ex.Message
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    Private Function Reply(op As String, q As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        If q Is Nothing OrElse Not q.Keys.OrderBy(Function(k) k, StringComparer.Ordinal).SequenceEqual(Fields(op)) Then Return Answer("PARAM_ERROR")
        Dim nonce As String = Str(q, "Nonce")
        If Not Regex.IsMatch(nonce, "^[0-9A-Za-z]{16}$") Then Return Answer("PARAM_ERROR")
        If Not Nonces.Add(nonce) Then Return Answer("POS_SIGN_ERROR")
        Dim deviceId As String = Str(q, "DeviceId")
        Dim tradeNo As String = Str(q, "TradeNo")
        Dim amount As Long
        Dim t As Trade = Nothing

        If op = "signIn" Then
            Dim lic As License = Nothing
            If Not Licenses.TryGetValue(Str(q, "LicenseNo"), lic) OrElse Sign(q, lic.ApiKey) <> Str(q, "Sign") Then Return Answer("POS_SIGN_ERROR")
            If Not Regex.IsMatch(deviceId, "^[0-9A-Za-z]+$") Then Return Answer("PARAM_ERROR")
            Dim d As Device = Nothing
            If Not Devices.TryGetValue(deviceId, d) Then
                d = New Device With {.DeviceNo = (Devices.Count + 1).ToString("D4")}
                Devices(deviceId) = d
            End If
            d.License = lic
            d.SecretKey = Guid.NewGuid().ToString("N").ToUpper()
            Return Answer("SUCCESS", "EntCode", lic.EntCode, "ShopCode", lic.ShopCode, "SecretKey", d.SecretKey, "DeviceNo", d.DeviceNo)
        End If

        '署名は端末がサインインで受け取った SecretKey で確認する
        Dim dev As Device = Nothing
        If Not Devices.TryGetValue(deviceId, dev) Then Return Answer("POS_NEED_SIGNIN")
        If Sign(q, dev.SecretKey) <> Str(q, "Sign") Then Return Answer("POS_SIGN_ERROR")
        Trades.TryGetValue(deviceId & vbTab & tradeNo, t)
        Dim today As String = DateTime.Now.ToString("yyyyMMdd")

        Select Case op
            Case "pay"
                If Not Long.TryParse(Str(q, "OrderAmount"), amount) OrElse amount <= 0 OrElse tradeNo = "" Then Return Answer("PARAM_ERROR")
                If t IsNot Nothing Then Return Answer("TRADE_NO_USED")
                Dim code As String = Str(q, "AuthCode")
                If Not Regex.IsMatch(code, "^[0-9]{16,24}$") Then Return Answer("AUTH_CODE_ERROR")
                Dim c As AuthCode = Nothing
                If Not Codes.TryGetValue(code, c) Then Return Answer("AUTH_CODE_INVALID")
                '店舗ごとに1日100万円まで
                Dim dayTotal As Long = Trades.Values.Where(Function(x) Devices(x.DeviceId).License Is dev.License AndAlso x.TradeTime.StartsWith(today) _
                                                            AndAlso (x.TradeState = "SUCCESS" OrElse x.TradeState = "REFUND")).Sum(Function(x) x.Amount - x.Refunded)
                If dayTotal + amount > 1000000 Then Return Answer("EXCEED_MAX_LIMIT")
                If c.Balance < amount Then Return Answer("NOTENOUGH")
                OutTradeSeq += 1
                t = New Trade With {.DeviceId = deviceId, .TradeNo = tradeNo, .AuthCode = code, .TradeType = c.TradeType, .Amount = amount,
                                    .TradeTime = DateTime.Now.ToString("yyyyMMddHHmmss"), .OutTradeNo = today & OutTradeSeq.ToString("D8")}
                Trades(deviceId & vbTab & tradeNo) = t
                If c.Confirm <> "" Then
                    t.TradeState = "USERPAYING"
                    Return Answer("USERPAYING")
                End If
                c.Balance -= amount
                t.TradeState = "SUCCESS"
                Return TradeAnswer(t)

            Case "payQuery"
                If t Is Nothing Then Return Answer("ORDERNOTEXIST")
                If t.TradeState = "USERPAYING" Then
                    'お客様の確認結果：CONFIRM は残高があれば支払確定、DECLINE はキャンセル
                    Dim c As AuthCode = Codes(t.AuthCode)
                    If c.Confirm = "DECLINE" Then
                        t.TradeState = "NOTPAY"
                    ElseIf c.Balance < t.Amount Then
                        t.TradeState = "PAYERROR"
                    Else
                        c.Balance -= t.Amount
                        t.TradeState = "SUCCESS"
                    End If
                End If
                If t.TradeState = "NOTPAY" OrElse t.TradeState = "PAYERROR" Then Return Answer(t.TradeState)
                Return TradeAnswer(t)

            Case "revoke"
                If t Is Nothing Then Return Answer("TRADE_NO_INVALID")
                If t.TradeState = "REVOKED" Then Return Answer("ORDERREVERSED")
                If Not Long.TryParse(Str(q, "OrderAmount"), amount) OrElse amount <> t.Amount OrElse t.Refunded > 0 Then Return Answer("PARAM_ERROR")
                If Not t.TradeTime.StartsWith(today) Then Return Answer("REVOKE_EXPIRE")
                If t.TradeState = "SUCCESS" Then Codes(t.AuthCode).Balance += t.Amount
                t.TradeState = "REVOKED"
                Return TradeAnswer(t)

            Case Else 'refund
                '元取引は支払端末（PayDeviceId）の取引で、同じライセンスの端末からだけ返金できる
                Dim payDev As String = Str(q, "PayDeviceId")
                Trades.TryGetValue(payDev & vbTab & tradeNo, t)
                If t Is Nothing OrElse Devices(payDev).License IsNot dev.License Then Return Answer("ORDERNOTEXIST")
                If t.TradeState = "REVOKED" Then Return Answer("ORDERREVERSED")
                If t.TradeState <> "SUCCESS" AndAlso t.TradeState <> "REFUND" Then Return Answer("ORDERNOTEXIST")
                Dim refundNo As String = Str(q, "RefundNo")
                If refundNo = "" Then Return Answer("PARAM_ERROR")
                If RefundNos.Contains(refundNo) Then Return Answer("REFUND_NO_USED")
                If Not Long.TryParse(Str(q, "RefundFee"), amount) OrElse amount <= 0 OrElse amount > t.Amount - t.Refunded Then Return Answer("REFUND_FEE_INVALID")
                RefundNos.Add(refundNo)
                t.Refunded += amount
                Codes(t.AuthCode).Balance += amount
                If t.Refunded = t.Amount Then t.TradeState = "REFUND"
                Dim r As Dictionary(Of String, Object) = TradeAnswer(t)
                r("RefundNo") = refundNo
                r("RefundFee") = amount
                Return r
        End Select
    End Function

    Private Function TradeAnswer(t As Trade) As Dictionary(Of String, Object)
        Return Answer("SUCCESS", "TradeNo", t.TradeNo, "TradeType", t.TradeType, "TradeTime", t.TradeTime, "OutTradeNo", t.OutTradeNo,
                      "TradeState", t.TradeState, "OrderAmount", t.Amount)
    End Function

    Private Function Answer(result As String, ParamArray pairs() As Object) As Dictionary(Of String, Object)
        Dim r As New Dictionary(Of String, Object) From {{"Result", result}, {"ResultDesc", Descs(result)}}
        For i As Integer = 0 To pairs.Length - 2 Step 2
            r(CStr(pairs(i))) = pairs(i + 1)
        Next
        Return r
    End Function

    Private Function Str(q As Dictionary(Of String, Object), name As String) As String
        Return If(q.ContainsKey(name), Convert.ToString(q(name), Globalization.CultureInfo.InvariantCulture), "")
    End Function

    'Sign 以外の項目を名前順に name=value で & 連結し、&key= を付けた MD5（大文字16進）
    Private Function Sign(q As Dictionary(Of String, Object), key As String) As String
        Dim base As String = String.Join("&", q.Keys.Where(Function(k) k <> "Sign").OrderBy(Function(k) k, StringComparer.Ordinal) _
                                                    .Select(Function(k) k & "=" & Str(q, k))) & "&key=" & key
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(base))).Replace("-", "")
        End Using
    End Function

End Module
