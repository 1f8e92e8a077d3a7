' Wraps a payment server's POS API. SignIn, Pay, PayQuery, Revoke and Refund each build a request
' dictionary and sign it with an MD5 hash of its fields written as key=value pairs in alphabetical
' order with a trailing key. Each then sends it through jsWebRequest, which posts it as JSON and
' replaces the dictionary with the parsed reply. SignIn stores the SecretKey that the other calls
' put into their signatures, so it has to succeed before them. Every call returns a result code:
' ERR_TIMEOUT, ERR_SERVER and ERR_GENERIC are produced locally, the rest come from the reply's
' Result field, and ErrorMessage turns a code into a display message.
Imports System.Threading
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Web
Imports System.Security.Cryptography

Public Class APIs
    'response code
    '-正常応答
    Public Const ERR_SUCCESS = "SUCCESS" '成功
    '-内部処理エラー
    Public Const ERR_TIMEOUT = "ERR_TIMEOUT" 'タイムアウト
    ''' <summary>
    ''' Returned for any exception that is not a timeout or an HTTP error status, including failures
    ''' while reading fields out of a reply.
    ''' </summary>
    Public Const ERR_GENERIC = "ERR_GENERIC" '一般エラー
    ''' <summary>
    ''' Returned when the server answers with an HTTP error status; the response body is then kept
    ''' in ResultDesc.
    ''' </summary>
    Public Const ERR_SERVER = "ERR_SERVER" 'サーバエラー
    Public Const PARAM_ERROR = "PARAM_ERROR" 'パラメータエラー
    Public Const POS_SIGN_ERROR = "POS_SIGN_ERROR" '（必要に応じて）
    Public Const POS_NEED_SIGNIN = "POS_NEED_SIGNIN" '先にサインインの操作が必要
    Public Const POS_STATE_ERROR = "POS_STATE_ERROR" 'サービスが利用できない状態です
    Public Const SYSTEMERROR = "SYSTEMERROR" '上位サーバで通信異常が起きている
    Public Const TRADE_NO_USED = "TRADE_NO_USED" '取引番号が重複している
    Public Const AUTHCODEEXPIRE = "AUTHCODEEXPIRE" '決済認証コード・パスワードが無効です
    Public Const NOTENOUGH = "NOTENOUGH" '残高不足です
    Public Const NOTSUPORTCARD = "NOTSUPORTCARD" '銀行カードが支払に対応していません
    Public Const USERPAYING = "USERPAYING" '特定のエラーコードで決済認証コードのエラーです。改めてカード差込み等でバーコードを読み取ることになります
    'response code
    Public Const AUTH_CODE_ERROR = "AUTH_CODE_ERROR" '決済認証コード・パスワードのエラー
    Public Const AUTH_CODE_INVALID = "AUTH_CODE_INVALID" '決済認証コード・パスワードが無効です
    '取引は既に取消されている
    Public Const ORDERREVERSED = "ORDERREVERSED" '取引は既に取消されている
    Public Const PAY_LIMIT = "PAY_LIMIT" '加盟店の支払限度額を超えている
    Public Const ORDERNOTEXIST = "ORDERNOTEXIST" '取引番号が見つからない
    Public Const NOTPAY = "NOTPAY" '支払取引が有効ではない
    ''' <summary>
    ''' Used both as a returned result code and as the TradeState value that PayQuery checks in a
    ''' query reply.
    ''' </summary>
    Public Const REVOKED = "REVOKED" '取引は既に取消されている
    Public Const PAYERROR = "PAYERROR" '支払に失敗（パスワード間違い等）
    Public Const TRADE_NO_INVALID = "TRADE_NO_INVALID" '取引番号が無効です
    Public Const REVOKE_EXPIRE = "REVOKE_EXPIRE" '取消期間が過ぎています
    Public Const REFUND_NO_USED = "REFUND_NO_USED" '取引番号が重複している
    Public Const OUT_TRADE_NO_INVALID = "OUT_TRADE_NO_INVALID"
    Public Const REFUND_EXPIRE = "REFUND_EXPIRE"
    Public Const REFUND_FEE_INVALID = "REFUND_FEE_INVALID" '返金金額が無効です
    Public Const EXCEED_MAX_LIMIT = "EXCEED_MAX_LIMIT" '返金限度額を超えている
    Public Const OTHER_ERROR = "OTHER_ERROR" 'その他のエラー
    '加盟店サインイン
    Public Shared Function SignIn() As String
        Try
            ' A fresh 16-character nonce is generated for every call and goes into both the signed
            ' string and the request body.
            Dim nonce As String = GeneratePassword(16)
            Dim signBase As String = String.Format("AppVersion={0}&DeviceId={1}&LicenseNo={2}&Nonce={3}&key={4}" _
                                                    , AppVersion, DeviceId, LicenseNo, nonce, APIKey)
            Dim jsObject As New Dictionary(Of String, Object)
            jsObject.Add("AppVersion", AppVersion)
            jsObject.Add("DeviceId", DeviceId)
            jsObject.Add("LicenseNo", LicenseNo)
            jsObject.Add("Nonce", nonce)
            jsObject.Add("Sign", GetHash(signBase))

            Dim APIResult = jsWebRequest(Host & "/mchpos/signIn", jsObject)
            If APIResult = ERR_SUCCESS Then
                'success to get data
                EntCode = jsObject("EntCode")
                ShopCode = jsObject("ShopCode")
                SecretKey = jsObject("SecretKey")
            End If
            Return APIResult
        Catch ex As Exception
            Return ERR_GENERIC
        End Try
    End Function
    '決済
    Public Shared Function Pay() As String
        Try
            Dim nonce As String = GeneratePassword(16)

            Dim signBase As String = String.Format("AuthCode={0}&DeviceId={1}&Nonce={2}&OrderAmount={3}&TradeNo={4}&key={5}" _
                                                    , AuthorizeCode, DeviceId, nonce, Amount, TradeNo, SecretKey)
            Dim jsObject As New Dictionary(Of String, Object)
            jsObject.Add("AuthCode", AuthorizeCode)
            jsObject.Add("DeviceId", DeviceId)
            jsObject.Add("Nonce", nonce)
            jsObject.Add("OrderAmount", Amount)
            jsObject.Add("TradeNo", TradeNo)
            jsObject.Add("Sign", GetHash(signBase))

            Dim APIResult = jsWebRequest(Host & "/mchpos/pay", jsObject)
            ' TradeType is copied from the reply even on failure codes; if jsWebRequest failed
            ' before parsing, jsObject is still the request, which has no TradeType, so the old
            ' value stays.
            If jsObject.ContainsKey("TradeType") Then TradeType = jsObject("TradeType")
            If (APIResult = ERR_SUCCESS) Then
                'success to Pay
            End If
            Return APIResult
        Catch ex As Exception
            Return ERR_GENERIC
        End Try
    End Function

    '入金状況確認
    Public Shared Function PayQuery() As String
        Try
            Dim nonce As String = GeneratePassword(16)
            Dim signBase As String = String.Format("DeviceId={0}&Nonce={1}&TradeNo={2}&key={3}" _
                                                    , DeviceId, nonce, TradeNo, SecretKey)
            Dim jsObject As New Dictionary(Of String, Object)
            jsObject.Add("DeviceId", DeviceId)
            jsObject.Add("Nonce", nonce)
            jsObject.Add("TradeNo", TradeNo)
            jsObject.Add("Sign", GetHash(signBase))

            Dim APIResult = jsWebRequest(Host & "/mchpos/payQuery", jsObject)
            If jsObject.ContainsKey("TradeType") Then TradeType = jsObject("TradeType")
            ' A successful query whose TradeState is REVOKED is reported as REVOKED, so the caller
            ' sees that the trade was cancelled instead of a plain success.
            If APIResult = ERR_SUCCESS AndAlso jsObject("TradeState") = REVOKED Then
                APIResult = REVOKED
            End If
            Return APIResult
        Catch ex As Exception
            Return ERR_GENERIC
        End Try
    End Function
    '取消処理
    Public Shared Function Revoke() As String
        Try
            Dim nonce As String = GeneratePassword(16)
            Dim signBase As String = String.Format("DeviceId={0}&Nonce={1}&OrderAmount={2}&TradeNo={3}&key={4}" _
                                                    , DeviceId, nonce, Amount, TradeNo, SecretKey)
            Dim jsObject As New Dictionary(Of String, Object)
            jsObject.Add("DeviceId", DeviceId)
            jsObject.Add("Nonce", nonce)
            jsObject.Add("OrderAmount", Amount)
            jsObject.Add("TradeNo", TradeNo)
            jsObject.Add("Sign", GetHash(signBase))

            Dim APIResult = jsWebRequest(Host & "/mchpos/revoke", jsObject)
            If jsObject.ContainsKey("TradeType") Then TradeType = jsObject("TradeType")
            If APIResult = ERR_SUCCESS Then
            End If
            Return APIResult
        Catch ex As Exception
            Return ERR_GENERIC
        End Try
    End Function
    '返金お手続き
    Public Shared Function Refund() As String
        Try
            Dim nonce As String = GeneratePassword(16)
            ' Amount is sent under the name RefundFee, and the signed string uses that same name
            ' so that signature and body agree.
            Dim signBase As String = String.Format("DeviceId={0}&Nonce={1}&PayDeviceId={2}&RefundFee={3}&RefundNo={4}&TradeNo={5}&key={6}" _
                                                    , DeviceId, nonce, PayDeviceId, Amount, RefundNo, TradeNo, SecretKey)
            Dim jsObject As New Dictionary(Of String, Object)
            jsObject.Add("DeviceId", DeviceId)
            jsObject.Add("Nonce", nonce)
            jsObject.Add("PayDeviceId", PayDeviceId)
            jsObject.Add("RefundFee", Amount)
            jsObject.Add("RefundNo", RefundNo)
            jsObject.Add("TradeNo", TradeNo)
            jsObject.Add("Sign", GetHash(signBase))

            Dim APIResult = jsWebRequest(Host & "/mchpos/refund", jsObject)
            If jsObject.ContainsKey("TradeType") Then TradeType = jsObject("TradeType")
            If APIResult = ERR_SUCCESS Then
            End If
            Return APIResult
        Catch ex As Exception
            Return ERR_GENERIC
        End Try
    End Function
    '決済APIを呼ぶメソッド
    Public Shared Function jsWebRequest(URL As String, ByRef jsObject As Dictionary(Of String, Object)) As String
        Dim State As String
        Try
            Dim data
            ' Cleared first so that a failed call does not leave the previous call's Result or
            ' ResultDesc behind.
            Result = ""
            ResultDesc = ""
            Dim jss As New Script.Serialization.JavaScriptSerializer
            data = jss.Serialize(jsObject)
            Logger.Write("SND", "{0},{1}", URL, data) 'send
            Dim requestUri = New Uri(URL)
            ' Turns off the Expect: 100-continue header for this host, so the body goes out in the
            ' first request instead of after a wait for an interim reply.
            ServicePointManager.FindServicePoint(requestUri).Expect100Continue = False

            Dim client As New WebClient()
            client.Encoding = Encoding.UTF8

            Dim content As String = Nothing
            Dim we As Exception = Nothing
            Dim handle As Object = Nothing
            handle = New ManualResetEvent(False)

            ' Runs when the upload finishes. content is set only when there was no error and no
            ' cancel; the handle is then signalled so the wait loop below can stop.
            AddHandler client.UploadStringCompleted, Sub(sender_ As Object, e_ As UploadStringCompletedEventArgs)
                                                         If e_.Error Is Nothing AndAlso Not e_.Cancelled Then
                                                             content = e_.Result
                                                         End If

                                                         we = e_.Error

                                                         handle.Set()
                                                         If e_.Cancelled Then handle.Close()
                                                     End Sub

            client.UploadStringAsync(requestUri, data)

            Dim timeout As Integer = 21000
            Dim dtStart As DateTime = DateTime.Now
            ' Polls every 10 ms and calls Application.DoEvents in between, so the UI keeps
            ' processing messages while the request is pending. After 21000 ms the upload is
            ' cancelled and a TimeoutException leads to ERR_TIMEOUT.
            Do Until handle.WaitOne(10, True)

                Application.DoEvents()
                If DateTime.Now.Subtract(dtStart).TotalMilliseconds >= timeout Then
                    client.CancelAsync()
                    client.Dispose()
                    Throw New TimeoutException
                End If
            Loop
            client.Dispose()
            handle.Close()

            ' An error saved by the callback is thrown again here so that the WebException handler
            ' below can sort it into ERR_SERVER or ERR_GENERIC.
            If TypeOf we Is WebException Then
                Throw New WebException(we.Message, we.InnerException, DirectCast(we, WebException).Status, DirectCast(we, WebException).Response)
            End If

            Dim logContent As String = content
            If logContent IsNot Nothing Then
                ' Masks the SecretKey value before logging the reply: "SecretKey" : "abc" is
                ' logged as "SecretKey":"***". Spacing around the colon is allowed by the pattern.
                logContent = Regex.Replace(logContent, """SecretKey""\s*:\s*""[^""]*""", """SecretKey"":""***""")
            End If
            Logger.Write("RCV", "{0},{1}", URL, logContent)
            ' From here on jsObject holds the reply, which is what the callers read their response
            ' fields from.
            jsObject = jss.DeserializeObject(content)
            Result = jsObject("Result")
            ResultDesc = jsObject("ResultDesc")
            State = Result
        Catch e As WebException
            ' ProtocolError means the server answered with an error HTTP status; its body is read
            ' and kept as ResultDesc. Any other WebException status, such as a failed connection,
            ' becomes ERR_GENERIC.
            If e.Status = WebExceptionStatus.ProtocolError Then
                Dim resp As HttpWebResponse = CType(e.Response, HttpWebResponse)

                Dim jsonStr As String
                Using st As StreamReader = New StreamReader(resp.GetResponseStream)
                    jsonStr = st.ReadToEnd()
                End Using

                ResultDesc = jsonStr
                Logger.Write("ERR", "{0},{1},{2}", ERR_SERVER, resp.StatusCode, ResultDesc)
                State = ERR_SERVER
            Else
                ResultDesc = e.Message
                Logger.Write("ERR", "{0},{1}", ERR_GENERIC, ResultDesc)
                State = ERR_GENERIC
            End If
        Catch e As TimeoutException
            ResultDesc = "処理が時間切れになりました。"
            Logger.Write("ERR", "{0},{1}", ERR_TIMEOUT, ResultDesc)
            State = ERR_TIMEOUT
        Catch e As Exception
            ResultDesc = e.Message
            Logger.Write("ERR", "{0},{1}", ERR_GENERIC, ResultDesc)
            State = ERR_GENERIC
        End Try
        jsWebRequest = State
    End Function

