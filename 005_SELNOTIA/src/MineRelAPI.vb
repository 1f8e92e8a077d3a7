' Client for a payment server's point-of-sale REST endpoints that keeps every input and output in
' shared fields rather than parameters. SignIn sends the device identity signed with APIKey and
' stores the returned EntCode, ShopCode, SecretKey and DeviceNo. Pay, PayQuery, Revoke and Refund
' sign with that SecretKey, so SignIn has to succeed before them. Each operation builds a
' dictionary, signs an ordered key=value string with an MD5 hash and passes the dictionary to
' JsWebRequest, which posts it as JSON, waits up to 21 seconds and replaces the dictionary with
' the parsed reply. Each call returns a status string, either the server's Result field or an ERR_
' code for transport and parsing failures, and ErrorMessage turns that string into a Japanese
' message.
Imports System.IO
Imports System.Net
Imports System.Text

Public Class MineRelAPI

    Private Const LOGNAME As String = "MINERELAPI"

    ''' <summary>
    ''' The ERR_ codes come from JsWebRequest itself for transport, HTTP and parsing outcomes. The
    ''' remaining codes are compared as plain strings against the Result field the server sends
    ''' back.
    ''' </summary>
    Public Const ERR_SUCCESS As String = "SUCCESS"
    'HTTP通信が正常時(Result="SUCCESS")
    Public Const ERR_TIMEOUT As String = "ERR_TIMEOUT"
    'HTTP通信がタイムアウトした場合
    Public Const ERR_GENERIC As String = "ERR_GENERIC"
    'HTTPサーバーからの応答はXML解析に失敗した場合
    Public Const ERR_SERVER As String = "ERR_SERVER"
    'HTTPサーバーがエラーとして応答した場合

    Public Const PARAM_ERROR As String = "PARAM_ERROR"
    'パラメータエラーです
    Public Const POS_SIGN_ERROR As String = "POS_SIGN_ERROR"
    'POS署名エラーです
    Public Const POS_NEED_SIGNIN As String = "POS_NEED_SIGNIN"
    'POS未注册です
    Public Const POS_STATE_ERROR As String = "POS_STATE_ERROR"
    'サービスが利用できない
    Public Const SYSTEMERROR As String = "SYSTEMERROR"
    '上位システムで通信異常が起きています
    Public Const TRADE_NO_USED As String = "TRADE_NO_USED"
    '取引番号が重複しています
    Public Const AUTHCODEEXPIRE As String = "AUTHCODEEXPIRE"
    '決済認証コードが無効です
    Public Const NOTENOUGH As String = "NOTENOUGH"
    '残高不足です
    Public Const NOTSUPORTCARD As String = "NOTSUPORTCARD"
    'カードが支払い対応していません
    Public Const USERPAYING As String = "USERPAYING"
    'お客様はっ支払中です
    Public Const AUTH_CODE_ERROR As String = "AUTH_CODE_ERROR"
    '決済認証コードのエラーです
    Public Const AUTH_CODE_INVALID As String = "AUTH_CODE_INVALID"
    '決済認証 コードが無効です
    Public Const ORDERREVERSED As String = "ORDERREVERSED"
    '取引は既に取消されています
    Public Const PAY_LIMIT As String = "PAY_LIMIT"
    '加盟店の支払限度額を超えています
    Public Const ORDERNOTEXIST As String = "ORDERNOTEXIST"
    '取引は存在しません
    Public Const NOTPAY As String = "NOTPAY"
    '前回の支払いは失敗しました
    Public Const REVOKED As String = "REVOKED"
    '取引は取消されました
    Public Const PAYERROR As String = "PAYERROR"
    '支払失敗
    Public Const TRADE_NO_INVALID As String = "TRADE_NO_INVALID"
    '取引番号が無効です
    Public Const REVOKE_EXPIRE As String = "REVOKE_EXPIRE"
    '取消処理可能期限を過ぎています
    Public Const REFUND_NO_USED As String = "REFUND_NO_USED"
    '既に返金された取引番号です
    Public Const OUT_TRADE_NO_INVALID As String = "OUT_TRADE_NO_INVALID"
    '返金取引が無効です
    Public Const REFUND_EXPIRE As String = "REFUND_EXPIRE"
    '返金処理可能期限を過ぎています
    Public Const REFUND_FEE_INVALID As String = "REFUND_FEE_INVALID"
    '返金金額が無効です
    Public Const EXCEED_MAX_LIMIT As String = "EXCEED_MAX_LIMIT"
    '100万円を越える支払いは受付不能(当日中)
    Public Const OTHER_ERROR As String = "OTHER_ERROR"
    'その他のエラーです
    Public Const TRADETYPE_WECHATPAY As String = "MICROPAY"
    '微信支付
    Public Const TRADETYPE_LINEPAY As String = "LINEPAY"
    'LINEPAY
    Public Const TRADETYPE_ALIPAY As String = "ALIPAY"
    'ALIPAY
    Public Const TRADETYPE_DPAYMENT As String = "DPAY"
    'd払い
    Public Const TRADETYPE_OTHER As String = "OTHER"
    '外部SDK
    Public Const TRADETYPE_GINKOPAY As String = "GINKOPAY"
    '銀行カード

    '支払いの結果を表す列挙体
    Public Const PAY_SUCCESS As Integer = 0
    Public Const PAY_CANCEL As Integer = 1
    Public Const PAY_ERROR As Integer = 2
    Public Const PAY_TIMEOUT As Integer = 3

    ''' <summary>
    ''' Set by the caller before SignIn: Host is the URL prefix of every endpoint, and APIKey signs
    ''' only the SignIn request.
    ''' </summary>
    Public Shared Host As String
    Public Shared LicenseNo As String
    Public Shared APIKey As String
    Public Shared DeviceId As String
    Public Shared AppVersion As String

    ''' <summary>
    ''' Filled from the SignIn reply; SecretKey then ends every later signature string.
    ''' </summary>
    Public Shared EntCode As String = ""
    Public Shared ShopCode As String = ""
    Public Shared SecretKey As String = ""
    Public Shared DeviceNo As String = ""
    ''' <summary>
    ''' Sent as OrderAmount by Pay and Revoke and as RefundFee by Refund, so the caller sets it
    ''' before each of those calls.
    ''' </summary>
    Public Shared Amount As Integer = 0
    Public Shared TradeNo As String
    Public Shared RefundNo As String
    Public Shared OutTradeNo As String
    ''' <summary>
    ''' Reset at the start of every JsWebRequest, then set from the reply or from the error path, so
    ''' they only describe the most recent request.
    ''' </summary>
    Public Shared Result As String
    Public Shared ResultDesc As String
    Public Shared TradeTime As String
    Public Shared TradeType As String = ""
    Public Shared AuthorizeCode As String = ""

    'POST HTTP-JSアクセスによる認証
    Public Shared Function SignIn() As String
        Try
            ' The 16-character nonce is part of the signed string, so two requests with identical
            ' fields still get different signatures.
            Dim Nonce As String = GeneratePassword(16)
            ' Fields appear in ascending name order with key= appended last, and the same values
            ' go into the dictionary below; Sign itself is not part of the hashed text.
            Dim signStr = String.Format("AppVersion={0}&DeviceId={1}&LicenseNo={2}&Nonce={3}&key={4}", AppVersion, DeviceId, LicenseNo, Nonce, APIKey)
            Dim Req As New Dictionary(Of String, Object) From {
                {"AppVersion", AppVersion},
                {"DeviceId", DeviceId},
                {"LicenseNo", LicenseNo},
                {"Nonce", Nonce},
                {"Sign", GetHash(signStr)}
            }
            ' jsObject is ByRef, so on a parsed reply Req now holds the server's response rather
            ' than the request, and the lookups below read reply fields.
            Dim Result = JsWebRequest(Host & "/mchpos/signIn", Req)
            If (Result = MineRelAPI.ERR_SUCCESS) Then
                ' Read only on SUCCESS; if the reply lacks one of these keys the lookup throws,
                ' and the Catch below returns ERR_GENERIC.
                EntCode = Req("EntCode")
                ShopCode = Req("ShopCode")
                SecretKey = Req("SecretKey")
                DeviceNo = Req("DeviceNo")
            End If
            Return Result
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString())
            Return MineRelAPI.ERR_GENERIC
        End Try
    End Function

    Public Shared Function Pay() As String
        Try
            Dim Nonce As String = GeneratePassword(16)
            ' Same ordering scheme as SignIn but keyed with SecretKey; for example Amount 1500
            ' contributes OrderAmount=1500 to the hashed text.
            Dim signStr = String.Format("AuthCode={0}&DeviceId={1}&Nonce={2}&OrderAmount={3}&TradeNo={4}&key={5}",
                AuthorizeCode, DeviceId, Nonce, Amount, TradeNo, SecretKey)
            Dim Req As New Dictionary(Of String, Object) From {
                {"AuthCode", AuthorizeCode},
                {"DeviceId", DeviceId},
                {"Nonce", Nonce},
                {"OrderAmount", Amount},
                {"TradeNo", TradeNo},
                {"Sign", GetHash(signStr)}
            }
            Dim Result = JsWebRequest(Host & "/mchpos/pay", Req)
            If (Result = MineRelAPI.ERR_SUCCESS) Then
                ' Reads the trade type, time and server-side trade number from the reply, which
                ' JsWebRequest has put in Req.
                TradeType = Req("TradeType")
                TradeTime = Req("TradeTime")
                OutTradeNo = Req("OutTradeNo")
            End If
            Return Result
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString())
            Return MineRelAPI.ERR_GENERIC
        End Try
    End Function

    Public Shared Function PayQuery() As String
        Try
            Dim Nonce As String = GeneratePassword(16)
            ' Looks up the trade by the same TradeNo used in Pay and copies the same three reply
            ' fields as Pay on success.
            Dim signStr = String.Format("DeviceId={0}&Nonce={1}&TradeNo={2}&key={3}",
                DeviceId, Nonce, TradeNo, SecretKey)
            Dim Req As New Dictionary(Of String, Object) From {
                {"DeviceId", DeviceId},
                {"Nonce", Nonce},
                {"TradeNo", TradeNo},
                {"Sign", GetHash(signStr)}
            }
            Dim Result = JsWebRequest(Host & "/mchpos/payQuery", Req)
            If (Result = MineRelAPI.ERR_SUCCESS) Then
                TradeType = Req("TradeType")
                TradeTime = Req("TradeTime")
                OutTradeNo = Req("OutTradeNo")
            End If
            Return Result
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString())
            Return MineRelAPI.ERR_GENERIC
        End Try
    End Function

    Public Shared Function Revoke() As String
        Try
            Dim Nonce As String = GeneratePassword(16)
            Dim signStr = String.Format("DeviceId={0}&Nonce={1}&OrderAmount={2}&TradeNo={3}&key={4}",
                DeviceId, Nonce, Amount, TradeNo, SecretKey)
            Dim Req As New Dictionary(Of String, Object) From {
                {"DeviceId", DeviceId},
                {"Nonce", Nonce},
                {"OrderAmount", Amount},
                {"TradeNo", TradeNo},
                {"Sign", GetHash(signStr)}
            }
            Dim Result = JsWebRequest(Host & "/mchpos/revoke", Req)
            ' Unlike Pay, the trade type is copied whenever the dictionary has that key, whatever
            ' the result; on a transport failure Req still holds the request, which has no
            ' TradeType, so nothing is copied.
            If Req.ContainsKey("TradeType") Then
                TradeType = Req("TradeType")
            End If
            Return Result
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString())
            Return MineRelAPI.ERR_GENERIC
        End Try
    End Function

    Public Shared Function Refund() As String
        Try
            Dim Nonce As String = GeneratePassword(16)
            ' DeviceId fills both DeviceId and PayDeviceId, and Amount is sent as RefundFee;
            ' RefundNo names this refund while TradeNo names the original payment.
            Dim signStr = String.Format("DeviceId={0}&Nonce={1}&PayDeviceId={2}&RefundFee={3}&RefundNo={4}&TradeNo={5}&key={6}",
                DeviceId, Nonce, DeviceId, Amount, RefundNo, TradeNo, SecretKey)
            Dim Req As New Dictionary(Of String, Object) From {
                {"DeviceId", DeviceId},
                {"Nonce", Nonce},
                {"PayDeviceId", DeviceId},
                {"RefundFee", Amount},
                {"RefundNo", RefundNo},
                {"TradeNo", TradeNo},
                {"Sign", GetHash(signStr)}
            }
            Dim Result = JsWebRequest(Host & "/mchpos/refund", Req)
            If Req.ContainsKey("TradeType") Then
                TradeType = Req("TradeType")
            End If
            Return Result
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString())
            Return MineRelAPI.ERR_GENERIC
        End Try
    End Function

    Public Shared Function JsWebRequest(URL As String, ByRef jsObject As Dictionary(Of String, Object)) As String
        Try
            ' Cleared first so a failure path never leaves the previous request's outcome in the
            ' shared fields.
            Result = ""
            ResultDesc = ""
            Dim jserial = New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim jString = jserial.Serialize(jsObject)
            Logger.WriteTrace(LOGNAME, "SND:{0},{1}", URL, jString)
            Dim url_ = New Uri(URL)
            Dim sp = Net.ServicePointManager.FindServicePoint(url_)
            ' Turns off the 100-Continue handshake for this host so the POST body is sent at once
            ' instead of after an interim server reply.
            sp.Expect100Continue = False
            Using wc = New Net.WebClient()
            ' UTF-8 applies both to encoding the uploaded JSON and to decoding the response text.
            wc.Encoding = System.Text.Encoding.UTF8

            Dim err As Exception = Nothing
            Dim resString As String = Nothing

            'RESTインターフェースを渲染処理し、結果を待機する
            Using evt = New Threading.ManualResetEvent(False)
            ' The handler runs on completion and stores the body or the error in locals captured
            ' here, then signals the event so the waiting thread can read them.
            AddHandler wc.UploadStringCompleted, Sub(sender_, e_)
                                                     If (e_.Error Is Nothing AndAlso Not e_.Cancelled) Then
                                                         resString = e_.Result
                                                     End If
                                                     err = e_.Error
                                                     ' The wait may already have timed out and released the handle.
                                                     Try
                                                         evt.Set()
                                                     Catch odEx As ObjectDisposedException
                                                     End Try
                                                 End Sub
            ' UploadStringAsync sends the JSON with POST and returns at once; completion arrives
            ' through the handler above.
            wc.UploadStringAsync(url_, jString)

            ' Waits at most 21000 ms, that is 21 seconds; if the event is not signaled the upload
            ' is cancelled and the TimeoutException lands in the ERR_TIMEOUT branch below.
            If True <> evt.WaitOne(21000, True) Then
                wc.CancelAsync()
                Throw New TimeoutException
            End If

            If TypeOf err Is WebException Then
                ' Rebuilding the exception keeps its Status and Response, which the WebException
                ' handler below needs to tell an HTTP error status from other network failures.
                Throw New WebException(err.Message, err.InnerException, DirectCast(err, WebException).Status, DirectCast(err, WebException).Response)
            End If

            ' The reply is logged through MaskSecretKey because the signIn reply carries
            ' SecretKey.
            Logger.WriteTrace(LOGNAME, "RCV:{0},{1}", URL, MaskSecretKey(resString))
            ' The parsed reply replaces the caller's dictionary; code after the call reads
            ' response fields from it, while on every failure path the caller keeps its original
            ' request dictionary.
            jsObject = jserial.DeserializeObject(resString)
            ' A reply without Result or ResultDesc makes the lookup throw, which the final Catch
            ' turns into ERR_GENERIC.
            Result = jsObject("Result")
            ResultDesc = jsObject("ResultDesc")
            Return Result
            End Using
            End Using
        Catch ex As WebException
            ' ProtocolError means the server answered with a non-success HTTP status, so its body
            ' is kept in ResultDesc and the call reports ERR_SERVER; other network errors report
            ' ERR_GENERIC.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                Dim response = CType(ex.Response, HttpWebResponse)
                Dim err As String
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    err = reader.ReadToEnd()
                End Using
                ResultDesc = err
                Logger.WriteTrace(LOGNAME, "ERR:{0},{1},{2}", ERR_SERVER, response.StatusCode, ResultDesc)
                Return ERR_SERVER
            Else
                ResultDesc = ex.Message
                Logger.WriteTrace(LOGNAME, "ERR:{0},{1}", ERR_GENERIC, ResultDesc)
                Return ERR_GENERIC
            End If
        Catch ex As TimeoutException
            ' A fixed Japanese timeout message replaces the exception text.
            ResultDesc = "処理が時間切れになりました。"
            Logger.WriteTrace(LOGNAME, "ERR:{0},{1}", ERR_TIMEOUT, ResultDesc)
            Return ERR_TIMEOUT
        Catch ex As Exception
            ' Also covers failures while parsing the reply or reading its keys.
            ResultDesc = ex.Message
            Logger.WriteTrace(LOGNAME, "ERR:{0},{1}", ERR_GENERIC, ResultDesc)
            Return ERR_GENERIC
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for Nothing so the log call needs no separate check.
    ''' </summary>
    Private Shared Function MaskSecretKey(text As String) As String
        If text Is Nothing Then
            Return Nothing
        End If
        ' Replaces any JSON SecretKey value, with or without spaces around the colon; for example
        ' "SecretKey" : "abc" is logged as "SecretKey":"***".
        Return System.Text.RegularExpressions.Regex.Replace(text, """SecretKey""\s*:\s*""[^""]*""", """SecretKey"":""***""")
    End Function

    ' This function returns a string made up of printable characters.
    Friend Shared Function GeneratePassword(ByVal length As Integer) As String
        ' Cryptographically random generation of bytes then
        ' constrain to printable range.
        Dim rngCsp As System.Security.Cryptography.RandomNumberGenerator =
            System.Security.Cryptography.RandomNumberGenerator.Create()
        ' A length of 16 yields 16 random bytes, one per output character.
        Dim bytes() As Byte = New Byte(length - 1) {}
        rngCsp.GetBytes(bytes)

        Dim passwordBuilder As New System.Text.StringBuilder(length)
        For i As Integer = 0 To length - 1
            ' Each byte is reduced modulo the 62 allowed characters; for example byte 200 gives
            ' 200 Mod 62 = 14, which is E.
            passwordBuilder.Append(passwordChars(bytes(i) Mod passwordChars.Length))
        Next
        Return passwordBuilder.ToString()
    End Function
    Private Shared ReadOnly passwordChars As String =
        "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
    Friend Shared Function GetHash(Base As String) As String
        Dim md5 = New System.Security.Cryptography.MD5CryptoServiceProvider()
        ' The text is hashed as UTF-8 bytes, so signatures depend on that encoding.
        Dim hash() As Byte = md5.ComputeHash(Encoding.UTF8.GetBytes(Base))
        md5.Clear()
        ' BitConverter gives pairs such as 0A-1F; removing the dashes leaves 32 uppercase hex
        ' characters for the 16-byte MD5 hash.
        Return BitConverter.ToString(hash).ToUpper().Replace("-", "")
    End Function

    ''' <summary>
    ''' Returns Nothing (the default of T) when the key is absent, otherwise converts the stored
    ''' value to T with Convert.ChangeType, which throws if that conversion is not possible.
    ''' </summary>
    Private Shared Function GetValue(Of T)(obj As Dictionary(Of String, Object), name As String) As T
        Dim v As Object = Nothing
        If obj.TryGetValue(name, v) Then
            Return Convert.ChangeType(v, GetType(T))
        Else
            Return Nothing
        End If
    End Function

    Private Enum Mode
        SignIn
        Pay
        Revoke
        Refund
    End Enum

    ''' <summary>
    ''' Maps a result code to a Japanese message; codes with no Case here, such as ERR_SUCCESS,
    ''' POS_SIGN_ERROR, POS_NEED_SIGNIN, USERPAYING, OUT_TRADE_NO_INVALID and EXCEED_MAX_LIMIT, give
    ''' an empty string.
    ''' </summary>
    Public Shared Function ErrorMessage(ErrorCode As String) As String
        Dim errString As String = ""
        Select Case ErrorCode
            'HTTP通信がタイムアウトした場合
            Case MineRelAPI.ERR_TIMEOUT
                errString = "決済サーバから応答がありません！"
            'HTTPサーバーからの応答はXML解析に失敗した場合
            Case MineRelAPI.ERR_GENERIC
                errString = "一般エラーです！"
            'HTTPサーバーがエラーとして応答した場合
            Case MineRelAPI.ERR_SERVER
                errString = "サーバエラーです！"
            Case MineRelAPI.PARAM_ERROR
                errString = "パラメータエラーです！"
            Case MineRelAPI.POS_STATE_ERROR
                errString = "サービスが利用できません！"
            Case MineRelAPI.SYSTEMERROR
                errString = "上位サーバで通信異常が起きています！"
            Case MineRelAPI.TRADE_NO_USED
                errString = "取引番号が重複しています！"
            Case MineRelAPI.AUTHCODEEXPIRE
                errString = "決済認証コードが無効です！"
            Case MineRelAPI.NOTENOUGH
                errString = "残高不足です！"
            Case MineRelAPI.NOTSUPORTCARD
                errString = "銀行カードが支払に対応していません！"
            Case MineRelAPI.AUTH_CODE_ERROR
                errString = "決済認証コードのエラーです！"
            Case MineRelAPI.AUTH_CODE_INVALID
                errString = "決済認証コードが無効です！"
            Case MineRelAPI.ORDERREVERSED
                errString = "取引は既に取消されています！"
            Case MineRelAPI.PAY_LIMIT
                errString = "加盟店の支払限度額を超えています！"
            Case MineRelAPI.ORDERNOTEXIST
                errString = "取引番号が見つかりません！"
            Case MineRelAPI.NOTPAY
                errString = "お客様がキャンセルしました！"
            Case MineRelAPI.REVOKED
                errString = "取引は取消されました！"
            Case MineRelAPI.PAYERROR
                errString = "支払に失敗（パスワード間違い等）しました！"
            Case MineRelAPI.TRADE_NO_INVALID
                errString = "取引番号が無効です！"
            Case MineRelAPI.REVOKE_EXPIRE
                errString = "取消処理が可能な期間を過ぎています！"
            Case MineRelAPI.REFUND_NO_USED
                errString = "既に返金されています！"
            Case MineRelAPI.REFUND_EXPIRE
                errString = "返金処理が可能な期間を過ぎています！"
            Case MineRelAPI.REFUND_FEE_INVALID
                errString = "返金金額が無効です！"
            Case MineRelAPI.OTHER_ERROR
                errString = "その他のエラーです！"
        End Select
        Return errString
    End Function
End Class
