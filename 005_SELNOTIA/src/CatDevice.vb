' Defines the abstract base for a payment-terminal device. Subclasses supply the library and
' machine lifecycle, the card and PIN pad operations, sales submission, and the fields of the last
' transaction. Operations return nothing, so subclasses report results by calling the protected
' Raise helpers, which raise the public events. ResetRequired starts True; RaiseInitialized clears
' it and a fatal RaiseError sets it again, so it tracks whether the device must be initialized
' again. GetCreditTransaction copies the transaction properties into a CreditTransactionData for
' printing, and returns Nothing when no transaction date has been set.
Imports System.ComponentModel
Imports Microsoft.VisualBasic.CompilerServices

Public MustInherit Class CatDevice
    Public MustOverride Function GetControl() As Control
    ''' <summary>
    ''' The base class has no initialization logic of its own. It learns that initialization
    ''' finished only when a subclass calls RaiseInitialized.
    ''' </summary>
    Public MustOverride Sub InitLibrary()
    Public MustOverride Sub TerminateLibrary()
    Public MustOverride Sub InitMachine()
    Public MustOverride Sub EnableCard()
    Public MustOverride Sub DisableCard()
    Public MustOverride Sub EjectCard()
    Public MustOverride Sub CheckCard()
    ''' <summary>
    ''' Price and tax are passed as separate integers. The method returns nothing, so callers see
    ''' the outcome only through events raised by the protected helpers, such as SalesCompleted,
    ''' CancelCompleted or ExecutionError.
    ''' </summary>
    Public MustOverride Sub SendSales(ByVal price As Integer, ByVal tax As Integer)
    Public MustOverride Sub ReadValue()
    Public MustOverride Sub AbortSales()
    Public MustOverride Sub AutoCancelSales()
    Public MustOverride Sub AbortPinInput()
    Public MustOverride Sub EnablePinPad()
    Public MustOverride Sub DisablePinPad()

    ''' <summary>
    ''' These abstract values are read by GetCreditTransaction. TrnDate decides whether it returns
    ''' anything at all: the default Date value makes it return Nothing.
    ''' </summary>
    Public MustOverride ReadOnly Property SequenceNo As String
    Public MustOverride ReadOnly Property TrnDate As Date
    Public MustOverride ReadOnly Property TerminalNo As String
    Public MustOverride ReadOnly Property TransactionType As String
    Public MustOverride ReadOnly Property SlipNo As String
    Public MustOverride ReadOnly Property ChargeAmount As Integer
    Public MustOverride ReadOnly Property CompanyName As String
    Public MustOverride ReadOnly Property MemberCode As String
    Public MustOverride ReadOnly Property Expiration As String
    Public MustOverride ReadOnly Property AuthNo As String
    Public MustOverride ReadOnly Property KID As String
    Public MustOverride ReadOnly Property ProductDiv As String

    ''' <summary>
    ''' In Visual Basic only the declaring class can raise these events. Subclasses must therefore
    ''' go through the protected Raise helpers below rather than use RaiseEvent on these events
    ''' directly.
    ''' </summary>
    Public Event Initialized(sender As Object, e As EventArgs)
    Public Event CardEnabled(sender As Object, e As EventArgs)
    Public Event CardDisabled(sender As Object, e As EventArgs)
    Public Event CardSet(sender As Object, e As EventArgs)
    Public Event CardEject(sender As Object, e As EventArgs)
    Public Event CardRemoved(sender As Object, e As EventArgs)
    Public Event CardInfo(sender As Object, e As CardInfoEventArgs)

    Public Event SalesCompleted(sender As Object, e As SalesResultEventArgs)
    Public Event CancelCompleted(sender As Object, e As CancelEventArgs)

    Public Event PinAborted(sender As Object, e As EventArgs)

    Public Event PinPadInput(sender As Object, e As PinPadInputEventArgs)
    Public Event PinPadInputFinished(sender As Object, e As EventArgs)
    Public Event PinPadEnabled(sender As Object, e As EventArgs)
    Public Event PinPadDisabled(sender As Object, e As EventArgs)

    Public Event ExecutionError(sender As Object, e As ErrorEventArgs)

    ''' <summary>
    ''' DailyLogDate is a plain auto-property that nothing in this class reads or writes.
    ''' </summary>
    Public Property DailyLogDate As String

    Private _UpdateRequested As Boolean
    ''' <summary>
    ''' Only subclasses can set UpdateRequested. This class never reads it.
    ''' </summary>
    Public Property UpdateRequested As Boolean
        Get
            Return _UpdateRequested
        End Get
        Protected Set(value As Boolean)
            _UpdateRequested = value
        End Set
    End Property

    Private _JournalFull As Boolean
    Public Property JournalFull As Boolean
        Get
            Return _JournalFull
        End Get
        Protected Set(value As Boolean)
            _JournalFull = value
        End Set
    End Property

    ''' <summary>
    ''' ResetRequired starts True, so a new device counts as needing initialization until
    ''' RaiseInitialized runs.
    ''' </summary>
    Private _ResetRequired As Boolean = True
    Public Property ResetRequired As Boolean
        Get
            Return _ResetRequired
        End Get
        Protected Set(value As Boolean)
            _ResetRequired = value
        End Set
    End Property

    Private _SalesSending As Boolean
    ''' <summary>
    ''' SalesSent reads and writes the field _SalesSending, and only subclasses can change it.
    ''' </summary>
    Public Property SalesSent As Boolean
        Get
            Return _SalesSending
        End Get
        Protected Set(value As Boolean)
            _SalesSending = value
        End Set
    End Property

    ''' <summary>
    ''' CardExist has a public setter, unlike the flags above, so any caller can change it.
    ''' </summary>
    Public Property CardExist As Boolean

    ''' <summary>
    ''' The base class never assigns CapRePrint, so it reads False unless a subclass overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property CapRePrint As Boolean

    ''' <summary>
    ''' RetrySales does nothing here. A subclass without an override silently ignores retry
    ''' requests.
    ''' </summary>
    Public Overridable Sub RetrySales()

    End Sub

    Protected Sub RaiseInitialized(sender As Object, e As EventArgs)
        ' ResetRequired is cleared before the event is raised. Initialized handlers that check it
        ' therefore already see False.
        ResetRequired = False

        RaiseEvent Initialized(sender, e)
    End Sub

    Protected Sub RaiseCardEnabled(sender As Object, e As EventArgs)
        RaiseEvent CardEnabled(sender, e)
    End Sub

    Protected Sub RaiseCardDisabled(sender As Object, e As EventArgs)
        RaiseEvent CardDisabled(sender, e)
    End Sub

    Protected Sub RaiseCardSet(sender As Object, e As EventArgs)
        RaiseEvent CardSet(sender, e)
    End Sub

    Protected Sub RaiseCardEject(sender As Object, e As EventArgs)
        RaiseEvent CardEject(sender, e)
    End Sub

    Protected Sub RaiseCardRemoved(sender As Object, e As EventArgs)
        RaiseEvent CardRemoved(sender, e)
    End Sub

    Protected Sub RaiseCardInfo(sender As Object, e As CardInfoEventArgs)
        RaiseEvent CardInfo(sender, e)
    End Sub

    Protected Sub RaiseSalesCompleted(sender As Object, e As SalesResultEventArgs)
        RaiseEvent SalesCompleted(sender, e)
    End Sub

    Protected Sub RaiseCancelCompleted(sender As Object, e As CancelEventArgs)
        RaiseEvent CancelCompleted(sender, e)
    End Sub

    Protected Sub RaisePinAborted(sender As Object, e As EventArgs)
        RaiseEvent PinAborted(sender, e)
    End Sub

    Protected Sub RaiseError(sender As Object, e As ErrorEventArgs)
        ' Only fatal errors set ResetRequired. A non-fatal error leaves the flag unchanged and
        ' does not clear it. The flag is set before raising, so ExecutionError handlers see the
        ' new state.
        If e.IsFatal Then
            ResetRequired = True
        End If

        RaiseEvent ExecutionError(sender, e)
    End Sub

    Protected Sub RaisePinPadInput(sender As Object, e As PinPadInputEventArgs)
        RaiseEvent PinPadInput(sender, e)
    End Sub

    Protected Sub RaisePinPadInputFinished(sender As Object, e As EventArgs)
        RaiseEvent PinPadInputFinished(sender, e)
    End Sub

    Protected Sub RaisePinPadEnabled(sender As Object, e As EventArgs)
        RaiseEvent PinPadEnabled(sender, e)
    End Sub

    Protected Sub RaisePinPadDisabled(sender As Object, e As EventArgs)
        RaiseEvent PinPadDisabled(sender, e)
    End Sub

    Public Class CardInfoEventArgs
        Inherits EventArgs
        Public PinRequired As Boolean
    End Class

    Public Class PinPadInputEventArgs
        Inherits EventArgs
        Public Count As Integer
    End Class

    Public Class SalesResultEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Succeeded and CancelRequested are independent flags, and this class sets neither. Both
        ''' default to False.
        ''' </summary>
        Public Succeeded As Boolean
        Public CancelRequested As Boolean
    End Class

    Public Class CancelEventArgs
        Inherits EventArgs
        Public Sub New()
            ' The constructor sets ReadValue False, IsCredit True and Indicate True. CancelType is
            ' not assigned, so it starts as None (0).
            ReadValue = False
            IsCredit = True
            Indicate = True
        End Sub
        Public ReadValue As Boolean
        Public IsCredit As Boolean
        Public Indicate As Boolean
        Public CancelType As CancelType
    End Class
    Public Enum CancelType As Integer
        None = 0 '通知表示しない
        ShowError = 1 'エラーを表示
        TimeOut = 2 'タイムアウト
        ServerError = 3 'サーバエラー
        CardUnable = 4 'カードを使えません
        DifferentCard = 5 '別のカードを使ってください
        NonBalance = 6 'カードの残額が不足しています
        Cancel = 7 'キャンセルされました
        RePayment = 8 '再度支払い
        Unknown = 9 '不明 (新しい通知を表示しない)
    End Enum

    Public Class ErrorEventArgs
        Inherits EventArgs

        Public Code As String
        Public CodeExt As String
        Public DetailedInfo As String
        Public PrintingErrorMessage As String

        ''' <summary>
        ''' IsFatal is the only field here that the base class acts on: RaiseError uses it to set
        ''' ResetRequired.
        ''' </summary>
        Public IsFatal As Boolean
        Public AllowRetry As Boolean
        Public PinRetryRequied As Boolean
        Public RetryReason As String
        Public NotEnoughFunds As Boolean

        ''' <summary>
        ''' Nothing in this class reads these reason constants.
        ''' </summary>
        Public Const REASON_NOTSUPPORTED As String = "NotSupported"
        Public Const REASON_BADCARD As String = "BadCard"
        Public Const REASON_EXPIRED As String = "Expired"
        Public Const REASON_LIMITED As String = "Limited"
        Public Const REASON_NOTPAY As String = "NotPay"

        Public Const REASON_PAYERROR As String = "PayError"
        Public Const REASON_OTHERERROR As String = "OtherError"
    End Class
    ''' <summary>
    ''' The shop name is read from My.Settings once, when the instance is created. A later settings
    ''' change does not reach an existing device unless a subclass overrides MerchantName.
    ''' </summary>
    Private _MerchantName As String = My.Settings.ShopName
    Public Overridable ReadOnly Property MerchantName() As String
        Get
            Return _MerchantName
        End Get
    End Property

    ''' <summary>
    ''' This backing field and the ones like it below are Private and never assigned in this class.
    ''' A subclass must override the property to supply a value; otherwise GetCreditTransaction
    ''' copies the empty default.
    ''' </summary>
    Private _MerchantTelNo As String = ""
    Public Overridable ReadOnly Property MerchantTelNo() As String
        Get
            Return _MerchantTelNo
        End Get
    End Property

    Private _Inform1 As String = ""
    Public Overridable ReadOnly Property Inform1() As String
        Get
            Return _Inform1
        End Get
    End Property

    Private _Inform2 As String = ""
    Public Overridable ReadOnly Property Inform2() As String
        Get
            Return _Inform2
        End Get
    End Property

    Private _Inform3 As String = ""
    Public Overridable ReadOnly Property Inform3() As String
        Get
            Return _Inform3
        End Get
    End Property

    Private _CardSeqNo As String = ""
    Public Overridable ReadOnly Property CardSeqNo() As String
        Get
            Return _CardSeqNo
        End Get
    End Property
    Private _ATC As String = ""
    Public Overridable ReadOnly Property ATC() As String
        Get
            Return _ATC
        End Get
    End Property
    Private _AID As String = ""
    Public Overridable ReadOnly Property AID() As String
        Get
            Return _AID
        End Get
    End Property
    Private _ApplicationLabel As String = ""
    Public Overridable ReadOnly Property ApplicationLabel() As String
        Get
            Return _ApplicationLabel
        End Get
    End Property
    Private _NFCLabel As String = ""
    Public Overridable ReadOnly Property NFCLabel() As String
        Get
            Return _NFCLabel
        End Get
    End Property
    Private _ARC As String = ""
    Public Overridable ReadOnly Property ARC() As String
        Get
            Return _ARC
        End Get
    End Property

    ''' <summary>
    ''' Receipt defaults to a fixed Japanese receipt-copy label that subclasses can replace by
    ''' overriding.
    ''' </summary>
    Private _Receipt As String = "お客様控"
    Public Overridable ReadOnly Property Receipt() As String
        Get
            Return _Receipt
        End Get
    End Property

    ''' <summary>
    ''' GetCreditTransaction uses Title only as a fallback, when PaymentMethodUtil returns Nothing
    ''' for the payment method.
    ''' </summary>
    Private _Title As String = "クレジットカード売上票"
    Public Overridable ReadOnly Property Title() As String
        Get
            Return _Title
        End Get
    End Property

    ''' <summary>
    ''' _FAILURE_INFO has no initializer, so FAILURE_INFO returns Nothing unless overridden.
    ''' </summary>
    Private _FAILURE_INFO As String()
    Public Overridable ReadOnly Property FAILURE_INFO() As String()
        Get
            Return _FAILURE_INFO
        End Get
    End Property


    Private _AccountNumber As String = ""
    Public Overridable ReadOnly Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
    End Property

    Private _CUP_SEND_DATE As String = ""
    Public Overridable ReadOnly Property CUP_SEND_DATE() As String
        Get
            Return _CUP_SEND_DATE
        End Get
    End Property

    Private _CUP_NO As String = ""
    Public Overridable ReadOnly Property CUP_NO() As String
        Get
            Return _CUP_NO
        End Get
    End Property

    Private _CUP_PROCESS_SEQ As String = ""
    Public Overridable ReadOnly Property CUP_PROCESS_SEQ() As String
        Get
            Return _CUP_PROCESS_SEQ
        End Get
    End Property

    '売上時に入力された伝票番号を返す
    Private _UserInputData As String
    ''' <summary>
    ''' UserInputData is read-write, unlike its neighbours, and starts as Nothing.
    ''' GetCreditTransaction does not copy it.
    ''' </summary>
    Public Overridable Property UserInputData() As String
        Get
            Return _UserInputData
        End Get
        Set(ByVal value As String)
            _UserInputData = value
        End Set
    End Property

    '取引番号
    Private _TransactionNo As String = ""
    Public Overridable ReadOnly Property TransactionNo() As String
        Get
            Return _TransactionNo
        End Get
    End Property

    'Sid
    Private _Sid As String = ""
    Public Overridable ReadOnly Property Sid() As String
        Get
            Return _Sid
        End Get
    End Property

    'ユニークID
    Private _UniqueId As String = ""
    Public Overridable ReadOnly Property UniqueId() As String
        Get
            Return _UniqueId
        End Get
    End Property

    '電子マネー利用後の残額
    Private _AfterBalance As String = ""
    Public Overridable ReadOnly Property AfterBalance() As String
        Get
            Return _AfterBalance
        End Get
    End Property

    '電子マネー利用前の残額
    Private _BeforeBalance As String = ""
    Public Overridable ReadOnly Property BeforeBalance() As String
        Get
            Return _BeforeBalance
        End Get
    End Property

    '付与ポイント編集後(所有ポイント or 所有ポイント + 今回付与ポイント)
    Private _TotalPoint As String = ""
    Public Overridable ReadOnly Property TotalPoint() As String
        Get
            Return _TotalPoint
        End Get
    End Property

    'S-PRW用スーパーポイントカードID
    Private _SPRWID As String = ""
    Public Overridable ReadOnly Property SPRWID() As String
        Get
            Return _SPRWID
        End Get
    End Property

    'スーパーポイント―換算額
    Private _PointTradeValue As Integer = 0
    ''' <summary>
    ''' GetCreditTransaction copies PointTradeValue, AddPoint and PointMessage only when the method
    ''' is Waon.
    ''' </summary>
    Public Overridable ReadOnly Property PointTradeValue() As Integer
        Get
            Return _PointTradeValue
        End Get
    End Property
    '付与ポイント
    Private _AddPoint As Integer = 0
    Public Overridable ReadOnly Property AddPoint() As Integer
        Get
            Return _AddPoint
        End Get
    End Property
    'ポイントメッセージ
    Private _PointMessage As String = ""
    Public Overridable ReadOnly Property PointMessage() As String
        Get
            Return _PointMessage
        End Get
    End Property

    Private _errorCode As String = ""
    ''' <summary>
    ''' The error and result properties default to "" and 0. GetCreditTransaction does not copy
    ''' them.
    ''' </summary>
    Public Overridable ReadOnly Property errorCode() As String
        Get
            Return _errorCode
        End Get
    End Property

    Private _errorMsg As String = ""
    Public Overridable ReadOnly Property errorMsg() As String
        Get
            Return _errorMsg
        End Get
    End Property
    Private _resultCode As Integer = 0
    Public Overridable ReadOnly Property resultCode() As Integer
        Get
            Return _resultCode
        End Get
    End Property
    Private _resultCodeExtended As Integer = 0
    Public Overridable ReadOnly Property resultCodeExtended() As Integer
        Get
            Return _resultCodeExtended
        End Get
    End Property
    Private _IsProcessingIncomplete As Boolean
    ''' <summary>
    ''' The incomplete flags and SignRequired default to False and are copied into every transaction
    ''' snapshot.
    ''' </summary>
    Public Overridable ReadOnly Property IsProcessingIncomplete() As Boolean
        Get
            Return _IsProcessingIncomplete
        End Get
    End Property

    Private _IsSettlementIncomplete As Boolean
    Public Overridable ReadOnly Property IsSettlementIncomplete() As Boolean
        Get
            Return _IsSettlementIncomplete
        End Get
    End Property

    Private _SignRequired As Boolean
    Public Overridable ReadOnly Property SignRequired() As Boolean
        Get
            Return _SignRequired
        End Get
    End Property

    ''' <summary>
    ''' _MemberCode2 has no initializer, so MemberCode2 is Nothing unless a subclass overrides it.
    ''' </summary>
    Private _MemberCode2 As String

    Public Overridable ReadOnly Property MemberCode2() As String
        Get
            Return _MemberCode2
        End Get
    End Property

    ''' <summary>
    ''' _PaymentType is never assigned here, so it holds the enum's zero value. GetCreditTransaction
    ''' treats zero as unset and falls back to CurrentPaymentMethod.
    ''' </summary>
    Private _PaymentType As PaymentMethod

    Public Overridable ReadOnly Property PaymentType() As PaymentMethod
        Get
            Return _PaymentType
        End Get
    End Property

    Public Overridable Property IsAsyncReceive As Boolean = False

    Public Overridable Property PrintJson As String = ""

    ''' <summary>
    ''' UpdateStatus is a no-op. Because PollStatus calls it, overriding UpdateStatus alone changes
    ''' what PollStatus does.
    ''' </summary>
    Public Overridable Sub UpdateStatus()
        'NOP
    End Sub
    ''' <summary>
    ''' IsSupportCollect reports False in the base class.
    ''' </summary>
    Public Overridable ReadOnly Property IsSupportCollect() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Event DisplayIdChanged(sender As Object, e As DisplayIdEevntArgs)
    Public Class DisplayIdEevntArgs
        Inherits EventArgs
        Public DisplayId As Integer
    End Class
    ''' <summary>
    ''' DisplayIdChanged, like the other events, can only be raised through this helper from a
    ''' subclass.
    ''' </summary>
    Protected Sub RaiseDisplayIdChanged(sender As Object, e As DisplayIdEevntArgs)
        RaiseEvent DisplayIdChanged(sender, e)
    End Sub
    ''' <summary>
    ''' ReportSales does nothing here. ReportCompleted fires only if a subclass's ReportSales calls
    ''' RaiseReportCompleted.
    ''' </summary>
    Public Overridable Sub ReportSales(ByVal reporttype As Integer)
        'NOP
    End Sub
    Public Event ReportCompleted(sender As Object, e As ReportEventArgs)
    Public Class ReportEventArgs
        Inherits EventArgs
        Public ReportData As DataManager.CATSalesReportData()
    End Class
    Protected Sub RaiseReportCompleted(sender As Object, e As ReportEventArgs)
        RaiseEvent ReportCompleted(sender, e)
    End Sub
    Public Overridable Sub PollStatus()
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' By default the device reports credit card as its only supported method, matching the default
    ''' of CurrentPaymentMethod.
    ''' </summary>
    Public Overridable Function GetSupportedPaymentMethods() As PaymentMethod()
        Return New PaymentMethod() {PaymentMethod.CreditCard}
    End Function

    Public Overridable Sub RePrint()
    End Sub

    Public Overridable Property CurrentPaymentMethod() As PaymentMethod = PaymentMethod.CreditCard

    ''' <summary>
    ''' CanGetRecentPaymentMethod defaults to False.
    ''' </summary>
    Public Overridable Property CanGetRecentPaymentMethod() As Boolean

    ''' <summary>
    ''' The default is Nothing, so callers must handle a device that has no reprint control.
    ''' </summary>
    Public Overridable Function GetReprintControl() As System.Windows.Controls.UserControl
        Return Nothing
    End Function
    ''' <summary>
    ''' GetCreditTransaction builds a snapshot by reading each overridable or abstract property
    ''' once. It returns Nothing when TrnDate was never set.
    ''' </summary>
    Public Function GetCreditTransaction() As CreditTransactionData
        Dim ct As New CreditTransactionData

        Logger.WriteTrace("DEBUG", "GetCreditTransaction PaymentType[{0}]", PaymentType)

        ' The method comes from a two-step choice. Take PaymentType 0 with CurrentPaymentMethod
        ' CreditCard: Method is CreditCard. If PaymentType is DebitCard, Method becomes DebitCard
        ' whatever CurrentPaymentMethod holds.
        ct.Method = CurrentPaymentMethod
        Logger.WriteTrace("DEBUG", "GetCreditTransaction ct.Method A[{0}]", ct.Method)

        If PaymentType <> 0 Then
            ct.Method = PaymentType
        End If

        Logger.WriteTrace("DEBUG", "GetCreditTransaction ct.Method B[{0}]", ct.Method)


        ct.SequenceNo = SequenceNo

        ct.TrnDate = TrnDate

        '日付は取得しているかチェックし、取得していない場合は印字データなしと判定する
        If ct.TrnDate.ToString("yyyy/MM/dd HH:mm:ss") = "0001/01/01 00:00:00" Then
            Return Nothing
        End If

        ct.TerminalNo = TerminalNo

        ct.TransactionType = TransactionType

        ct.SlipNo = SlipNo

        ct.ChargeAmount = ChargeAmount
        ct.CompanyName = CompanyName
        ct.MemberCode = MemberCode
        ct.Expiration = Expiration

        ct.AuthNo = AuthNo
        ct.KID = KID
        ct.ProductDiv = ProductDiv

        ct.MerchantName = MerchantName
        ct.MerchantTelNo = MerchantTelNo
        ct.Inform1 = Inform1
        ct.Inform2 = Inform2
        ct.Inform3 = Inform3
        ct.CardSeqNo = CardSeqNo
        ct.ATC = ATC
        ct.AID = AID
        ct.ApplicationLabel = ApplicationLabel
        ct.NFCLabel = NFCLabel
        ct.ARC = ARC

        ct.Receipt = Receipt

        ' Take a method for which PaymentMethodUtil returns Nothing: Title falls back to the Title
        ' property. If it returns an empty string instead, that string is kept, because only
        ' Nothing triggers the fallback.
        ct.Title = PaymentMethodUtil.GetSlipHeaderName(ct.Method)
        If IsNothing(ct.Title) Then
            ct.Title = Title
        End If

        ct.FAILURE_INFO = FAILURE_INFO

        ct.CUP_SEND_DATE = CUP_SEND_DATE
        ct.CUP_NO = CUP_NO
        ct.CUP_PROCESS_SEQ = CUP_PROCESS_SEQ

        ct.TransactionNo = TransactionNo
        ct.Sid = Sid
        ct.UniqueId = UniqueId

        ct.AfterBalance = AfterBalance
        ct.BeforeBalance = BeforeBalance

        ct.SignRequired = SignRequired

        ct.SprwID = SPRWID

        ct.IsProcessingIncomplete = IsProcessingIncomplete
        ct.IsSettlementIncomplete = IsSettlementIncomplete

        ' AccountNumber is copied only for debit cards. For other methods, ct.AccountNumber keeps
        ' whatever default CreditTransactionData gives it.
        If ct.Method = SELNOTIA.PaymentMethod.DebitCard Then
            ct.AccountNumber = AccountNumber
        End If

        ' The point fields are copied only for WAON, so they stay at CreditTransactionData's
        ' defaults for every other method.
        If ct.Method = SELNOTIA.PaymentMethod.Waon Then         'WAON
            ct.AddPoint = AddPoint
            ct.PointTradeValue = PointTradeValue
            ct.PointMessage = PointMessage
        End If

        ct.MemberCode2 = MemberCode2
        ' PrintJson is copied as-is, so an empty default reaches the snapshot unchanged.
        ct.PrintJson = PrintJson
        Return ct
    End Function

    ''' <summary>
    ''' RePrintCreditReport does nothing in the base class, and its parameter is ignored.
    ''' </summary>
    Public Overridable Sub RePrintCreditReport(param As Object)

    End Sub

    '連絡先の内容を取得する
    Public Overridable Function GetContactHelpDesc(code As Integer) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Both GetContactHelpDesc overloads return False in the base class, whatever code is passed.
    ''' </summary>
    Public Overridable Function GetContactHelpDesc(code As String) As Boolean
        Return False
    End Function

    '残高照会対応かどうか
    Public Overridable Function IsReadValue() As Boolean
        ' IsReadValue returns False here; subclasses override it to report support.
        Return False
    End Function
    'エラーメッセージを取得する
    Public Overridable Function GetErrorMessage(code As String) As String
        ' GetErrorMessage returns an empty string for any code unless a subclass overrides it.
        Return ""
    End Function

    ''' <summary>
    ''' Test does nothing in the base class, and the amount is ignored.
    ''' </summary>
    Public Overridable Sub Test(amount As Integer)
        ' NOP
    End Sub
    ''' <summary>
    ''' ResetAsyncReceive does nothing here and does not touch IsAsyncReceive.
    ''' </summary>
    Public Overridable Sub ResetAsyncReceive()

    End Sub
End Class
