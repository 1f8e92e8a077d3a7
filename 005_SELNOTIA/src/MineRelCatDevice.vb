' Adapts a QR-code payment service, reached through the shared MineRelAPI object, to the CatDevice
' terminal interface. Public calls such as SendSales and RetrySales only validate input, fill
' MineRelAPI fields and set the shared status field. A background thread started by InitLibrary
' polls that field every 100 ms and runs the sign-in, payment, payment-query and revoke steps,
' each of which returns the next status. InitMachine loads the config file and the optional key
' file whose values the API calls use. Results and failures reach the caller only through
' base-class events; every failure is built by RaiseMineRelError.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class MineRelCatDevice
    Inherits CatDevice

    Private Const LOGNAME As String = "MINERELCAT"
    Private Const CONFIGFILE As String = ".\MineRel.cfg"
    Private Const KEYFILE As String = ".\MineRel.key"

    ''' <summary>
    ''' Maps each supported PaymentMethod to the trade-type string put in MineRelAPI.TradeType. Its
    ''' keys decide which methods SendSales and the config "types" entry accept, and OnCompleted
    ''' looks up values in reverse to find the method that was actually paid.
    ''' </summary>
    Private ReadOnly _PaymentMethodTable As New Dictionary(Of PaymentMethod, String) From {
        {PaymentMethod.Alipay, "ALIPAY"},
        {PaymentMethod.DPayment, "DPAY"},
        {PaymentMethod.LinePay, "LINEPAY"},
        {PaymentMethod.PayPay, "PAYPAY"},
        {PaymentMethod.RakutenPay, "RAKUTENPAY"},
        {PaymentMethod.WeChatPay, "MICROPAY"},
        {PaymentMethod.UnionQRPay, "UNIONPAY"},
        {PaymentMethod.AuPay, "AUPAY"},
        {PaymentMethod.Merpay, "MERPAY"},
        {PaymentMethod.YokaPay, "FKBK"},
        {PaymentMethod.YuchoPay, "JPPS"},
        {PaymentMethod.HamaPay, "HAMA"},
        {PaymentMethod.OkiPay, "BOKI"}
    }
    ''' <summary>
    ''' Starts as an empty array and is replaced only by a "types" entry in the config file;
    ''' GetSupportedPaymentMethods returns this array as it stands.
    ''' </summary>
    Private _Types() As PaymentMethod = New PaymentMethod(-1) {}

    ''' <summary>
    ''' Worker states; Idle is -1, so SignIn is 0 and the rest count up from there.
    ''' </summary>
    Public Enum Status
        Idle = -1
        SignIn
        Pay
        PayQuery
        Revoke
        TimeoutError
        RetriableError
        FatalError
        Terminate
    End Enum
    ''' <summary>
    ''' Written both by caller threads (SendSales, RetrySales, InitMachine) and by the worker loop,
    ''' which only commits its next state if this field has not changed during the pass.
    ''' </summary>
    Private _WorkerStatus As Status = Status.Idle
    ''' <summary>
    ''' State to resume after a successful sign-in, so the step that got a sign error is run again.
    ''' </summary>
    Private _SignInAction As Status
    ''' <summary>
    ''' State to enter once a revoke succeeds; DoPay sets it to TimeoutError before revoking a
    ''' timed-out payment.
    ''' </summary>
    Private _RevokeAction As Status
    ''' <summary>
    ''' State that RetrySales restores from RetriableError: SignIn or PayQuery, as set by the step
    ''' that timed out.
    ''' </summary>
    Private _RetryAction As Status
    Private _Worker As Thread
    ''' <summary>
    ''' Set by TerminateLibrary; the worker loop waits on it for 100 ms per pass and exits once it
    ''' is signalled.
    ''' </summary>
    Private _Exit As New ManualResetEvent(False)
    ''' <summary>
    ''' Counts SYSTEMERROR revoke retries; only InitMachine sets it back to zero.
    ''' </summary>
    Private _RetryCounter As Integer
    ''' <summary>
    ''' True once sign-in has succeeded in the current transaction; the worker clears it in Idle, so
    ''' each transaction gets at most one sign-in before a repeated sign error becomes fatal.
    ''' </summary>
    Private _Signed As Boolean

    ''' <summary>
    ''' Internal codes, mapped through ErrorCodeManager.GetCreditTerminalCode before they are
    ''' raised.
    ''' </summary>
    Private Const ERR_SIGNIN As String = "S001"
    Private Const ERR_PAYMENT_GENERIC As String = "S100"
    Private Const ERR_PAYMENT_LIMIT As String = "S101"
    Private Const ERR_PAYQUERY_GENERIC As String = "S110"
    Private Const ERR_PAYQUERY_NOTPAY As String = "S111"
    Private Const ERR_PAYQUERY_PAYERROR As String = "S112"
    Private Const ERR_REVOKE_GENERIC As String = "S200"
    Private Const ERR_REVOKE_SYSTEM As String = "S201"
    Private Const ERR_BADAUTHCODE As String = "S600"
    Private Const ERR_NOTENOUGHFUNDS As String = "S601"
    Private Const ERR_CODEEXPIRED As String = "S602"
    Private Const ERR_NOTSUPPORTED As String = "S603"
    Private Const ERR_BUSY As String = "S700"
    Private Const ERR_TIMEOUT As String = "S800"
    Private Const ERR_INIT As String = "S900"
    Private Const ERR_PTYPE As String = "S910"

    Public Overrides ReadOnly Property SequenceNo As String
        Get
            ' Holds the trade number generated by SendSales.
            Return MineRelAPI.TradeNo
        End Get
    End Property
    Public Overrides ReadOnly Property TrnDate As Date
        Get
            ' Expects a 14-digit timestamp; any other format makes ParseExact throw
            ' FormatException.
            Return Date.ParseExact(MineRelAPI.TradeTime, "yyyyMMddHHmmss", Nothing)
        End Get
    End Property
    Public Overrides ReadOnly Property TerminalNo As String
        Get
            Return MineRelAPI.DeviceId
        End Get
    End Property
    Public Overrides ReadOnly Property TransactionType As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property SlipNo As String
        Get
            Return MineRelAPI.OutTradeNo
        End Get
    End Property
    Public Overrides ReadOnly Property ChargeAmount As Integer
        Get
            Return MineRelAPI.Amount
        End Get
    End Property
    Public Overrides ReadOnly Property CompanyName As String
        Get
            ' Returns the raw trade-type string (for example "PAYPAY"), not a display name.
            Return MineRelAPI.TradeType
        End Get
    End Property
    Public Overrides ReadOnly Property MemberCode As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property Expiration As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property AuthNo As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property KID As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property ProductDiv As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Starts the worker only once; later calls do nothing while the thread object exists.
    ''' </summary>
    Public Overrides Sub InitLibrary()
        If _Worker Is Nothing Then
            _Worker = New Thread(AddressOf Worker)
            _Worker.Start()
        End If
    End Sub

    ''' <summary>
    ''' Signals the loop to stop and waits at most 10 seconds for the current pass, which may be
    ''' sleeping or inside an API call, to finish.
    ''' </summary>
    Public Overrides Sub TerminateLibrary()
        If _Worker IsNot Nothing Then
            _Exit.Set()
            _Worker.Join(10000)
        End If
    End Sub

    ''' <summary>
    ''' Loads config first, because the key file check hashes config values. Any exception raises a
    ''' fatal ERR_INIT and sets ResetRequired. On success the state machine and the revoke retry
    ''' counter are set back to their starting values.
    ''' </summary>
    Public Overrides Sub InitMachine()
        Try
            LoadConfig()
            LoadKey()
            RaiseInitialized(Me, EventArgs.Empty)
            _WorkerStatus = Status.Idle
            _RetryCounter = 0
            ResetRequired = False
        Catch ex As Exception
            RaiseMineRelError(ERR_INIT, ex.Message, False, False, False, Nothing)
            ResetRequired = True
        End Try
    End Sub

    Public Overrides Sub EnableCard()
        RaiseCardEnabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub DisableCard()
        RaiseCardDisabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub EjectCard()
        RaiseCardEject(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub CheckCard()
        ' Reports that no PIN is needed, because the payment code is taken from UserInputData
        ' instead.
        RaiseCardInfo(Me, New CardInfoEventArgs With {.PinRequired = False})
    End Sub

    ''' <summary>
    ''' Checks the worker is idle, the method is mapped and a payment code was entered. It then
    ''' fills the API fields and finally sets Pay, so the worker only picks up the request once the
    ''' data is complete.
    ''' </summary>
    Public Overrides Sub SendSales(price As Integer, tax As Integer)
        If _WorkerStatus <> Status.Idle Then
            RaiseMineRelError(ERR_BUSY, "処理を実行できる状態になっていません")
            Return
        End If
        If _PaymentMethodTable.ContainsKey(CurrentPaymentMethod) = False Then
            RaiseMineRelError(ERR_PTYPE, "支払種別が使用可能になっていません")
            Return
        End If
        ' Empty code raises a non-fatal scan-again error (IsFatal False, PinRetryRequied True) and
        ' leaves the state Idle.
        If UserInputData = "" Then
            RaiseMineRelError(ERR_BADAUTHCODE, "決済コードが入力されていません", True, retryreason:="BadCard")
            Return
        End If
        Logger.WriteTrace(LOGNAME, "SendSales ({0},{1})", price, tax)
        ' Trade number is "S" plus the current time as 14 digits, so two sales started within the
        ' same second get the same number.
        MineRelAPI.TradeNo = String.Format("S{0:yyyyMMddHHmmss}", Date.Now)
        ' Charged amount is the sum, e.g. price 1000 and tax 100 send 1100.
        MineRelAPI.Amount = price + tax
        MineRelAPI.AuthorizeCode = UserInputData
        MineRelAPI.TradeType = _PaymentMethodTable(CurrentPaymentMethod)
        _WorkerStatus = Status.Pay
    End Sub

    ''' <summary>
    ''' Only valid from RetriableError: it restores the step saved in _RetryAction and clears
    ''' ResetRequired. From any other state it raises ERR_BUSY.
    ''' </summary>
    Public Overrides Sub RetrySales()
        If _WorkerStatus = Status.RetriableError Then
            Logger.WriteTrace(LOGNAME, "RetrySales")
            _WorkerStatus = _RetryAction
            ResetRequired = False
            Return
        End If
        RaiseMineRelError(ERR_BUSY, "処理を実行できる状態になっていません")
    End Sub
    Public Overrides Sub AbortSales()
    End Sub
    ''' <summary>
    ''' Reports the cancel as completed at once, without any API call.
    ''' </summary>
    Public Overrides Sub AutoCancelSales()
        RaiseCancelCompleted(Me, New CancelEventArgs)
    End Sub
    Public Overrides Sub AbortPinInput()
    End Sub
    Public Overrides Sub EnablePinPad()
    End Sub
    Public Overrides Sub DisablePinPad()
    End Sub
    Public Overrides Sub ReadValue()
    End Sub

    Public Overrides Function GetControl() As System.Windows.Forms.Control
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the same array instance held by this object.
    ''' </summary>
    Public Overrides Function GetSupportedPaymentMethods() As PaymentMethod()
        Return _Types
    End Function

    ''' <summary>
    ''' Reads "key,value" lines and splits each at the first comma only, so a value may itself
    ''' contain commas, as the types list does. Keys are case-insensitive and unknown keys are
    ''' ignored. A line without a comma fails on Pair(1), and every read failure is rethrown
    ''' wrapped. Required values and their formats are checked after the file has been read.
    ''' </summary>
    Private Sub LoadConfig()
        Dim InsecureFlag As Boolean
        Try
            MineRelAPI.AppVersion = "SELNOTIA/" & My.Application.Info.Version.ToString()
            If IO.File.Exists(CONFIGFILE) = False Then
                Logger.WriteTrace(LOGNAME, "Config file [{0}] doesn't exist.", CONFIGFILE)
                Throw New System.Exception("MineRel設定ファイルがありません")
            End If
            For Each Line As String In IO.File.ReadAllLines(CONFIGFILE, Encoding.Default)
                Dim Pair As String() = Line.Split(New Char() {","c}, 2)
                Dim Key As String = Pair(0)
                Dim Value As String = Pair(1)
                Select Case Key.ToLower()
                    Case "host"
                        MineRelAPI.Host = Value
                    Case "license"
                        MineRelAPI.LicenseNo = Value
                    Case "apikey"
                        MineRelAPI.APIKey = Value
                    Case "deviceid"
                        MineRelAPI.DeviceId = Value
                    Case "types"
                        Dim TmpTypes As New List(Of PaymentMethod)
                        ' Names are parsed case-insensitively. A name that does not parse, or a
                        ' method missing from the payment table, is logged and skipped rather than
                        ' failing the load.
                        For Each TypeStr As String In Value.Split(","c)
                            Try
                                Dim [Type] As PaymentMethod = CType([Enum].Parse(GetType(PaymentMethod), TypeStr, True), PaymentMethod)
                                If _PaymentMethodTable.ContainsKey([Type]) Then
                                    TmpTypes.Add([Type])
                                Else
                                    Logger.WriteTrace(LOGNAME, "Unsupported type: {0} ({1})", TypeStr, PaymentMethodUtil.GetName([Type]))
                                End If
                            Catch ex As ArgumentException
                                Logger.WriteTrace(LOGNAME, "Invalid type name: {0}", TypeStr)
                            End Try
                        Next
                        ' A later "types" line replaces the list from an earlier one.
                        _Types = TmpTypes.ToArray()
                    Case "insecure"
                        ' Only the key matters; its value is ignored.
                        InsecureFlag = True
                End Select
            Next
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, "Exception caught on LoadConfig: {0}", ex.ToString())
            Throw New System.Exception("MineRel設定を読み込みできません", ex)
        End Try
        Dim RequiredValues As String() = {MineRelAPI.Host, MineRelAPI.LicenseNo, MineRelAPI.APIKey, MineRelAPI.DeviceId}
        Dim RequiredKeys As String() = {"host", "license", "apikey", "deviceid"}
        For i As Integer = 0 To RequiredValues.Length - 1
            ' VB string equality treats Nothing as "", so keys that were never set fail here too.
            If RequiredValues(i) = "" Then
                Logger.WriteTrace(LOGNAME, "Config error. No {0} defined.", RequiredKeys(i))
                Throw New System.Exception("設定異常：" & RequiredKeys(i) & "が定義されていません")
            End If
        Next
        If MineRelAPI.Host.StartsWith("https://") Then
            If InsecureFlag Then
                Logger.WriteTrace(LOGNAME, "Config error. Flag insecure must not defined with https host.")
                Throw New System.Exception("設定異常：insecureフラグが設定されています")
            End If
        Else
            If Not InsecureFlag Then
                Logger.WriteTrace(LOGNAME, "Config error. Host must be https unless insecure flag defined.")
                Throw New System.Exception("設定異常：ホストにhttpsが指定されていません")
            End If
        End If
        ' Device id must be one or more ASCII letters or digits.
        If Regex.IsMatch(MineRelAPI.DeviceId, "^[0-9a-zA-Z]+$") = False Then
            Logger.WriteTrace(LOGNAME, "Config error. Invalid deviceid format.")
            Throw New System.Exception("設定異常：deviceidの形式が不正です")
        End If
        ' At least one type from the table must survive parsing, or the device cannot offer any
        ' payment method.
        If _Types Is Nothing OrElse _Types.Length = 0 Then
            Logger.WriteTrace(LOGNAME, "Config error. No payment types available.")
            Throw New System.Exception("設定異常：対応ブランドが定義されていません")
        End If
        Logger.WriteTrace(LOGNAME, "Config loaded. Types: {0}", String.Join(",", _Types.Select(Function(t) t.ToString()).ToArray()))
    End Sub

    ''' <summary>
    ''' Loads saved sign-in credentials if the file exists. A missing file or any read error is only
    ''' logged, so InitMachine still succeeds and a sign-in will be requested later. If the stored
    ''' envhash differs from the current config hash, the enterprise code, shop code and secret key
    ''' are blanked and reading stops. DeviceNo is not blanked. SaveKey writes EnvHash as the first
    ''' line, so a mismatch is seen before the other values load; the SaveTime line is ignored.
    ''' </summary>
    Private Sub LoadKey()
        Try
            If IO.File.Exists(KEYFILE) = False Then
                Logger.WriteTrace(LOGNAME, "Key file [{0}] doesn't exist. skipping.", KEYFILE)
                Return
            End If
            For Each Line As String In IO.File.ReadAllLines(KEYFILE, Encoding.Default)
                Dim Pair As String() = Line.Split(New Char() {","c}, 2)
                Dim Key As String = Pair(0)
                Dim Value As String = Pair(1)
                Select Case Key.ToLower()
                    Case "envhash"
                        If Value <> GetEnvHash() Then
                            Logger.WriteTrace(LOGNAME, "Environment value changed. ignoring key file data.")
                            MineRelAPI.EntCode = ""
                            MineRelAPI.ShopCode = ""
                            MineRelAPI.SecretKey = ""
                            Return
                        End If
                    Case "entcode"
                        MineRelAPI.EntCode = Value
                    Case "shopcode"
                        MineRelAPI.ShopCode = Value
                    Case "secretkey"
                        MineRelAPI.SecretKey = Value
                    Case "deviceno"
                        MineRelAPI.DeviceNo = Value
                End Select
            Next
            Logger.WriteTrace(LOGNAME, "Key file loaded.")
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, "Exception caught on LoadKey: {0}", ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Writes the credentials to a temporary file and then moves it over the key file, making up to
    ''' five attempts 100 ms apart. After the fifth failure it only logs, so the sign-in that called
    ''' it still counts as successful.
    ''' </summary>
    Private Sub SaveKey()
        Dim Lines As String() = {
            "EnvHash," & GetEnvHash(),
            "SaveTime," & Date.Now.ToString("yyyyMMddHHmmss"),
            "EntCode," & MineRelAPI.EntCode,
            "ShopCode," & MineRelAPI.ShopCode,
            "SecretKey," & MineRelAPI.SecretKey,
            "DeviceNo," & MineRelAPI.DeviceNo
        }
        For i As Integer = 1 To 5
            Try
                Dim TmpFile As String = Path.ChangeExtension(KEYFILE, ".tmp")
                IO.File.WriteAllLines(TmpFile, Lines)
                ' File.Move throws if the target exists, so the old file is removed first.
                If IO.File.Exists(KEYFILE) Then IO.File.Delete(KEYFILE)
                IO.File.Move(TmpFile, KEYFILE)
                Logger.WriteTrace(LOGNAME, "Key file saved.")
            Catch ex As Exception
                If i < 5 Then
                    Thread.Sleep(100)
                Else
                    Logger.WriteTrace(LOGNAME, "Failed to write key file. giving up.")
                End If
                Continue For
            End Try
            ' Reached only after a successful write, ending the attempts.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Hashes host, license, API key and device id joined by commas, so changing any of them
    ''' invalidates the saved key file.
    ''' </summary>
    Private Function GetEnvHash() As String
        Return MineRelAPI.GetHash(MineRelAPI.Host & "," & MineRelAPI.LicenseNo & "," & MineRelAPI.APIKey & "," & MineRelAPI.DeviceId)
    End Function

    ''' <summary>
    ''' Each pass reads the status once, runs its handler, and commits the returned state only if no
    ''' caller changed the status during the pass. This lets a RetrySales or InitMachine made while
    ''' a handler is blocked take effect instead of being overwritten. Handlers run API calls and
    ''' sleeps on this thread, so a pass can last seconds.
    ''' </summary>
    Private Sub Worker()
        Logger.WriteTrace(LOGNAME, "Worker Started")
        _WorkerStatus = Status.Idle
        Try
            While _Exit.WaitOne(100, False) = False
                Dim CurrentStatus As Status = _WorkerStatus
                Dim NextStatus As Status = CurrentStatus
                Select Case CurrentStatus
                    Case Status.Idle
                        ' Returning to Idle ends the transaction, allowing a fresh sign-in next
                        ' time.
                        _Signed = False
                    Case Status.SignIn
                        NextStatus = DoSignIn()
                    Case Status.Pay
                        NextStatus = DoPay()
                    Case Status.PayQuery
                        NextStatus = DoPayQuery()
                    Case Status.Revoke
                        NextStatus = DoRevoke()
                    ' Reached after a timed-out payment has been revoked; reports it with a refund
                    ' notice, then parks in FatalError.
                    Case Status.TimeoutError
                        RaiseMineRelError(ERR_TIMEOUT, "支払処理が時間切れのため取り消されました", printrefund:=True)
                        NextStatus = Status.FatalError
                    ' Retriable and fatal states just hold and keep ResetRequired set until
                    ' RetrySales or InitMachine moves the status.
                    Case Status.RetriableError
                        ResetRequired = True
                    Case Status.FatalError
                        ResetRequired = True
                    Case Status.Terminate
                        ' Terminate lasts one pass, then returns to Idle so a new SendSales is
                        ' accepted.
                        NextStatus = Status.Idle
                End Select
                ' Compare-and-set step: for example, if RetrySales set SignIn while this pass
                ' handled RetriableError, the caller's value is kept.
                If CurrentStatus <> NextStatus AndAlso _WorkerStatus = CurrentStatus Then
                    Logger.WriteTrace(LOGNAME, "state {0}->{1}", CurrentStatus, NextStatus)
                    _WorkerStatus = NextStatus
                End If
            End While
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.ToString())
        End Try
        Logger.WriteTrace(LOGNAME, "Worker Stopped")
    End Sub

    ''' <summary>
    ''' On success the credentials are saved, the transaction is marked signed in, and the
    ''' interrupted step runs again. A timeout can be retried; other results are fatal. The refund
    ''' notice is printed unless the interrupted step was Pay.
    ''' </summary>
    Private Function DoSignIn() As Status
        Logger.WriteTrace(LOGNAME, "DoSignIn")
        Dim Result As String = MineRelAPI.SignIn()
        Select Case Result
            Case "SUCCESS"
                SaveKey()
                _Signed = True
                Return _SignInAction
            Case "ERR_TIMEOUT"
                RaiseMineRelError(ERR_TIMEOUT, "処理が時間切れになりました", printrefund:=_SignInAction <> Status.Pay, allowretry:=True)
                _RetryAction = Status.SignIn
                Return Status.RetriableError
            Case Else
                RaiseMineRelError(ERR_SIGNIN, MineRelAPI.ErrorMessage(Result), printrefund:=_SignInAction <> Status.Pay)
                Return Status.FatalError
        End Select
    End Function

    ''' <summary>
    ''' Sends the payment and turns each result code into the next state. Scan-again errors end the
    ''' transaction as non-fatal. A sign error triggers one sign-in and then Pay again. USERPAYING
    ''' starts polling with PayQuery. A timeout is revoked, then reported through TimeoutError.
    ''' Unknown codes are fatal with a refund notice.
    ''' </summary>
    Private Function DoPay() As Status
        Logger.WriteTrace(LOGNAME, "DoPay")
        Dim Result As String = MineRelAPI.Pay()
        Select Case Result
            Case "SUCCESS"
                OnCompleted()
                Return Status.Terminate
            Case "POS_NEED_SIGNIN", "POS_SIGN_ERROR"
                If _Signed = False Then
                    _SignInAction = Status.Pay
                    Return Status.SignIn
                End If
                Logger.WriteTrace(LOGNAME, "Received sign error. but already signed in this time.")
                RaiseMineRelError(ERR_SIGNIN, "サインイン後に再度サインイン要求がありました")
                Return Status.FatalError
            Case "USERPAYING"
                Return Status.PayQuery
            Case "AUTH_CODE_ERROR"
                RaiseMineRelError(ERR_BADAUTHCODE, MineRelAPI.ErrorMessage(Result), True, retryreason:="BadCard")
                Return Status.Terminate
            Case "AUTHCODEEXPIRE"
                RaiseMineRelError(ERR_CODEEXPIRED, MineRelAPI.ErrorMessage(Result), True, retryreason:="Expired")
                Return Status.Terminate
            Case "AUTH_CODE_INVALID", "NOTSUPORTCARD"
                RaiseMineRelError(ERR_NOTSUPPORTED, MineRelAPI.ErrorMessage(Result), True, retryreason:="NotSupported")
                Return Status.Terminate
            Case "PAY_LIMIT"
                RaiseMineRelError(ERR_PAYMENT_LIMIT, MineRelAPI.ErrorMessage(Result), True, retryreason:="Limited")
                Return Status.Terminate
            Case "NOTENOUGH"
                ' Insufficient funds is raised as non-fatal with NotEnoughFunds set, without
                ' asking for a rescan.
                RaiseMineRelError(ERR_NOTENOUGHFUNDS, MineRelAPI.ErrorMessage(Result), notenough:=True)
                Return Status.Terminate
            Case "ERR_TIMEOUT"
                _RevokeAction = Status.TimeoutError
                Return Status.Revoke
            Case "OTHER_ERROR"
                RaiseMineRelError(ERR_PAYMENT_GENERIC, MineRelAPI.ErrorMessage(Result), True, retryreason:="OtherError")
                Return Status.Terminate
            Case Else
                RaiseMineRelError(ERR_PAYMENT_GENERIC, MineRelAPI.ErrorMessage(Result), printrefund:=True)
                Return Status.FatalError
        End Select
    End Function

    ''' <summary>
    ''' Waits 5 seconds before each query. USERPAYING returns PayQuery again, so polling repeats
    ''' about every 5 seconds with no limit kept here. Unlike DoPay, a timeout here becomes a
    ''' retriable error with a refund notice rather than a revoke.
    ''' </summary>
    Private Function DoPayQuery() As Status
        Logger.WriteTrace(LOGNAME, "DoPayQuery")
        Thread.Sleep(5000)
        Dim Result As String = MineRelAPI.PayQuery()
        Select Case Result
            Case "SUCCESS"
                OnCompleted()
                Return Status.Terminate
            Case "POS_NEED_SIGNIN", "POS_SIGN_ERROR"
                If _Signed = False Then
                    _SignInAction = Status.PayQuery
                    Return Status.SignIn
                End If
                Logger.WriteTrace(LOGNAME, "Received sign error. but already signed in this time.")
                RaiseMineRelError(ERR_SIGNIN, "サインイン後に再度サインイン要求がありました")
                Return Status.FatalError
            Case "USERPAYING"
                Return Status.PayQuery
            Case "AUTH_CODE_ERROR"
                RaiseMineRelError(ERR_BADAUTHCODE, MineRelAPI.ErrorMessage(Result), True, retryreason:="BadCard")
                Return Status.Terminate
            Case "AUTHCODEEXPIRE"
                RaiseMineRelError(ERR_CODEEXPIRED, MineRelAPI.ErrorMessage(Result), True, retryreason:="Expired")
                Return Status.Terminate
            Case "AUTH_CODE_INVALID", "NOTSUPORTCARD"
                RaiseMineRelError(ERR_NOTSUPPORTED, MineRelAPI.ErrorMessage(Result), True, retryreason:="NotSupported")
                Return Status.Terminate
            Case "PAY_LIMIT"
                RaiseMineRelError(ERR_PAYMENT_LIMIT, MineRelAPI.ErrorMessage(Result), True, retryreason:="Limited")
                Return Status.Terminate
            Case "NOTPAY"
                RaiseMineRelError(ERR_PAYQUERY_NOTPAY, MineRelAPI.ErrorMessage(Result), True, retryreason:="NotPay")
                Return Status.Terminate
            Case "PAYERROR"
                RaiseMineRelError(ERR_PAYQUERY_PAYERROR, MineRelAPI.ErrorMessage(Result), True, retryreason:="PayError")
                Return Status.Terminate
            Case "NOTENOUGH"
                RaiseMineRelError(ERR_NOTENOUGHFUNDS, MineRelAPI.ErrorMessage(Result), notenough:=True)
                Return Status.Terminate
            Case "ERR_TIMEOUT"
                RaiseMineRelError(ERR_TIMEOUT, "処理が時間切れになりました", printrefund:=True, allowretry:=True)
                _RetryAction = Status.PayQuery
                Return Status.RetriableError
            Case "OTHER_ERROR"
                RaiseMineRelError(ERR_PAYMENT_GENERIC, MineRelAPI.ErrorMessage(Result), True, retryreason:="OtherError")
                Return Status.Terminate
            Case Else
                RaiseMineRelError(ERR_PAYQUERY_GENERIC, MineRelAPI.ErrorMessage(Result), printrefund:=True)
                Return Status.FatalError
        End Select
    End Function

    ''' <summary>
    ''' Cancels the current trade. SUCCESS and TRADE_NO_INVALID both count as done and continue to
    ''' _RevokeAction. A sign error gets one sign-in, as in DoPay.
    ''' </summary>
    Private Function DoRevoke() As Status
        Logger.WriteTrace(LOGNAME, "DoRevoke")
        Dim Result As String = MineRelAPI.Revoke()
        Select Case Result
            Case "SUCCESS", "TRADE_NO_INVALID"
                Return _RevokeAction
            Case "POS_NEED_SIGNIN", "POS_SIGN_ERROR"
                If _Signed = False Then
                    _SignInAction = Status.Revoke
                    Return Status.SignIn
                End If
                Logger.WriteTrace(LOGNAME, "Received sign error. but already signed in this time.")
                RaiseMineRelError(ERR_SIGNIN, "サインイン後に再度サインイン要求がありました", printrefund:=True)
                Return Status.FatalError
            Case "SYSTEMERROR"
                ' The counter is tested before it is increased. With a limit of 3, counter values
                ' 0, 1 and 2 each retry after 3 seconds, giving four attempts, and the error is
                ' raised at 3. DPAY allows three attempts.
                Dim RetryCount As Integer = If(MineRelAPI.TradeType = "DPAY", 2, 3)
                If _RetryCounter < RetryCount Then
                    _RetryCounter += 1
                    Thread.Sleep(3000)
                    Return Status.Revoke
                End If
                RaiseMineRelError(ERR_REVOKE_SYSTEM, MineRelAPI.ErrorMessage(Result), printrefund:=True)
                Return Status.FatalError
            Case "ERR_TIMEOUT"
                RaiseMineRelError(ERR_TIMEOUT, "処理が時間切れになりました", printrefund:=True)
                Return Status.FatalError
            Case Else
                RaiseMineRelError(ERR_REVOKE_GENERIC, MineRelAPI.ErrorMessage(Result), printrefund:=True)
                Return Status.FatalError
        End Select
    End Function

    ''' <summary>
    ''' Finds the method whose table string equals MineRelAPI.TradeType as read after the payment,
    ''' and sets it as CurrentPaymentMethod. FirstOrDefault yields 0 when nothing matches, which the
    ''' test below treats as not found. "GINKOPAY" is accepted as YuchoPay. Any other unmapped
    ''' string raises an error with a refund notice, and SalesCompleted is not raised.
    ''' </summary>
    Private Sub OnCompleted()
        Logger.WriteTrace(LOGNAME, "Completed")
        Dim mypm As PaymentMethod = (From k As PaymentMethod In _PaymentMethodTable.Keys
            Where _PaymentMethodTable(k) = MineRelAPI.TradeType).FirstOrDefault()
        If mypm <> 0 Then
            CurrentPaymentMethod = mypm
        Else
            If MineRelAPI.TradeType = "GINKOPAY" Then
                CurrentPaymentMethod = PaymentMethod.YuchoPay
            Else
                RaiseMineRelError(ERR_PTYPE, "未登録の種別で決済されました", printrefund:=True)
                Return
            End If
        End If
        RaiseSalesCompleted(Me, New SalesResultEventArgs With {.Succeeded = True})
    End Sub

    ''' <summary>
    ''' Builds and raises the error event. IsFatal is True unless notenough or scanagain is set;
    ''' e.g. a bad code with scanagain True gives IsFatal False and PinRetryRequied True.
    ''' </summary>
    Private Sub RaiseMineRelError(code As String, detail As String, Optional scanagain As Boolean = False, Optional notenough As Boolean = False, Optional printrefund As Boolean = False, Optional retryreason As String = Nothing, Optional allowretry As Boolean = False)
        Dim ea As New ErrorEventArgs
        ea.Code = ErrorCodeManager.GetCreditTerminalCode(code)
        ea.DetailedInfo = detail
        ea.IsFatal = (notenough Or scanagain) = False
        ea.NotEnoughFunds = notenough
        ea.PinRetryRequied = scanagain
        ea.RetryReason = retryreason
        ea.AllowRetry = allowretry
        ' The printable notice lists enterprise code, shop code, trade number and amount with
        ' thousands separators, e.g. 1100 prints as "1,100", for checking the payment outcome
        ' later.
        If printrefund Then
            ea.PrintingErrorMessage =
                "※決済成否の確認が必要です※" & vbNewLine &
                "------------------------------" & vbNewLine &
                "企業コード：" & MineRelAPI.EntCode & vbNewLine &
                "店舗コード：" & MineRelAPI.ShopCode & vbNewLine &
                "取引番号：" & MineRelAPI.TradeNo & vbNewLine &
                "支払金額：" & MineRelAPI.Amount.ToString("#,0") & vbNewLine &
                "------------------------------"
        End If
        RaiseError(Me, ea)
    End Sub
End Class
