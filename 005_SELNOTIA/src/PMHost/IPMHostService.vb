' Defines the request/reply service contract that a terminal client uses to talk to a host. Its
' operations cover room check-in and check-out, payment, card and member verification, master and
' resource file downloads, daily closing, cash deposit and withdrawal, orders, and a separate
' group of TV_ calls. Because the contract requires a session, all calls made through one client
' channel belong to one server session. That session is the only link between parameterless calls
' such as CancelCheckout, EndCheckout, AbortCheckin and TV_AbortCheckin and whatever earlier calls
' on the same channel set up.
Imports System.ServiceModel

Namespace PMHost
''' <summary>
''' ConfigurationName is the name that a client configuration file must give in an endpoint's
''' contract attribute for this interface to be found. SessionMode.Required makes WCF reject any
''' binding that cannot carry a session, such as basicHttpBinding, when the channel or host is built
''' rather than on the first call.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "4.0.0.0"), _
 ServiceContract(ConfigurationName:="PMHost.IPMHostService", SessionMode:=SessionMode.Required)>
Public Interface IPMHostService

    ''' <summary>
    ''' Dispatch matches on each Action and ReplyAction string, so each must equal the service's
    ''' string exactly; a method can be renamed here without effect, but editing one of these
    ''' strings breaks the call. RequestSession is a Sub yet is not marked IsOneWay, so the caller
    ''' still waits for an empty reply and receives any fault.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/RequestSession", ReplyAction:="http://tempuri.org/IPMHostService/RequestSessionResponse")> _
    Sub RequestSession(term As TerminalInfo)

    <OperationContract(Action:="http://tempuri.org/IPMHostService/QueryCardInfo", ReplyAction:="http://tempuri.org/IPMHostService/QueryCardInfoResponse")> _
    Function QueryCardInfo(carddata As String) As CardInfo

    <OperationContract(Action:="http://tempuri.org/IPMHostService/BeginCheckout", ReplyAction:="http://tempuri.org/IPMHostService/BeginCheckoutResponse")> _
    Function BeginCheckout(usepoint As Boolean) As RoomInfo

    <OperationContract(Action:="http://tempuri.org/IPMHostService/Payment", ReplyAction:="http://tempuri.org/IPMHostService/PaymentResponse")> _
    Function Payment(method As Integer) As PaymentResult

    ''' <summary>
    ''' CancelCheckout and EndCheckout name no card or room, so they can only act on whatever this
    ''' session's earlier check-out calls established.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/CancelCheckout", ReplyAction:="http://tempuri.org/IPMHostService/CancelCheckoutResponse")> _
    Function CancelCheckout() As ServiceResult

    <OperationContract(Action:="http://tempuri.org/IPMHostService/EndCheckout", ReplyAction:="http://tempuri.org/IPMHostService/EndCheckoutResponse")> _
    Function EndCheckout() As ServiceResult

    ''' <summary>
    ''' UpdateTerminalStatus takes the same TerminalInfo type as RequestSession and, like it, waits
    ''' for an empty reply.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/UpdateTerminalStatus", ReplyAction:="http://tempuri.org/IPMHostService/UpdateTerminalStatusResponse")> _
    Sub UpdateTerminalStatus(term As TerminalInfo)

    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetStoreInfo", ReplyAction:="http://tempuri.org/IPMHostService/GetStoreInfoResponse")>
    Function GetStoreInfo() As StoreInfo

    ''' <summary>
    ''' The Integer parameters discountcd and pointuseamount, and the String parameter coupondata,
    ''' travel as plain values; the contract gives their codes and ranges no meaning.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/RequestCheckout", ReplyAction:="http://tempuri.org/IPMHostService/RequestCheckoutResponse")>
    Function RequestCheckout(card As String, first As Boolean, usepoint As Boolean, targetlanguage As String, discountcd As Integer, coupondata As String, pointuseamount As Integer) As RoomInfo

    ''' <summary>
    ''' RequestCheckout2 repeats RequestCheckout's seven parameters in the same order and appends
    ''' membercode, proctype and couponid. It has its own Action, so existing callers of
    ''' RequestCheckout keep their message shape unchanged.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/RequestCheckout2", ReplyAction:="http://tempuri.org/IPMHostService/RequestCheckout2Response")>
    Function RequestCheckout2(card As String, first As Boolean, usepoint As Boolean, targetlanguage As String, discountcd As Integer, coupondata As String, pointuseamount As Integer,
                              membercode As String, proctype As Integer, couponid As String) As RoomInfo

    ''' <summary>
    ''' CommitCheckout and Payment both take an Integer method code and return PaymentResult.
    ''' CommitCheckout also carries credit details and an array of PaymentDetails in the same
    ''' message.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/CommitCheckout", ReplyAction:="http://tempuri.org/IPMHostService/CommitCheckoutResponse")>
    Function CommitCheckout(method As Integer, cinfo As CreditPaymentInfo, details() As PaymentDetails) As PaymentResult

    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetRoomList", ReplyAction:="http://tempuri.org/IPMHostService/GetRoomListResponse")>
    Function GetRoomList() As RoomStat()

    <OperationContract(Action:="http://tempuri.org/IPMHostService/RequestCheckin", ReplyAction:="http://tempuri.org/IPMHostService/RequestCheckinResponse")>
    Function RequestCheckin(roomno As Integer) As ServiceResult

    ''' <summary>
    ''' CommitCheckin passes the check-in fields as separate arguments, whereas CommitCheckinC
    ''' bundles them in one CheckinInfo; the two have different Actions and are separate operations.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/CommitCheckin", ReplyAction:="http://tempuri.org/IPMHostService/CommitCheckinResponse")>
    Function CommitCheckin(roomno As Integer, numguests As Integer, course As Integer, time As Integer, membercd As String) As CheckinResult

    <OperationContract(Action:="http://tempuri.org/IPMHostService/CommitCheckinC", ReplyAction:="http://tempuri.org/IPMHostService/CommitCheckinCResponse")>
    Function CommitCheckinC(info As CheckinInfo) As CheckinResult

    ''' <summary>
    ''' The contract does not tie the length or order of the returned CheckinResult array to the
    ''' input array; any such pairing is up to the service.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/MultiCheckin", ReplyAction:="http://tempuri.org/IPMHostService/MultiCheckinResponse")>
    Function MultiCheckin(infos As CheckinInfo()) As CheckinResult()

    <OperationContract(Action:="http://tempuri.org/IPMHostService/AbortCheckin", ReplyAction:="http://tempuri.org/IPMHostService/AbortCheckinResponse")>
    Function AbortCheckin() As ServiceResult

    <OperationContract(Action:="http://tempuri.org/IPMHostService/VerifyMember", ReplyAction:="http://tempuri.org/IPMHostService/VerifyMemberResponse")>
    Function VerifyMember(code As String) As MemberInfo

    <OperationContract(Action:="http://tempuri.org/IPMHostService/VerifyICCard", ReplyAction:="http://tempuri.org/IPMHostService/VerifyICCardResponse")>
    Function VerifyICCard(cardid As String, code As String) As VerifyCardResult


    ''' <summary>
    ''' GetMaster and GetResourceFile both return a FileTransfer, selected by a string type;
    ''' GetResourceFileList returns the names that GetResourceFile can then request one at a time.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetMaster", ReplyAction:="http://tempuri.org/IPMHostService/GetMasterResponse")>
    Function GetMaster(type As String, encoded As Boolean) As FileTransfer

    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetResourceFileList", ReplyAction:="http://tempuri.org/IPMHostService/GetResourceFileListResponse")>
    Function GetResourceFileList(type As String) As FileList

    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetResourceFile", ReplyAction:="http://tempuri.org/IPMHostService/GetResourceFileResponse")>
    Function GetResourceFile(type As String, fileName As String) As FileTransfer

    <OperationContract(Action:="http://tempuri.org/IPMHostService/SendDailyClosingInfo", ReplyAction:="http://tempuri.org/IPMHostService/SendDailyClosingInfoResponse")>
    Function SendDailyClosingInfo(dci As DailyClosingInfo) As ServiceResult

    <OperationContract(Action:="http://tempuri.org/IPMHostService/DepositAndWithdrawal", ReplyAction:="http://tempuri.org/IPMHostService/DepositAndWithdrawalResponse")>
    Function DepositAndWithdrawal(type As Integer, amount As Integer) As ServiceResult


    ''' <summary>
    ''' In Visual Basic, Date and DateTime are the same .NET type, so GetCurrentTime and
    ''' GetBusinessDate serialize identically. The difference between them lies only in what the
    ''' service puts into each.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetCurrentTime", ReplyAction:="http://tempuri.org/IPMHostService/GetCurrentTimeResponse")>
    Function GetCurrentTime() As DateTime

    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetRoomInfo", ReplyAction:="http://tempuri.org/IPMHostService/GetRoomInfoResponse")>
    Function GetRoomInfo(card As String) As RoomInfo

    <OperationContract(Action:="http://tempuri.org/IPMHostService/EntryOrder", ReplyAction:="http://tempuri.org/IPMHostService/EntryOrderResponse")>
    Function EntryOrder(card As String, orderdata As OrderData) As ServiceResult


    ''' <summary>
    ''' TV_QueryCheckin takes the card, first, discountcd and coupondata arguments that
    ''' RequestCheckout also takes, plus a URL string. It returns only a ServiceResult instead of a
    ''' RoomInfo.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/TV_QueryCheckin", ReplyAction:="http://tempuri.org/IPMHostService/TV_QueryCheckinResponse")>
    Function TV_QueryCheckin(card As String, first As Boolean, discountcd As Integer, coupondata As String, getProductDataUrl As String) As ServiceResult

    <OperationContract(Action:="http://tempuri.org/IPMHostService/TV_EntrySales", ReplyAction:="http://tempuri.org/IPMHostService/TV_EntrySalesResponse")>
    Function TV_EntrySales(salesdata As TV_SalesData) As TV_SalesInfo

    <OperationContract(Action:="http://tempuri.org/IPMHostService/TV_CancelCheckin", ReplyAction:="http://tempuri.org/IPMHostService/TV_CancelCheckinResponse")>
    Function TV_CancelCheckin(card As String) As ServiceResult

    ''' <summary>
    ''' Like AbortCheckin, TV_AbortCheckin has no argument and can only refer to state held in this
    ''' session.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/TV_AbortCheckin", ReplyAction:="http://tempuri.org/IPMHostService/TV_AbortCheckinResponse")>
    Function TV_AbortCheckin() As ServiceResult


    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetBusinessDate", ReplyAction:="http://tempuri.org/IPMHostService/GetBusinessDateResponse")>
    Function GetBusinessDate() As Date

    <OperationContract(Action:="http://tempuri.org/IPMHostService/GetVersion", ReplyAction:="http://tempuri.org/IPMHostService/GetVersionResponse")>
    Function GetVersion() As VersionInfo

    ''' <summary>
    ''' RequestIssueRyoshusho is keyed by an Integer slip number rather than a card, so it does not
    ''' depend on a check-out started earlier in the session.
    ''' </summary>
    <OperationContract(Action:="http://tempuri.org/IPMHostService/RequestIssueRyoshusho", ReplyAction:="http://tempuri.org/IPMHostService/RequestIssueRyoshushoResponse")>
    Function RequestIssueRyoshusho(slipno As Integer) As RyoshushoInfo

End Interface
End Namespace