#Region "Utils"
    ''' <summary>
    ''' 62 symbols: digits, upper-case letters and lower-case letters.
    ''' </summary>
    Private Shared ReadOnly passwordChars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
    '為数のパスワード列を作る
    Private Shared Function GeneratePassword(length As Integer) As String
        '1.create password list
        Dim chars As New StringBuilder(length)
        Dim rand As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim buf(3) As Byte
        Dim randIndex As Integer
        Dim c As Char
        For i As Integer = 0 To length - 1
            rand.GetBytes(buf)
            randIndex = CInt(BitConverter.ToUInt32(buf, 0) Mod CUInt(passwordChars.Length))
            c = passwordChars(randIndex)
            chars.Append(c)
        Next i

        Return chars.ToString()
    End Function
    'MD5Check
    Private Shared Function GetHash(Base As String) As String
        Dim crypt As Byte() = Encoding.UTF8.GetBytes(Base)
        Dim md5 As New MD5CryptoServiceProvider
        Dim result() As Byte = md5.ComputeHash(crypt)
        md5.Clear()
        Return BitConverter.ToString(result).ToUpper.Replace("-", "")
    End Function
#End Region

#Region "データの受け渡し"
    ''' <summary>
    ''' A null value gives 0 and a string is parsed. Any other value is converted to Long. Because
    ''' the dictionary indexer is used, a missing name throws KeyNotFoundException.
    ''' </summary>
    Private Function GetObjectLong(obj As Dictionary(Of String, Object), name As String) As Long
        Dim val As Object = obj(name)

        If IsNothing(val) Then
            Return 0
        ElseIf TypeOf val Is String Then
            Return Long.Parse(CType(val, String)) 'to avoid overflow when cast direct
        Else
            Return CType(val, Long)
        End If
    End Function
    ''' <summary>
    ''' Same rules as GetObjectLong, producing an Integer; a string outside the Int32 range makes
    ''' Int32.Parse throw.
    ''' </summary>
    Private Function GetObjectInt(obj As Dictionary(Of String, Object), name As String) As Integer
        Dim val As Object = obj(name)
        If IsNothing(val) Then
            Return 0
        ElseIf TypeOf val Is String Then
            Return Int32.Parse(CType(val, String)) 'to avoid overflow when cast direct
        Else
            Return CType(val, Integer)
        End If
    End Function
    ''' <summary>
    ''' A null value gives an empty string; anything else is returned through ToString.
    ''' </summary>
    Private Function GetObjectString(obj As Dictionary(Of String, Object), name As String) As String
        Dim val As Object = obj(name)


        If IsNothing(val) Then
            Return ""
        Else
            Return val.ToString
        End If
    End Function
