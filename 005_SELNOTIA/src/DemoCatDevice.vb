' Simulates a payment card terminal for the CatDevice base class without any hardware: each
' operation succeeds at once and answers by raising the base class's events. InitLibrary must run
' first to build the supported payment methods from the comma-separated CATParams setting, keeping
' only methods whose service has an entry in _ServicesTable. SendSales, ReadValue and ReportSales
' each clear the previous print data and result codes. SendSales then fills the print data from an
' optional TestCreditPrintData.json file in the application folder, and most receipt properties
' read their values from it through GetPrintValue. A one-second DispatcherTimer drives the
' card-removal countdown that EjectCard starts.
Imports System.Windows.Threading
Imports System.Web.Script.Serialization

Public Class DemoCatDevice
    Inherits CatDevice

    ''' <summary>
    ''' Resolves the service of CurrentPaymentMethod on every read, so it follows any change of
    ''' payment method between calls; the receipt properties below branch on it.
    ''' </summary>
    Private ReadOnly Property Service As PaymentService
        Get
            Return PaymentMethodUtil.GetService(CurrentPaymentMethod)
        End Get

    End Property

    ''' <summary>
    ''' Gives the display name for the current service, or Nothing when _ServicesTable has no entry
    ''' for it.
    ''' </summary>
    Private ReadOnly Property ServiceName As String
        Get
            Dim ret As String
            Dim key = PaymentMethodUtil.GetService(CurrentPaymentMethod)
            If _ServicesTable.ContainsKey(key) Then ret = _ServicesTable(key) Else ret = Nothing
            Return ret
        End Get

    End Property

    ''' <summary>
    ''' Maps each service to its display name; InitLibrary also uses its keys as the set of services
    ''' this device accepts, so a service left out here can never be selected.
    ''' </summary>
    Private ReadOnly _ServicesTable As New Dictionary(Of PaymentService, String) From
            {
                {PaymentService.CreditCard, "Credit"},
                {PaymentService.DebitCard, "J-Debit"},
                {PaymentService.UnionPay, "UnionPay"},
                {PaymentService.Suica, "Suica"},
                {PaymentService.ID, "iD"},
                {PaymentService.QuicPay, "QUICPay"},
                {PaymentService.Edy, "Edy"},
                {PaymentService.Waon, "WAON"},
                {PaymentService.Nanaco, "nanaco"},
                {PaymentService.Emvcl, "EMVCL"}
            }

    ''' <summary>
    ''' Status codes in the OPOS numbering; OposErrorMessage turns them into operator messages and
    ''' IsProcessingIncomplete checks for OPOS_E_EXTENDED.
    ''' </summary>
    Private Const OPOS_FOREVER As Integer = -1

    Private Const OPOS_SUCCESS As Integer = 0
    Private Const OPOS_E_NOSERVICE As Integer = 104
    Private Const OPOS_E_ILLEGAL As Integer = 106
    Private Const OPOS_E_FAILURE As Integer = 111
    Private Const OPOS_E_TIMEOUT As Integer = 112
    Private Const OPOS_E_BUSY As Integer = 113
    Private Const OPOS_E_EXTENDED As Integer = 114

    ''' <summary>
    ''' Extended result codes; IsProcessingIncomplete matches _resultCodeExtended against the
    ''' IncompleteP entries and IsSettlementIncomplete against the IncompleteS entry.
    ''' </summary>
    Private Const Suica_Fusoku As Integer = 4301
    Private Const Edy_Fusoku As Integer = 67485355
    Private Const Edy_Fusoku2 As Integer = 67485450
    Private Const WAON_Fusoku As Integer = 68485350
    Private Const nanaco_Fusoku As Integer = 69485054
    Private Const nanaco_Fusoku2 As Integer = 69485453
    Private Const QUICPay_Timeout As Integer = 66485153
    Private Const iD_Timeout As Integer = 65485157
    Private Const Suica_Timeout As Integer = 4034
    Private Const Edy_Timeout As Integer = 67485148
    Private Const WAON_Timeout As Integer = 68485556
    Private Const nanaco_Timeout As Integer = 69485055
    Private Const QUICPay_Invalid As Integer = 66485257
    Private Const iD_Invalid As Integer = 65485355
    Private Const Suica_Invalid As Integer = 4028
    Private Const Edy_Invalid As Integer = 67485250
    Private Const WAON_Invalid As Integer = 68494857
    Private Const nanaco_Invalid As Integer = 69485251
    Private Const iD_IncompleteP As Integer = 65485553
    Private Const Suica_IncompleteP As Integer = 4010
    Private Const Edy_IncompleteP As Integer = 67485351
    Private Const WAON_IncompleteP As Integer = 68495048
    Private Const nanaco_IncompleteP As Integer = 69485255
    Private Const Suica_IncompleteS As Integer = 4011

    ''' <summary>
    ''' Number of one-second timer ticks after EjectCard before the card is reported removed.
    ''' </summary>
    Private Const TIMEOUT_THRESHOLD As Integer = 5
    Private Const LOGNAME As String = "DemoCatDevice"

    ''' <summary>
    ''' Both start at -1 until InitMachine sets them to OPOS_SUCCESS.
    ''' </summary>
    Private OpenResult As Integer = -1
    Private ClaimDeviceResult As Integer = -1
    ''' <summary>
    ''' Empty until InitLibrary runs, so GetSupportedPaymentMethods returns no methods before that.
    ''' </summary>
    Private _Types As PaymentMethod() = {}

    ''' <summary>
    ''' A DispatcherTimer raises Tick on the dispatcher of the thread that creates it, so the device
    ''' should be built on the UI thread. The handler is attached after Start, which is harmless
    ''' because the first tick only comes after one interval.
    ''' </summary>
    Public Sub New()
        _Timer = New DispatcherTimer
        _Timer.Interval = New TimeSpan(0, 0, 1)
        _Timer.Start()
        AddHandler _Timer.Tick, AddressOf TimerTick
    End Sub

    ''' <summary>
    ''' No UI control is supplied for this device.
    ''' </summary>
    Public Overrides Function GetControl() As Windows.Forms.Control
        Return Nothing
    End Function

    ''' <summary>
    ''' AuthorizeMode holds a Mode value and picks the branch taken in SendSales. SlipNumber,
    ''' TransactionDateTime and TerminalID are formatted into the refund request data.
    ''' </summary>
    Private AuthorizeMode As Integer
    Private SlipNumber As Integer = 0
    Private TransactionDateTime As Date
    Private TerminalID As String = ""
    Private _TaxRequired As Boolean

    Private Enum [Mode]
        StartService = 0
        Sales = 1
        Void = 2
        Refund = 3
        AccessDailyLog = 4
        ReadValue = 5
    End Enum

    ''' <summary>
    ''' Holds the deserialized test receipt JSON object; it is Nothing after a reset or when the
    ''' file is absent or unreadable, and GetPrintValue then yields empty strings.
    ''' </summary>
    Private _PrintData As Dictionary(Of String, Object)

    ''' <summary>
    ''' Reports the card as present from the start, then rebuilds _Types from the setting.
    ''' </summary>
    Public Overrides Sub InitLibrary()
        CardExist = True
        Dim Types As New List(Of PaymentMethod)
        ' Empty entries are dropped, so "CreditCard,,Suica" yields two names.
        For Each key In My.Settings.CATParams.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                ' Enum.Parse matches names case-insensitively here and throws ArgumentException
                ' for an unknown name, which the Catch logs before moving on to the next entry.
                Dim M = CType([Enum].Parse(GetType(PaymentMethod), key, True), PaymentMethod)
                Dim Service As PaymentService = PaymentMethodUtil.GetService(M)
                If _ServicesTable.ContainsKey(Service) Then
                    Types.Add(M)
                Else
                    Logger.WriteTrace(LOGNAME, "Unsupported payment method: {0}", key)
                End If
            Catch ex As ArgumentException
                Logger.WriteTrace(LOGNAME, "Invalid type name: {0}", key)
            End Try
        Next
        ' Guarantees at least one method. For example, a setting such as "Foo" gives only a logged
        ' error, and the list falls back to CreditCard alone.
        If Types.Count = 0 Then Types.Add(PaymentMethod.CreditCard)
        _Types = Types.ToArray()
    End Sub

    ''' <summary>
    ''' クレジット初期化処理
    ''' </summary>
    Public Overrides Sub InitMachine()
        ' Both results are set to success directly, so the normal path always sets StartService
        ' and raises Initialized. Any exception is logged and reported as a fatal error with the
        ' "INIT" terminal code.
        Try
            OpenResult = OPOS_SUCCESS
            If OpenResult = OPOS_SUCCESS Then
                ClaimDeviceResult = OPOS_SUCCESS
                If Not ClaimDeviceResult = OPOS_SUCCESS Then Throw New Exception("ClaimDevice Res:" & OposErrorMessage(ClaimDeviceResult, 0))

                AuthorizeMode = [Mode].StartService
                RaiseInitialized(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, ex.Message)
            RaiseError(Me, New ErrorEventArgs With {
                       .Code = ErrorCodeManager.GetCreditTerminalCode("INIT"),
                       .IsFatal = True
                       })
        End Try
    End Sub

    ''' <summary>
    ''' クレジット終了処理
    ''' </summary>
    Public Overrides Sub TerminateLibrary()
        Dim res As Long
        res = OpenResult
        If ClaimDeviceResult = OPOS_SUCCESS Then res = OPOS_SUCCESS

        If res = OPOS_SUCCESS Then
            res = OPOS_SUCCESS
        End If

    End Sub

    ''' <summary>
    ''' 決済開始処理
    ''' </summary>
    ''' <param name="price"></param>
    ''' <param name="tax"></param>
    Public Overrides Sub SendSales(price As Integer, tax As Integer)
        Dim Res As Integer
        ' Clears the previous transaction's print data and result codes, so properties read
        ' afterwards show only this sale's values.
        _PrintData = Nothing
        _resultCode = 0
        _resultCodeExtended = 0
        Dim Amount As Integer
        ' When _TaxRequired is False, price 1000 and tax 100 give a charge of 1100. When it is
        ' True, only the price of 1000 is charged. ChargeAmount and SignRequired read the stored
        ' _Amount.
        If _TaxRequired Then Amount = price Else Amount = price + tax
        _Amount = Amount

        AuthorizeMode = [Mode].Sales
        ' When the test file exists, its JSON object becomes the receipt data. A read error, or
        ' JSON that is not an object and so cannot be assigned to the dictionary, is logged and
        ' leaves _PrintData as Nothing. The reader is closed in Finally on both paths.
        If IO.File.Exists(IO.Path.Combine(Util.AppPath, "TestCreditPrintData.json")) Then
            Dim serializer As New JavaScriptSerializer
            Dim Sr As New IO.StreamReader(IO.Path.Combine(Util.AppPath, "TestCreditPrintData.json"))
            Try
                Dim jsonstring = Sr.ReadToEnd
                _PrintData = serializer.DeserializeObject(jsonstring)
            Catch ex As Exception
                Logger.WriteTrace(LOGNAME, "TestCreditPrintData Read :{0}", ex.Message)
            Finally
                Sr.Close()
            End Try
        End If

        ' The three card services in the first Case build card-style request data. Every other
        ' service takes the second branch, and every branch ends with Res set to success.
        Select Case Service
            Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay
                Select Case AuthorizeMode
                    Case [Mode].Sales
                        Dim serializer As New JavaScriptSerializer
                        Dim DD As New Dictionary(Of String, Object)
                        ' D4 zero-pads the item code to four digits, so 7 becomes "0007".
                        DD.Add("ProductCode", My.Settings.CreditItemCode.ToString("D4"))
                        DD.Add("PayWayDiv", "0")
                        Res = OPOS_SUCCESS

                    Case [Mode].Void
                        Res = OPOS_SUCCESS

                    Case [Mode].Refund
                        Dim serializer As New JavaScriptSerializer
                        Dim DD As New Dictionary(Of String, Object)
                        DD.Add("Type", "ManualRefund")
                        ' The date is written as two-digit year/month/day with a 24-hour time, and
                        ' the slip number is padded to five digits, so 42 becomes "00042".
                        DD.Add("date", TransactionDateTime.ToString("yy/MM/dd HH:mm:ss"))
                        DD.Add("SlipNumber", SlipNumber.ToString("D5"))
                        DD.Add("TerminalID", TerminalID)
                        Res = OPOS_SUCCESS
                End Select
            Case Else
                Select Case AuthorizeMode
                    Case [Mode].Sales
                        Res = OPOS_SUCCESS
                    Case [Mode].Void
                        Res = OPOS_SUCCESS
                    Case [Mode].Refund
                        Res = OPOS_SUCCESS
                End Select
        End Select

        ' A non-success Res is logged with its text from OposErrorMessage and raised as a fatal
        ' error whose terminal code is looked up from Res as a string.
        If Not Res = OPOS_SUCCESS Then
            Logger.WriteTrace(LOGNAME, "Sales Res:" & OposErrorMessage(Res, 0))
            RaiseError(Me, New ErrorEventArgs With {
                       .Code = ErrorCodeManager.GetCreditTerminalCode(Res.ToString),
                       .IsFatal = True
                       })
        End If
    End Sub
    ''' <summary>
    ''' ICカード残額処理
    ''' </summary>
    Public Overrides Sub ReadValue()
        ' Resets the same state as SendSales but loads no print data, so balance properties read
        ' empty afterwards.
        Dim Res As Integer
        _PrintData = Nothing
        _resultCode = 0
        _resultCodeExtended = 0

        AuthorizeMode = [Mode].ReadValue
        Res = 0
        If Not Res = OPOS_SUCCESS Then
            Logger.WriteTrace(LOGNAME, "ReadValue Res:" & OposErrorMessage(Res, 0))
            RaiseError(Me, New ErrorEventArgs With {
                       .Code = ErrorCodeManager.GetCreditTerminalCode(Res.ToString),
                       .IsFatal = True
                       })
        End If
    End Sub

    ''' <summary>
    ''' 取消処理を行う
    ''' </summary>
    Public Overrides Sub AbortSales()
        ' Completes the cancel at once. IsCredit is True only for the CreditCard service, not for
        ' debit or any other service.
        RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = Service = PaymentService.CreditCard})

    End Sub

    ''' <summary>
    ''' Simulates a card being inserted immediately after the reader is enabled.
    ''' </summary>
    Public Overrides Sub EnableCard()
        RaiseCardEnabled(Me, EventArgs.Empty)
        RaiseCardSet(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub DisableCard()
        RaiseCardDisabled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The simulated card never asks for a PIN.
    ''' </summary>
    Public Overrides Sub CheckCard()
        RaiseCardInfo(Me, New CardInfoEventArgs With {.PinRequired = False})
    End Sub

    ''' <summary>
    ''' Behaves exactly like AbortSales.
    ''' </summary>
    Public Overrides Sub AutoCancelSales()
        RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = Service = PaymentService.CreditCard})

    End Sub
    ''' <summary>
    ''' Reports the eject, then starts the countdown that raises CardRemoved about five seconds
    ''' later.
    ''' </summary>
    Public Overrides Sub EjectCard()
        RaiseCardEject(Me, EventArgs.Empty)
        StartTimeout()
    End Sub

    ''' <summary>
    ''' -1 means no countdown is running; 0 or more is the number of ticks counted since EjectCard.
    ''' </summary>
    Private _TimeoutCount As Integer = -1
    Private _Timer As DispatcherTimer

    ''' <summary>
    ''' Starting again during a countdown restarts it from zero.
    ''' </summary>
    Private Sub StartTimeout()
        _TimeoutCount = 0
    End Sub

    Private Sub StopTimeout()
        _TimeoutCount = -1
    End Sub

    ''' <summary>
    ''' Called once per timer tick. From 0, the fifth tick raises the count to 5, reaches
    ''' TIMEOUT_THRESHOLD, disarms the countdown and returns True; while disarmed it always returns
    ''' False.
    ''' </summary>
    Private Function CheckTimeout() As Boolean
        If _TimeoutCount >= 0 Then
            _TimeoutCount += 1
            If _TimeoutCount >= TIMEOUT_THRESHOLD Then
                _TimeoutCount = -1
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs every second; CardRemoved is raised once per EjectCard countdown.
    ''' </summary>
    Private Sub TimerTick(sender As Object, e As EventArgs)

        If CheckTimeout() Then
            StopTimeout()
            RaiseCardRemoved(Me, EventArgs.Empty)
        End If

    End Sub

    ''' <summary>
    ''' The PIN pad methods do nothing because CheckCard never requires a PIN.
    ''' </summary>
    Public Overrides Sub AbortPinInput()
        'Do Nothing
    End Sub

    ''' <summary>
    ''' Set by SendSales to the charged amount.
    ''' </summary>
    Private _Amount As Integer
    ''' <summary>
    ''' テンキーを有効にする
    ''' </summary>
    Public Overrides Sub EnablePinPad()
        'Do Nothing
    End Sub

    ''' <summary>
    ''' テンキーを無効にする
    ''' </summary>
    Public Overrides Sub DisablePinPad()
        'Do Nothing
    End Sub

    ''' <summary>
    ''' This property and the ones down to ProductDiv return fixed sample values, whatever the
    ''' transaction.
    ''' </summary>
    Public Overrides ReadOnly Property AuthNo As String
        Get
            Return "00000"
        End Get
    End Property

    Public Overrides ReadOnly Property ChargeAmount As Integer
        Get
            Return _Amount
        End Get
    End Property

    Public Overrides ReadOnly Property CompanyName As String
        Get
            Return "AAAA"
        End Get
    End Property

    Public Overrides ReadOnly Property Expiration As String
        Get
            Return "0000"
        End Get
    End Property

    Public Overrides ReadOnly Property MemberCode As String
        Get
            Return "0123456789012"
        End Get
    End Property

    Public Overrides ReadOnly Property SequenceNo As String
        Get
            Return "0123456789"
        End Get
    End Property

    Public Overrides ReadOnly Property SlipNo As String
        Get
            Return "9999999"
        End Get
    End Property

    Public Overrides ReadOnly Property TerminalNo As String
        Get
            Return "0123456"
        End Get
    End Property

    Public Overrides ReadOnly Property TransactionType As String
        Get
            Return "売上"
        End Get
    End Property

    ''' <summary>
    ''' Date.MinValue stands for no transaction date.
    ''' </summary>
    Public Overrides ReadOnly Property TrnDate As Date
        Get
            Return Date.MinValue
        End Get

    End Property

    Public Overrides ReadOnly Property KID As String
        Get
            Return "000"
        End Get
    End Property

    Public Overrides ReadOnly Property ProductDiv As String
        Get
            Return "0000"
        End Get
    End Property

    ''' <summary>
    ''' This property and the three Inform properties read different JSON keys for the three card
    ''' services than for the other services; a missing key yields an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property MerchantName As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay
                    Return GetPrintValue("MERCHANT_NAME")
                Case Else
                    Return GetPrintValue("slipPrintStoreName")
            End Select
        End Get

    End Property

    Public Overrides ReadOnly Property MerchantTelNo As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay
                    Return GetPrintValue("MERCHANT_TELNO")
                Case Else
                    Return GetPrintValue("slipPrintStoreTelno")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Inform1 As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay
                    Return GetPrintValue("INFORM1")
                Case Else
                    Return GetPrintValue("trafficMerchantUseColumn1Line")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Inform2 As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay
                    Return GetPrintValue("INFORM2")
                Case Else
                    Return GetPrintValue("trafficMerchantUseColumn2Line")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Inform3 As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay
                    Return GetPrintValue("INFORM3")
                Case Else
                    Return GetPrintValue("trafficMerchantUseColumn3Line")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property CardSeqNo As String
        Get
            Return GetPrintValue("CARD_SEQ_NO")
        End Get
    End Property

    Public Overrides ReadOnly Property ATC As String
        Get
            Return GetPrintValue("ATC")
        End Get
    End Property

    Public Overrides ReadOnly Property AID As String
        Get
            Return GetPrintValue("AID")
        End Get
    End Property

    Public Overrides ReadOnly Property ApplicationLabel As String
        Get
            Return GetPrintValue("APPLICATION_LABEL")
        End Get
    End Property

    Public Overrides ReadOnly Property ARC As String
        Get
            Return GetPrintValue("ARC")
        End Get
    End Property

    Public Overrides ReadOnly Property Receipt As String
        Get
            Return GetPrintValue("RECEIPT")
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return GetPrintValue("TITLE")
        End Get
    End Property

    ''' <summary>
    ''' Only two services have a transaction-number key; every other service returns an empty string
    ''' without reading the print data.
    ''' </summary>
    Public Overrides ReadOnly Property TransactionNo As String
        Get
            Select Case Service
                Case PaymentService.Edy
                    Return GetPrintValue("edyTransactionNo")
                Case PaymentService.Nanaco
                    Return GetPrintValue("cardTransactionNo")
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Sid As String
        Get
            Return GetPrintValue("sid")
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueId As String
        Get
            Return GetPrintValue("uniqueId")
        End Get
    End Property

    ''' <summary>
    ''' The balance key depends on the service, with "afterBalance" as the default.
    ''' </summary>
    Public Overrides ReadOnly Property AfterBalance As String
        Get
            Select Case Service
                Case PaymentService.Suica
                    Return GetPrintValue("rem")
                Case PaymentService.Waon
                    Return GetPrintValue("balance")
                Case Else
                    Return GetPrintValue("afterBalance")
            End Select

        End Get

    End Property

    Public Overrides ReadOnly Property BeforeBalance As String
        Get
            Select Case Service
                Case PaymentService.Suica
                    Return GetPrintValue("bRem")
                Case Else
                    Return GetPrintValue("beforeBalance")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property TotalPoint As String
        Get
            Return GetPrintValue("totalPoint")
        End Get
    End Property

    Public Overrides ReadOnly Property errorCode As String
        Get
            Return GetPrintValue("errorCode")
        End Get
    End Property

    Public Overrides ReadOnly Property errorMsg As String
        Get
            ' Turns the literal four-character sequence backslash-r-backslash-n in the JSON text
            ' into a real line break.
            Return GetPrintValue("errorMsg").Replace("\r\n", vbCrLf)
        End Get
    End Property

    ''' <summary>
    ''' Reset to 0 at the start of each operation and not set anywhere else in this class.
    ''' </summary>
    Private _resultCode As Integer

    Public Overrides ReadOnly Property resultCode As Integer
        Get
            Return _resultCode
        End Get
    End Property

    Private _resultCodeExtended As Integer

    Public Overrides ReadOnly Property resultCodeExtended As Integer
        Get
            Return _resultCodeExtended
        End Get
    End Property

    ''' <summary>
    ''' True only when the result is OPOS_E_EXTENDED and the extended code is one of the five
    ''' IncompleteP constants.
    ''' </summary>
    Public Overrides ReadOnly Property IsProcessingIncomplete As Boolean
        Get
            Return (_resultCode = OPOS_E_EXTENDED) AndAlso ({Suica_IncompleteP, iD_IncompleteP, _
                                                             Edy_IncompleteP, WAON_IncompleteP, _
                                                             nanaco_IncompleteP}.Contains(_resultCodeExtended))
        End Get
    End Property

    ''' <summary>
    ''' True only for OPOS_E_EXTENDED together with the single IncompleteS code.
    ''' </summary>
    Public Overrides ReadOnly Property IsSettlementIncomplete As Boolean
        Get
            Return (_resultCode = OPOS_E_EXTENDED) AndAlso (_resultCodeExtended = Suica_IncompleteS)
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty array when there is no print data, no FAILURE_INFO entry, or the entry
    ''' is not an array.
    ''' </summary>
    Public Overrides ReadOnly Property FAILURE_INFO As String()
        Get
            Dim result() As String = {}
            Try
                ' A JSON array is deserialized as Object(), and each element becomes a string. A
                ' null element becomes an empty string.
                result = Array.ConvertAll(CType(_PrintData("FAILURE_INFO"), Object()), Function(o) Convert.ToString(o))
            Catch ex As Exception
                'Not found => None
            End Try
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Uses the payment method, not the service, so other methods in the CreditCard service never
    ''' need a signature. For example, 30000 needs none and 30001 does.
    ''' </summary>
    Public Overrides ReadOnly Property SignRequired As Boolean
        Get
            Return (CurrentPaymentMethod = PaymentMethod.CreditCard) AndAlso (_Amount > 30000)
        End Get
    End Property

    ''' <summary>
    ''' Any failure gives an empty string: no print data (Nothing), a missing key, or a null value.
    ''' </summary>
    Private Function GetPrintValue(key As String) As String
        Dim ret As String = ""
        Try
            ret = _PrintData(key).ToString
        Catch ex As Exception
            'Not found => None
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Reports that the device supports the closing (collection) process handled by ReportSales.
    ''' </summary>
    Public Overrides ReadOnly Property IsSupportCollect As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' 締め（集計・決算）処理
    ''' </summary>
    ''' <param name="reporttype"></param>
    Public Overrides Sub ReportSales(reporttype As Integer)
        ' Clears the previous results the same way as SendSales, then switches to daily-log mode.
        _PrintData = Nothing
        _resultCode = 0
        _resultCodeExtended = 0

        Dim serializer As New JavaScriptSerializer
        Dim DD As New Dictionary(Of String, Object)
        DD.Add("Type", "1")
        DD.Add("DailyLogFilePath", Util.AppPath & "DailyLog.json")

        AuthorizeMode = [Mode].AccessDailyLog
    End Sub


    ''' <summary>
    ''' Builds an operator message followed by the error code. For OPOS_E_EXTENDED, CodeExtended is
    ''' first turned into the text that the Select below matches.
    ''' </summary>
    Private Function OposErrorMessage(Code As Integer, CodeExtended As Integer) As String
        Dim Msg As String = ""
        Select Case Code
            Case OPOS_E_NOSERVICE
                Msg = String.Format("対応するサービスが存在しません,エラーコード({0})", Code)
            Case OPOS_E_ILLEGAL
                Msg = String.Format("不正な処理を実行しました,エラーコード({0})", Code)
            Case OPOS_E_FAILURE
                Msg = String.Format("電源および接続ケーブルを確認して下さい,エラーコード({0})", Code)
            Case OPOS_E_TIMEOUT
                Msg = String.Format("処理がタイムアウトしました,エラーコード({0})", Code)
            Case OPOS_E_BUSY
                Msg = String.Format("他のスレッドが処理中です,エラーコード({0})", Code)
            Case OPOS_E_EXTENDED
                Dim ExtStr As String = ""
                ' Codes up to 140000 are matched as plain decimal text, so 2098 becomes "2098".
                ' Larger codes are read two digits at a time, and each pair becomes the character
                ' with that code, so 656667 becomes "ABC".
                If CodeExtended <= 140000 Then
                    ExtStr = CodeExtended.ToString
                Else
                    For i As Integer = 0 To CodeExtended.ToString.Length - 1 Step 2
                        ExtStr &= Chr(CodeExtended.ToString.Substring(i, 2))
                    Next
                End If

                ' For example, Code 114 with extended code 2098 gives the card-removed message
                ' followed by ",エラーコード(114-2098)". Unlisted codes fall through to the advice to
                ' check the terminal's printed receipt.
                Select Case ExtStr
                    Case "9", "4031", "A024", "B021", "C007", "D020", "E011"
                        Msg = "センターとの通信エラーが発生しました"
                    Case "266", "267", "A052"
                        Msg = "暗証番号が入力されませんでした"
                    Case "2098"
                        Msg = "カードが抜かれました"
                    Case "2132"
                        Msg = "該当伝票がありません"
                    Case "4034", "A039", "B035", "C030", "D078", "E027"
                        Msg = "ＩＣカードがタッチされませんでした"
                    Case "4037", "A023", "B020", "C006", "D019", "E010"
                        Msg = "ＩＣカードリーダの接続を確認して下さい"
                    Case "A048", "B025", "B033", "D022", "D023", "D024", "D025", "D076", "E018"
                        Msg = "このカードはご利用できません"
                    Case "D052", "E026"
                        Msg = "残高がありませんでした"
                    Case "A068", "B061", "D068"
                        Msg = "カードが有効期限切れになっています"
                    Case "4010", "D120", "E047"
                        Msg = "決済処理が未完了の可能性があります（残高を確認して下さい）"
                    Case "A075"
                        Msg = "決済処理が未完了の可能性があります（ﾍﾙﾌﾟﾃﾞｽｸに確認して下さい）"
                    Case "B051"
                        Msg = "カードに書き込みできませんでした"
                    Case "102000", "B030"
                        Msg = "売上上限金額を超過しています"
                    Case "130000"
                        Msg = "POS連動解除中（端末を確認して下さい）"
                    Case "140000"
                        Msg = "端末の操作がされませんでした"
                    Case Else
                        Msg = "端末から印字されたﾚｼｰﾄを確認して下さい"
                End Select
                Msg &= String.Format(",エラーコード({0}-{1})", Code, ExtStr)
            ' Any other code, including OPOS_SUCCESS, gives the unknown-error text with the code.
            Case Else
                Msg = String.Format("不明なエラーです,エラーコード({0})", Code)
        End Select
        Return Msg
    End Function

    ''' <summary>
    ''' Maps a three-character host result code to its message and always appends the code, so "G42"
    ''' gives the PIN error text followed by ",センターエラーコード(G42)".
    ''' </summary>
    Private Function CenterErrorMessage(CenterResultCode As String) As String
        Dim CenterErrMsg As String
        Select Case CenterResultCode
            Case "C01"
                CenterErrMsg = "被仕向会社コードエラー"
            Case "C03"
                CenterErrMsg = "最大電文長エラー"
            Case "C12"
                CenterErrMsg = "被仕向センタービジー"
            Case "C13"
                CenterErrMsg = "被仕向センター障害中"
            Case "C14"
                CenterErrMsg = "被仕向センター個別終了"
            Case "C15"
                CenterErrMsg = "CAFISセンター終了"
            Case "C17"
                CenterErrMsg = "接続手順で許容されているエンコード種別を設定していない"
            Case "C20"
                CenterErrMsg = "BINが未登録のカード／未登録のアクワイヤラ取引が行われた"
            Case "C22"
                CenterErrMsg = "追加データ部表示／任意データ部種別／追加データ部誤り"
            Case "C26"
                CenterErrMsg = "規定された値以外が設定されていた"
            Case "C33"
                CenterErrMsg = "CAFISセンター輻輳"
            Case "C34"
                CenterErrMsg = "加盟店ショッピング業務のフォーマットが正しくない"
            Case "C35"
                CenterErrMsg = "元取引に対するアドバイス電文処理が正常に完了している"
            Case "C50"
                CenterErrMsg = "タイムアウト"
            Case "C51"
                CenterErrMsg = "経路重複"
            Case "C53"
                CenterErrMsg = "被仕向会社コードエラー"
            Case "C54"
                CenterErrMsg = "電文種別エラー"
            Case "C55"
                CenterErrMsg = "経路範囲外"
            Case "C56"
                CenterErrMsg = "電文対応エラー"
            Case "C57"
                CenterErrMsg = "当該会社サービス無し"
            Case "C58"
                CenterErrMsg = "NUMERICチェックエラー"
            Case "C60"
                CenterErrMsg = "受信不可状態で受信電文"
            Case "G06"
                CenterErrMsg = "銀行口座の残高が不足している"
            Case "G12"
                CenterErrMsg = "カード使用不可"
            Case "G30"
                CenterErrMsg = "取引判定保留（有人判定）"
            Case "G42"
                CenterErrMsg = "暗証番号エラー"
            Case "G44"
                CenterErrMsg = "カード確認番号エラー"
            Case "G45"
                CenterErrMsg = "カード確認番号エラー"
            Case "G46"
                CenterErrMsg = "JIS2面情報エラー"
            Case "G54"
                CenterErrMsg = "1日利用回数金額オーバー"
            Case "G55"
                CenterErrMsg = "1日利用限度額オーバー"
            Case "T03"
                CenterErrMsg = "クレジット(IC)でオンラインで許可となったが2ndGACで拒否となった"
            Case Else
                CenterErrMsg = "端末から印字されたレシートを確認して下さい"
        End Select
        CenterErrMsg &= String.Format(",センターエラーコード({0})", CenterResultCode)
        Return CenterErrMsg
    End Function

    ''' <summary>
    ''' Returns the array built by InitLibrary, which holds at least one method once InitLibrary has
    ''' run.
    ''' </summary>
    Public Overrides Function GetSupportedPaymentMethods() As PaymentMethod()
        Return _Types

    End Function

    ''' <summary>
    ''' Always returns False, whatever the code.
    ''' </summary>
    Public Overrides Function GetContactHelpDesc(code As Integer) As Boolean
        Return False
    End Function

End Class
