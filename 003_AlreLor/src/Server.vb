Imports System.Text
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Runs an HttpListener that handles one request at a time. Each request goes to one of the Proc
''' functions by the last segment of its URL path. That function reads the JSON body, calls
''' GHService and returns a hand-built JSON reply string. The HttpStatusCode and HttpStatusMessage
''' fields carry the status from the Proc function back to OnRequested, so they are only valid
''' within one locked request.
''' </summary>
Public Class Server
    ''' <summary>
    ''' Created by Start and closed by Stop. OnRequested does not use this field; it works on the
    ''' listener passed to it through AsyncState.
    ''' </summary>
    Dim listener As HttpListener
    ''' <summary>ロック用シーマフォオブジェクト</summary>
    Dim lockObj As New Object
    ''' <summary>GH連携サービスコントロールクラ</summary>
    Private GHService As New AlreLorService
    ''' <summary>返却HTTCステータスコード</summary>
    Private HttpStatusCode As Integer = 0
    ''' <summary>返却HTTPステスメッセジ</summary>
    Private HttpStatusMessage As String = ""

    ''' <summary>HTTPサーバーを開始するためのコードを書き</summary>
    ''' <remarks></remarks>
    Public Sub Start()
        'GH連携サービスのコントロールクラスを初期化
        GHService = New AlreLorService()

        'シーマフォを生成
        SyncLock (lockObj)
            ' Any failure here, such as a port already in use or a bad prefix, is only logged.
            ' Start still returns normally, and no request callback is ever queued.
            Try
                'リスナー(ポートを解放)してリクエスト受信ールに鍵
                listener = New HttpListener

                'リスニングポート取得しTPリッスンURL構築
                Dim portPart As String = My.Settings.StanbyPort
                If portPart = "80" Then
                    portPart = ""
                Else
                    portPart = ":" & portPart
                End If

                'リスニましょう
                listener.Prefixes.Add(String.Format("http://*{0}/", portPart))
                ' The listener must be started before BeginGetContext, or the asynchronous accept
                ' cannot be queued.
                listener.Start()

                '非同リクエスト受け付開開始
                listener.BeginGetContext(New AsyncCallback(AddressOf OnRequested), listener)
            Catch ex As Exception
                ' The listener field keeps the instance created above even when starting failed.
                Logger.WriteTrace("ERR", "HTTPサーバーの起動に失敗しました:{0}", ex.ToString())
            End Try
        End SyncLock
    End Sub

    ''' <summary>HTTPサーを停止するコードを書く</summary>
    ''' <remarks></remarks>
    Public Sub [Stop]()
        ' Takes the same lock as OnRequested, so Stop waits for a request in progress to finish.
        ' Stopping completes the pending accept, and OnRequested then sees IsListening as False
        ' and returns without queuing another one.
        SyncLock (lockObj)
            '停止
            listener.Stop()
            ' After Close this listener cannot be restarted; Start creates a new HttpListener each
            ' time.
            listener.Close()
        End SyncLock
    End Sub

    ''' <summary>リクエスト処</summary>
    Public Sub OnRequested(ByVal result As IAsyncResult)

        ' Declared outside the Try so that the Catch and Finally blocks can set its status and
        ' close it.
        Dim _response As HttpListenerResponse = Nothing
        ' The whole request is handled under this lock, so requests are processed one after
        ' another. This also keeps the shared HttpStatusCode and HttpStatusMessage fields from
        ' being overwritten by a concurrent request. Each Exit Sub inside the block releases the
        ' lock.
        SyncLock (lockObj)
            ' This local hides the class field and is the same object that was passed as the state
            ' to BeginGetContext.
            Dim listener As HttpListener = CType(result.AsyncState, HttpListener)

            ' Reached when the callback fires because the listener was stopped. No new accept is
            ' queued here, so listening ends for good.
            If Not listener.IsListening Then
                Logger.WriteTrace("DEBUG", "listening finished.")
                Exit Sub
            End If

            ' Debug tracing of the async completion state, kept for diagnosing callbacks that
            ' arrive on shutdown.
            Logger.WriteTrace("DEBUG", "OnRequested start.")
            Logger.WriteTrace("DEBUG", "OnRequested result.IsCompleted:" & result.IsCompleted)
            Logger.WriteTrace("DEBUG", "OnRequested result.CompletedSynchronously:" & result.CompletedSynchronously)
            Logger.WriteTrace("DEBUG", "OnRequested listener.IsListening:" & listener.IsListening)

            '次のリクエストが来るまでブロックしない(リスナーを返す)
            Dim context As HttpListenerContext = Nothing
            ' EndGetContext pairs with the BeginGetContext that scheduled this callback and yields
            ' the request context.
            Try
                context = listener.EndGetContext(result)
            Catch ex As Exception
                Logger.WriteTrace("ERR", ex.ToString())
                ' Even when a context could not be obtained, the next accept is queued so that one
                ' failed connection does not stop the server.
                listener.BeginGetContext(New AsyncCallback(AddressOf OnRequested), listener)
                Exit Sub
            End Try

            Dim req As HttpListenerRequest = Nothing
            Dim _sr As StreamReader = Nothing
            Dim _sw As StreamWriter = Nothing
            Dim _url As String = ""
            ' Any exception from here to the end of processing lands in the Catch below. There the
            ' response becomes 400 unless body writing has already begun.
            Try
                '処理開
                req = context.Request
                _response = context.Response

                'リクエストしクライアントのIアドレス取得
                Dim clientIP As String = req.RemoteEndPoint.Address.ToString()
                ' The remote end point is the client's socket address as seen by the listener.
                Logger.WriteTrace("DEBUG", "clientIP[{0}]", clientIP)

                'ヘッダ内容取得
                Logger.WriteTrace("DEBUG", "Headers:{0}", ToNameValueString(req.Headers))
                ' Every header value is logged twice: once as name:value pairs and once by index.
                Logger.WriteTrace("DEBUG", "HeaderCnt:{0}", req.Headers.Count)
                ' The guard is redundant for a For loop but keeps an empty header collection from
                ' being iterated.
                If req.Headers.Count > 0 Then
                    For hc As Integer = 0 To req.Headers.Count - 1
                        Logger.WriteTrace("DEBUG", "Header:{0}", req.Headers(hc))
                    Next
                End If

                'ストリームリー取得
                _sr = New StreamReader(req.InputStream)

                '呼び出しURL取得
                Logger.WriteTrace("DEBUG", "url:" & req.RawUrl)
                ' Takes everything after the last "/" as the operation name, so "/api/checkIn"
                ' gives "checkIn". A query string stays attached, so "/checkIn?x=1" matches no
                ' case and produces 404.
                If req.RawUrl <> "" Then
                    Dim nameStart As Integer = req.RawUrl.LastIndexOf("/") + 1
                    Try
                        ' The substring runs from just past the last slash to the end. A path
                        ' ending in "/" yields an empty name, which falls through to 404.
                        _url = req.RawUrl.Substring(nameStart, req.RawUrl.Length - nameStart)
                    Catch ex As Exception
                        Logger.WriteTrace("ERR", "error:{0}", ex)
                    End Try
                End If

                ' From here on _url holds only the operation name used by the Select Case below.
                Logger.WriteTrace("DEBUG", "url:{0}", _url)

                '送信されたデークを取得しSON変換
                Dim requestJsonStr As String = _sr.ReadToEnd()
                ' The body is read in full before parsing. Invalid JSON, or JSON that is not an
                ' object such as an array, makes the parse or the conversion to JObject throw, and
                ' the outer Catch then sets 400.
                Logger.WriteTrace("DEBUG", "Request Body[{0}]", requestJsonStr)

                'ボディJSONターシングする
                Dim reqData As JObject = JsonConvert.DeserializeObject(requestJsonStr)

                '戻値初期化
                HttpStatusCode = 200
                ' The status fields persist between requests, so they are reset before dispatch.
                ' Without this reset, a 400 left by an earlier request would make every Proc
                ' function return early.
                HttpStatusMessage = ""

                Logger.WriteTrace("DEBUG", "req.HttpMethod:{0}", req.HttpMethod)
                ' Cleared only for an unknown operation name. That response then gets a bare 404
                ' with no headers or body added before Finally closes it.
                Dim lNext As Boolean = True

                ' An empty body skips dispatch and leaves requestJsonStr empty. The response is
                ' then 400 with an empty body, except for OPTIONS below.
                If requestJsonStr <> "" Then
                    '処理分岐
                    Select Case _url
                        ' Each Proc function returns the reply text and may set the status fields.
                        ' The reply replaces requestJsonStr, which is reused as the response body.
                        ' A Proc that returns early with 400 gives an empty body.
                        Case "validateCoupon"
                            requestJsonStr = ProcValidateCoupon(reqData)
                        Case "checkIn"
                            requestJsonStr = ProcCheckIn(reqData)
                        Case "join"
                            requestJsonStr = ProcJoin(reqData)
                        Case "leave"
                            requestJsonStr = ProcLeave(reqData)
                        Case "getRoomStatus"
                            requestJsonStr = ProcGetRoomStatus(reqData)
                        Case "getItem"
                            requestJsonStr = ProcGetItem(reqData)
                        Case Else
                            lNext = False
                            ' Set directly on the response because the later code that copies
                            ' HttpStatusCode is skipped when lNext is False.
                            _response.StatusCode = System.Net.HttpStatusCode.NotFound
                    End Select
                Else
                    'ボデなし
                    HttpStatusCode = 400
                    HttpStatusMessage = "parameter error.パラメータエラー"
                End If

                ' Before writing, adjustText removes every tab, CR and LF from the whole reply,
                ' including inside string values.
                If lNext Then
                    '体改行Tab除去処理
                    requestJsonStr = adjustText(requestJsonStr)

                    'えスポンス返却
                    Dim enc As Encoding = Encoding.GetEncoding("UTF-8")

                    ' The body is written as UTF-8 with a JSON content type for every method
                    ' except OPTIONS.
                    _response.AddHeader("Content-Type", "application/json")

                    ' CORSアクセス制御対
                    _response.AddHeader("Access-Control-Allow-Origin", "*")
                    ' These CORS headers are sent on every known operation, so browsers on other
                    ' origins can call the service.
                    _response.AddHeader("Access-Control-Allow-Methods", "GET, POST, PUT, OPTIONS")
                    _response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept, Accept-Langage, Content-Langage, Authorization, X-Requested-With, X-Custom-Header")

                    ' An OPTIONS request is always answered with 204 and no body. Any Proc
                    ' function has already run by this point if the preflight carried a body, and
                    ' its status and output are discarded.
                    If req.HttpMethod = "OPTIONS" Then
                        ' The 204 overrides the 400 set earlier for an empty body, which is the
                        ' usual case for a preflight request.
                        _response.StatusCode = System.Net.HttpStatusCode.NoContent
                        _response.StatusDescription = ""
                    Else
                        'HTTPステスコード及びンクセット(正常)
                        _response.StatusCode = HttpStatusCode
                        ' Carries 200, the 400 parameter error, or the 500 error set by a Proc
                        ' function.
                        _response.StatusDescription = HttpStatusMessage

                        'ボキスト書き込み
                        _sw = New StreamWriter(_response.OutputStream, enc)
                        ' The writer is created only here, so a non-Nothing _sw tells the Catch
                        ' block that writing has begun.
                        _sw.Write(requestJsonStr)
                        _sw.Flush()
                        Logger.WriteTrace("DEBUG", "Response Body[{0}]", requestJsonStr)
                    End If
                End If
            Catch ex As Exception
                Logger.WriteTrace("ERR", ex.ToString())
                ' The status is changed to 400 only while _sw is Nothing, that is, before any body
                ' write was attempted.
                If Not _response Is Nothing AndAlso _sw Is Nothing Then
                    _response.StatusCode = System.Net.HttpStatusCode.BadRequest
                End If
            Finally
                '終処
                Try
                    ' Closing order is writer, then reader, then response; closing the writer
                    ' flushes the body before the response is closed and sent. Errors here are
                    ' only logged, so control still reaches the BeginGetContext after the Try,
                    ' which is the only place the next request is queued on the normal path.
                    If Not _sw Is Nothing Then
                        _sw.Close()
                    End If
                    If Not _sr Is Nothing Then
                        _sr.Close()
                    End If
                    If Not _response Is Nothing Then
                        _response.Close()
                    End If
                Catch ex As Exception
                    Logger.WriteTrace("ERR", ex.ToString())
                End Try

            End Try
            './処理開

            'リクス待を非同期
            listener.BeginGetContext(New AsyncCallback(AddressOf OnRequested), listener)
        End SyncLock

        ' Logged outside the lock; the early Exit Sub paths never reach this line.
        Logger.WriteTrace("DEBUG", "OnRequested end")
    End Sub


    ''' <summary>クーポン確処理(validateCoupon)
    ''' </summary>
    ''' <param name="json">リクエストJSON</param>
    ''' <returns>返却JSON</returns>
    ''' <remarks></remarks>
    Private Function ProcValidateCoupon(ByVal json As JObject) As String
        '返却JSON
        Dim retObj As String = ""

        '入力値JSON作成
        Dim _info As New CouponInfo

        'クーポン確認処理呼出結果初期化
        Dim _rc As New CouponResult

        'パラメータチェック
        Try
            ' A value that cannot convert throws here and leaves the later fields unset. The
            ' ContainsKey check below separately turns absent keys into 400.
            _info.TerminalID = CType(json("terminalID"), Integer)       '端末ID
            _info.CouponQR = CType(json("couponQR"), String)            'クーポンQR
            _info.MemberCode = CType(json("memberCode"), String)        '会員コード
        Catch ex As Exception
            'Read時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcValidateCoupon Read json Error:{0}", ex.ToString())
            ' A parse failure does not return at once. Both checks run first, and the single test
            ' below decides.
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        'その他エラーチェック
        If Not json.ContainsKey("terminalID") OrElse
            Not json.ContainsKey("couponQR") OrElse
            Not json.ContainsKey("memberCode") Then

            '必須項目エラー
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        ' With 400 the caller writes an empty body, and GHService is never called.
        If HttpStatusCode = 400 Then Return retObj

        'クーポン確認処理を実行
        _rc = GHService.CheckCoupon(_info)

        'JSON作成
        retObj = "{"
        ' Numbers such as errorCode and couponCode are concatenated unquoted; string fields go
        ' through EscapeJson first.
        Try
            'エラーコード
            retObj &= """errorCode"":" & _rc.ErrorCode & ","
            'エラーメッセージ
            retObj &= """errorMessage"":""" & EscapeJson(_rc.ErrorMessage) & ""","
            'クーポンマスクード
            retObj &= """couponCode"":" & _rc.CouponCode & ","
            'クーポンマスタ名
            retObj &= """couponName"":""" & EscapeJson(_rc.CouponName) & """"
        Catch ex As Exception
            'Write時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcValidateCoupon Write json Error:{0}", ex.ToString())
        End Try
        ' The closing brace is appended outside the Try, so it is added even if building a field
        ' threw.
        retObj &= "}"

        'jsonステータス処理分岐
        If _rc.ErrorCode = AlreLorService.ERROR_OPERATION_TIMEOUT Then
            ' Only the timeout error code changes the HTTP status, to 500. Any other nonzero
            ' errorCode is still sent with 200, and the JSON body is returned in both cases.
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        '返却JSONを返却
        Return retObj
    End Function

    ''' <summary>入室処理(checkIN)
    ''' </summary>
    ''' <param name="json">リクエストJSON</param>
    ''' <returns>返却JSON</returns>
    ''' <remarks></remarks>
    Private Function ProcCheckIn(ByVal json As JObject) As String
        '返却JSON
        Dim retObj As String = ""

        '入力値JSON作成
        Dim _info As New CheckinInfo
        '入室処理呼出結果初期化
        Dim _rc As New CheckinResult

        'パラメータチェック
        Try
            ' All twelve fields below are required. A failed conversion stops the remaining
            ' assignments, but the status is then 400 and _info is not used.
            _info.TerminalID = CType(json("terminalID"), Integer)       '端末ID
            _info.RoomNumber = CType(json("roomNumber"), Integer)       '部屋番号
            _info.MemberCode = CType(json("memberCode"), String)        '会員コード
            _info.MemberName = CType(json("memberName"), String)        '会員氏
            _info.MemberType = CType(json("memberType"), Integer)       '会員種別
            _info.Underage = CType(json("underage"), Integer)           '未成年区
            _info.UsageMinutes = CType(json("usageMinutes"), Integer)   '利用時間(分)
            _info.Type1Number = CType(json("type1Number"), Integer)     '利用番号1
            _info.Type2Number = CType(json("type2Number"), Integer)     '利用番号2
            _info.Type3Number = CType(json("type3Number"), Integer)     '利用番号3
            _info.Type4Number = CType(json("type4Number"), Integer)     '利用番号4
            _info.Course = CType(json("course"), Integer)               'コース
        Catch ex As Exception
            'Read時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcCheckIn:Read json Error:{0}", ex.ToString())
            ' The required-key check below may set the same status again; both paths use identical
            ' values.
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        'その他エラーチェック
        If Not json.ContainsKey("terminalID") OrElse
            Not json.ContainsKey("roomNumber") OrElse
            Not json.ContainsKey("memberCode") OrElse
            Not json.ContainsKey("memberName") OrElse
            Not json.ContainsKey("memberType") OrElse
            Not json.ContainsKey("underage") OrElse
            Not json.ContainsKey("usageMinutes") OrElse
            Not json.ContainsKey("type1Number") OrElse
            Not json.ContainsKey("type2Number") OrElse
            Not json.ContainsKey("type3Number") OrElse
            Not json.ContainsKey("type4Number") OrElse
            Not json.ContainsKey("course") Then

            '必須項目エラー
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        '任意項
        _info.CouponCode = If(json.ContainsKey("couponCode"), CType(json("couponCode"), Integer), 0)                'クーポンコード
        ' Absent optional keys default to 0 or an empty string. These conversions sit outside any
        ' Try, so a present value that cannot convert throws into OnRequested's Catch, which
        ' answers 400.
        _info.CouponID = If(json.ContainsKey("couponID"), CType(json("couponID"), String), "")                      'クーポンユニークID
        _info.AycdItemCode = If(json.ContainsKey("aycdItemCode"), CType(json("aycdItemCode"), String), "")
        _info.AycdNumber = If(json.ContainsKey("aycdNumber"), CType(json("aycdNumber"), Integer), 0)
        _info.ReservationID = If(json.ContainsKey("reservationID"), CType(json("reservationID"), String), "")
        _info.PhoneNumber = If(json.ContainsKey("phoneNumber"), CType(json("phoneNumber"), String), "")

        '入室処理を実行
        If HttpStatusCode = 400 Then Return retObj
        ' Reached only when neither the parse nor the required-key check set 400.
        _rc = GHService.Checkin(_info)

        'JSON作成
        retObj = "{"
        ' The reply has the same shape as the one from ProcJoin: error code and message, the two
        ' print-data strings and the QR string, all escaped.
        Try
            'エラーコード
            retObj &= """errorCode"":" & _rc.ErrorCode & ","
            'エラーメッセージ
            retObj &= """errorMessage"":""" & EscapeJson(_rc.ErrorMessage) & ""","
            '入室済み発券データ
            retObj &= """receptionPrePrintData"":""" & EscapeJson(_rc.ReceptionPrePrintData) & ""","
            '受付後発券データ
            retObj &= """receptionAfterPrintData"":""" & EscapeJson(_rc.ReceptionAfterPrintData) & ""","
            '整理番QR
            retObj &= """receptionQR"":""" & EscapeJson(_rc.ReceptionQR) & """"
        Catch ex As Exception
            'Write時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcCheckIn:Write json Error:{0}", ex.ToString())
        End Try
        retObj &= "}"

        'jsonステータス処理分岐
        If _rc.ErrorCode = AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        '返却JSONを返却
        Return retObj
    End Function

    ''' <summary>追加処理(join)
    ''' </summary>
    ''' <param name="json">リクエストJSON</param>
    ''' <returns>返却JSON</returns>
    ''' <remarks></remarks>
    Private Function ProcJoin(ByVal json As JObject) As String
        '返却JSON
        Dim retObj As String = ""

        '入力値JSON作成
        Dim _info As New JoinCheckinInfo
        '追加処理呼出結果初期化
        Dim _rc As New JoinCheckinResult

        'パラメータチェック
        Try
            ' Join requires the terminal, the room and the four type numbers, but no member
            ' fields.
            _info.TerminalID = CType(json("terminalID"), Integer)       '端末ID
            _info.RoomNumber = CType(json("roomNumber"), Integer)       '部屋番号
            _info.Type1Number = CType(json("type1Number"), Integer)     '利用番号1
            _info.Type2Number = CType(json("type2Number"), Integer)     '利用番号2
            _info.Type3Number = CType(json("type3Number"), Integer)     '利用番号3
            _info.Type4Number = CType(json("type4Number"), Integer)     '利用番号4
        Catch ex As Exception
            'Read時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcJoin:Read Json Error:{0}", ex.ToString())
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        'その他エラーチェック
        If Not json.ContainsKey("terminalID") OrElse
            Not json.ContainsKey("roomNumber") OrElse
            Not json.ContainsKey("type1Number") OrElse
            Not json.ContainsKey("type2Number") OrElse
            Not json.ContainsKey("type3Number") OrElse
            Not json.ContainsKey("type4Number") Then

            '必須項目エラー
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        '任意項
        _info.AycdItemCode = If(json.ContainsKey("aycdItemCode"), CType(json("aycdItemCode"), String), "")
        ' The optional fields are read even when the required check has already failed. A present
        ' but non-numeric aycdNumber throws into OnRequested's Catch.
        _info.AycdNumber = If(json.ContainsKey("aycdNumber"), CType(json("aycdNumber"), Integer), 0)

        '追加処理を実行
        If HttpStatusCode = 400 Then Return retObj
        ' The call is not wrapped in a Try. An exception from the service reaches OnRequested's
        ' Catch, which answers 400 with no body.
        _rc = GHService.JoinCheckin(_info)

        'JSON作成
        retObj = "{"
        ' The reply fields match ProcCheckIn's.
        Try
            'エラーコード
            retObj &= """errorCode"":" & _rc.ErrorCode & ","
            'エラーメッセージ
            retObj &= """errorMessage"":""" & EscapeJson(_rc.ErrorMessage) & ""","
            '入室済み発券データ
            retObj &= """receptionPrePrintData"":""" & EscapeJson(_rc.ReceptionPrePrintData) & ""","
            '受付後発券データ
            retObj &= """receptionAfterPrintData"":""" & EscapeJson(_rc.ReceptionAfterPrintData) & ""","
            '整理番QR
            retObj &= """receptionQR"":""" & EscapeJson(_rc.ReceptionQR) & """"
        Catch ex As Exception
            'Write時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcJoin:Write Json Error:{0}", ex.ToString())
        End Try
        retObj &= "}"

        'jsonステータス処理分岐
        If _rc.ErrorCode = AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        '返却JSONを返却
        Return retObj
    End Function

    ''' <summary>退室処理(leave)
    ''' </summary>
    ''' <param name="json">リクエストJSON</param>
    ''' <returns>返却JSON</returns>
    ''' <remarks></remarks>
    Private Function ProcLeave(ByVal json As JObject) As String
        '返却JSON
        Dim retObj As String = ""

        '入力値JSON作成
        Dim _info As New LeaveCheckoutInfo
        '退室処理呼出結果初期化
        Dim _rc As New LeaveCheckoutResult

        'パラメータチェック
        Try
            ' Leave takes the same required fields as Join and has no optional fields.
            _info.TerminalID = CType(json("terminalID"), Integer)       '端末ID
            _info.RoomNumber = CType(json("roomNumber"), Integer)       '部屋番号
            _info.Type1Number = CType(json("type1Number"), Integer)     '利用番号1
            _info.Type2Number = CType(json("type2Number"), Integer)     '利用番号2
            _info.Type3Number = CType(json("type3Number"), Integer)     '利用番号3
            _info.Type4Number = CType(json("type4Number"), Integer)     '利用番号4
        Catch ex As Exception
            'Read時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcLeave:Read Json Error:{0}", ex.ToString())
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        'その他エラーチェック
        If Not json.ContainsKey("terminalID") OrElse
            Not json.ContainsKey("roomNumber") OrElse
            Not json.ContainsKey("type1Number") OrElse
            Not json.ContainsKey("type2Number") OrElse
            Not json.ContainsKey("type3Number") OrElse
            Not json.ContainsKey("type4Number") Then

            '必須項目エラー
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        If HttpStatusCode = 400 Then Return retObj

        '退室処理を実行
        Try
            ' Unlike the other operations, a service exception is caught here. _rc then keeps the
            ' values of the New LeaveCheckoutResult created above, and the reply is built from
            ' them.
            _rc = GHService.LeaveCheckout(_info)

        Catch ex As Exception
            Logger.WriteTrace("ERR", "ProcLeave:LeaveCheckout Error:{0}", ex.ToString())
            ' This 500 remains in effect, because the timeout branch below can only set 500 again.
            HttpStatusCode = 500
            HttpStatusMessage = "internal error.内部エラー"
        End Try


        'JSON作成
        retObj = "{"
        ' The reply carries only the error code and message.
        Try
            'エラーコード
            retObj &= """errorCode"":" & _rc.ErrorCode & ","
            'エラーメッセージ
            retObj &= """errorMessage"":""" & EscapeJson(_rc.ErrorMessage) & """"
        Catch ex As Exception
            'Write時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcLeave:Write Json Error:{0}", ex.ToString())
        End Try
        retObj &= "}"

        'jsonステータス処理分岐
        If _rc.ErrorCode = AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        '返却JSONを返却
        Return retObj
    End Function

    ''' <summary>情報取得処(GetRoomStatus)
    ''' </summary>
    ''' <param name="json">リクエストJSON</param>
    ''' <returns>返却JSON</returns>
    ''' <remarks></remarks>
    Private Function ProcGetRoomStatus(ByVal json As JObject) As String
        '返却JSON
        Dim retObj As String = ""

        '入力値JSON作成
        Dim _info As New RoomInfo
        '部屋情報取得処理呼出結果初期化
        Dim _rc As New RoomInfoList

        'パラメータチェック
        Try
            ' Only terminalID is required. roomNumber is optional and is read as a string,
            ' defaulting to empty.
            _info.TerminalID = CType(json("terminalID"), Integer)       '端末ID
        Catch ex As Exception
            'Read時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcGetRoomStatus:Read json Error:{0}", ex.ToString())
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        'その他エラーチェック
        If Not json.ContainsKey("terminalID") Then

            '必須項目エラー
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        '任意項
        _info.RoomNumber = If(json.ContainsKey("roomNumber"), CType(json("roomNumber"), String), "")                '部屋番号

        '部屋情報取得処理を実行
        If HttpStatusCode = 400 Then Return retObj
        ' GetRoomInfo returns a list result whose RoomInfos are written only on success.
        _rc = GHService.GetRoomInfo(_info)

        'JSON作成
        retObj = "{"
        ' The array is opened unconditionally, so a failed lookup still yields a valid
        ' "roomStatus": [] with the error code and message.
        Try
            'エラーコード
            retObj &= """errorCode"":" & _rc.ErrorCode & ","
            'エラーメッセージ
            retObj &= """errorMessage"":""" & EscapeJson(_rc.ErrorMessage) & ""","
            '部屋状況
            retObj &= """roomStatus"": ["

            ' Rooms are listed only when ErrorCode is 0; any other code gives an empty array.
            If _rc.ErrorCode = 0 Then
                Dim i As Integer = 0
                For Each r As RoomInfoResult In _rc.RoomInfos
                    ' Puts a comma before every element except the first. With three rooms, i is
                    ' 0, 1 and 2 on entry, so two commas are written.
                    If i > 0 Then
                        retObj &= ","
                    End If
                    i += 1
                    ' roomNumber is converted to Integer and written as a four-digit zero-padded
                    ' string, so 7 becomes "0007". A non-numeric room number throws, and the Catch
                    ' logs it. The time and aycd fields are quoted as given, without EscapeJson.
                    retObj &= "{"
                    '部屋番号
                    retObj &= """roomNumber"":""" & CType(r.RoomNumber, Integer).ToString("D4") & ""","
                    '部屋状態
                    retObj &= """status"":" & r.Status & ","
                    '入室日時
                    retObj &= """entryTime"": """ & r.EntryTime & ""","
                    '利用時間
                    retObj &= """usageMinutes"":" & r.UsageMinutes & ","
                    '退室日時
                    retObj &= """exitTime"": """ & r.ExitTime & ""","
                    '利用番号1
                    retObj &= """type1Number"":" & r.Type1Number & ","
                    '利用番号2
                    retObj &= """type2Number"":" & r.Type2Number & ","
                    '利用番号3
                    retObj &= """type3Number"":" & r.Type3Number & ","
                    '利用番号4
                    retObj &= """type4Number"":" & r.Type4Number & ","
                    'コース
                    retObj &= """course"":" & r.Course & ","
                    '追加サービス内容
                    retObj &= """aycdType"":""" & r.AycdType & ""","
                    ' The last field of each room has no trailing comma, so the object closes
                    ' cleanly.
                    retObj &= """aycdEndTime"":""" & r.AycdEndTime & """"

                    retObj &= "}"
                Next
            End If

        Catch ex As Exception
            'Write時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcGetRoomStatus:Write json Error:{0}", ex.ToString())
        End Try
        ' Closes the array and the object, and is appended even when the loop threw partway
        ' through.
        retObj &= "]}"

        'jsonステータス処理分岐
        If _rc.ErrorCode = AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        '返却JSONを返却
        Return retObj
    End Function

    ''' <summary>商品情報取得処理(getItem)
    ''' </summary>
    ''' <param name="json">リクエストJSON</param>
    ''' <returns>返却JSON</returns>
    ''' <remarks></remarks>
    Private Function ProcGetItem(ByVal json As JObject) As String
        '返却JSON
        Dim retObj As String = ""

        '入力値JSON作成
        Dim _info As New ItemInfo
        '商品情報取得処理呼出結果初期化
        Dim _rc As New ItemResult

        'パラメータチェック
        Try
            'デフォルト値セット
            _info.TerminalID = 0
            ' Each default stays only if its own conversion throws. In that case the status is 400
            ' and the function returns before the lookup.
            _info.TerminalID = CType(json("terminalID"), Integer)       '端末ID
            _info.ItemCode = "000000000000"
            _info.ItemCode = CType(json("itemCode"), String)            '商品コード
        Catch ex As Exception
            'Read時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcGetItem:Read json Error:{0}", ex.ToString())
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End Try

        'その他エラーチェック
        If Not json.ContainsKey("terminalID") OrElse
            Not json.ContainsKey("itemCode") Then

            '必須項目エラー
            HttpStatusCode = 400
            HttpStatusMessage = "parameter error.パラメータエラー"
        End If

        '商品情報取得処理を実行
        If HttpStatusCode = 400 Then Return retObj
        ' The item code is passed as received, with no padding or length check here.
        _rc = GHService.GetItem(_info)

        'JSON作成
        retObj = "{"
        Try
            'エラーコード
            retObj &= """errorCode"":" & _rc.ErrorCode & ","
            'エラーメッセージ
            retObj &= """errorMessage"":""" & EscapeJson(_rc.ErrorMessage) & ""","
            '商品コード
            retObj &= """itemCode"":""" & EscapeJson(_rc.ItemCode) & ""","
            '商品名称
            retObj &= """itemName"":""" & EscapeJson(_rc.ItemName) & ""","
            '商品価格
            retObj &= """price"":" & _rc.Price

        Catch ex As Exception
            'Write時の例外(型変換エラー)
            Logger.WriteTrace("ERR", "ProcGetItem:Write json Error:{0}", ex.ToString())
        End Try
        ' The closing brace follows the Catch, like every other builder in this class.
        retObj &= "}"

        'jsonステータス処理分岐
        If _rc.ErrorCode = AlreLorService.ERROR_OPERATION_TIMEOUT Then
            HttpStatusCode = 500
            HttpStatusMessage = "POS timeout.内部エラーPOS応答なし"
        End If

        '返却JSONを返却
        Return retObj
    End Function

    ''' <summary>体改行Tab除去処理
    ''' </summary>
    ''' <param name="text">応答テキスト</param>
    ''' <returns>調整後テキスト</returns>
    ''' <remarks></remarks>
    Private Function adjustText(ByVal text As String) As String
        ' Removes tabs, then CRLF pairs, then any lone CR and LF, so "a" & vbTab & "b" & vbCrLf &
        ' "c" becomes "abc". EscapeJson does not escape control characters, so this step keeps raw
        ' line breaks and tabs out of the JSON string values.
        Return Replace(
                                Replace(
                                    Replace(
                                        Replace(text, vbTab, String.Empty),
                                        vbCrLf, String.Empty),
                                    vbCr, String.Empty),
                                vbLf, String.Empty)
    End Function

    ''' <summary>JSON文字列値のエスケープ</summary>
    Private Function EscapeJson(ByVal s As String) As String
        ' Nothing is written as an empty JSON string, so the quotes around it stay balanced.
        If s Is Nothing Then Return ""
        ' Backslashes are doubled before quotes are escaped, so the backslashes added for quotes
        ' are not doubled again. For example, a"b\c becomes a\"b\\c.
        Return s.Replace("\", "\\").Replace("""", "\""")
    End Function

    ''' <summary>nameValueCollectionに入ってぶデークを表示用に作る</summary>
    ''' <param name="nvc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ToNameValueString(ByVal nvc As System.Collections.Specialized.NameValueCollection) As String
        ' Formats the headers as "name:value" pairs joined by ", ". An empty collection gives an
        ' empty string, and a repeated header shows its values comma-joined by the collection.
        Return String.Join(", ", Array.ConvertAll(Of String, String)(nvc.AllKeys, Function(key) String.Format("{0}:{1}", key, nvc(key))))
    End Function

End Class