#End Region
    ''' <summary>
    ''' Maps a result code to a message for display. Codes without a case, such as ERR_SUCCESS,
    ''' POS_SIGN_ERROR, POS_NEED_SIGNIN, USERPAYING, OUT_TRADE_NO_INVALID, EXCEED_MAX_LIMIT or an
    ''' unknown server code, give an empty message.
    ''' </summary>
    Public Shared Function ErrorMessage(ErrorCode As String) As String
        Dim retMsg As String = ""
        Select Case ErrorCode
            Case ERR_TIMEOUT
                retMsg = "決済サーバから応答がありません！"
            Case ERR_GENERIC
                retMsg = "一般エラーです！"
            Case ERR_SERVER
                retMsg = "サーバエラーです！"
            Case PARAM_ERROR
                retMsg = "パラメータエラーです！"
            Case POS_STATE_ERROR
                retMsg = "サービスが利用できません！"
            Case SYSTEMERROR
                retMsg = "上位サーバで通信異常が起きています！"
            Case TRADE_NO_USED
                retMsg = "取引番号が重複しています！"
            Case AUTHCODEEXPIRE
                retMsg = "決済認証コードが無効です！"
            Case NOTENOUGH
                retMsg = "残高不足です！"
            Case NOTSUPORTCARD
                retMsg = "銀行カードが支払に対応していません！"
            Case AUTH_CODE_ERROR
                retMsg = "決済認証コードのエラーです！"
            Case AUTH_CODE_INVALID
                retMsg = "決済認証コードが無効です！"
            Case ORDERREVERSED
                retMsg = "取引は既に取消されています！"
            Case PAY_LIMIT
                retMsg = "加盟店の支払限度額を超えています！"
            Case ORDERNOTEXIST
                retMsg = "取引番号が見つかりません！"
            ' The NOTPAY message says the customer cancelled, though the constant's own comment
            ' describes an invalid payment trade.
            Case NOTPAY
                retMsg = "お客様がキャンセルしました！"
            Case REVOKED
                retMsg = "取引は取消されました！"
            Case PAYERROR
                retMsg = "支払に失敗（パスワード間違い等）しました！"
            Case TRADE_NO_INVALID
                retMsg = "取引番号が無効です！"
            Case REVOKE_EXPIRE
                retMsg = "取消処理が可能な期間を過ぎています！"
            Case REFUND_NO_USED
                retMsg = "既に返金されています！"
            Case REFUND_EXPIRE
                retMsg = "返金処理が可能な期間を過ぎています！"
            Case REFUND_FEE_INVALID
                retMsg = "返金金額が無効です！"
            Case OTHER_ERROR
                retMsg = "その他のエラーです！"
        End Select
        Return retMsg
    End Function
End Class
