' Defines the WCF service contract that terminals call: session setup and status reporting, card
' and member lookups, checkout and payment, check-in, master and resource file downloads, cash and
' daily-closing reports, and TV-terminal operations. SessionMode.Required binds each client proxy
' to one session. Operations that take no identifying argument, such as Payment, CancelCheckout,
' EndCheckout and AbortCheckin, are therefore tied to the earlier calls made over that same
' channel.
Imports System.ServiceModel

''' <summary>
''' SessionMode.Required makes WCF reject any endpoint whose binding cannot carry a session, so this
''' contract cannot be hosted on a sessionless binding such as BasicHttpBinding.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required)> _
Public Interface IPMHostService

    <OperationContract()> _
    Sub RequestSession(ByVal term As TerminalInfo)

    <OperationContract()> _
    Function QueryCardInfo(ByVal carddata As String) As CardInfo

    <OperationContract()> _
    Function BeginCheckout(ByVal usepoint As Boolean) As RoomInfo

    <OperationContract()> _
    Function Payment(ByVal method As Integer) As PaymentResult

    <OperationContract()> _
    Function CancelCheckout() As ServiceResult

    <OperationContract()> _
    Function EndCheckout() As ServiceResult

    <OperationContract()> _
    Sub UpdateTerminalStatus(ByVal term As TerminalInfo)

    <OperationContract()> _
    Function GetStoreInfo() As StoreInfo

    <OperationContract()> _
    Function RequestCheckout(ByVal card As String, ByVal first As Boolean, _
                             ByVal usepoint As Boolean, ByVal targetlanguage As String, _
                             ByVal discountcd As Integer, ByVal coupondata As String, ByVal pointuseamount As Integer) As RoomInfo

    ''' <summary>
    ''' RequestCheckout2 has its own operation name rather than overloading RequestCheckout, because
    ''' WCF needs every operation name in a contract to be unique. It adds the member code, process
    ''' type and coupon id to the earlier parameter list.
    ''' </summary>
    <OperationContract()> _
    Function RequestCheckout2(ByVal card As String, ByVal first As Boolean, _
                             ByVal usepoint As Boolean, ByVal targetlanguage As String, _
                             ByVal discountcd As Integer, ByVal coupondata As String, _
                             ByVal pointuseamount As Integer, ByVal membercode As String, _
                             ByVal proctype As Integer, ByVal couponid As String) As RoomInfo

    <OperationContract()> _
    Function CommitCheckout(ByVal method As Integer, ByVal cinfo As CreditPaymentInfo, ByVal details As PaymentDetails()) As PaymentResult

    <OperationContract()> _
    Function GetRoomList() As RoomStat()

    <OperationContract()> _
    Function RequestCheckin(ByVal roomno As Integer) As ServiceResult

    <OperationContract()> _
    Function CommitCheckin(ByVal roomno As Integer, ByVal numguests As Integer, ByVal course As Integer, _
                           ByVal time As Integer, ByVal membercd As String) As CheckinResult

    ''' <summary>
    ''' The explicit Name gives this overload the wire name CommitCheckinC. Without it, both
    ''' CommitCheckin methods would map to the same operation name, and WCF would refuse the
    ''' contract when the host opens.
    ''' </summary>
    <OperationContract(Name:="CommitCheckinC")> _
    Function CommitCheckin(ByVal info As CheckinInfo) As CheckinResult

    ''' <summary>
    ''' Takes an array of check-ins and returns an array of results, one call for what
    ''' CommitCheckinC does singly.
    ''' </summary>
    <OperationContract()> _
    Function MultiCheckin(ByVal infos As CheckinInfo()) As CheckinResult()

    <OperationContract()> _
    Function AbortCheckin() As ServiceResult

    <OperationContract()> _
    Function VerifyMember(ByVal code As String) As MemberInfo

    <OperationContract()> _
    Function VerifyICCard(ByVal cardid As String, ByVal code As String) As VerifyCardResult

    <OperationContract()> _
    Function GetMaster(ByVal type As String, ByVal encoded As Boolean) As FileTransfer

    <OperationContract()> _
    Function GetResourceFileList(ByVal type As String) As FileList

    <OperationContract()> _
    Function GetResourceFile(ByVal type As String, ByVal fileName As String) As FileTransfer

    <OperationContract()> _
    Function SendDailyClosingInfo(ByVal dci As DailyClosingInfo) As ServiceResult

    <OperationContract()> _
    Function DepositAndWithdrawal(ByVal type As Integer, ByVal amount As Integer) As ServiceResult

    <OperationContract()> _
    Function GetCurrentTime() As DateTime

    <OperationContract()> _
    Function GetRoomInfo(ByVal card As String) As RoomInfo

    <OperationContract()> _
    Function EntryOrder(ByVal card As String, ByVal orderdata As OrderData) As ServiceResult

    ' 転送端末(TV)関係

    <OperationContract()> _
    Function TV_QueryCheckin(ByVal card As String, ByVal first As Boolean, _
                             ByVal discountcd As Integer, ByVal coupondata As String, _
                             ByVal getProductDataUrl As String) As ServiceResult

    <OperationContract()> _
    Function TV_EntrySales(ByVal salesdata As TV_SalesData) As TV_SalesInfo

    <OperationContract()> _
    Function TV_CancelCheckin(ByVal card As String) As ServiceResult

    <OperationContract()> _
    Function TV_AbortCheckin() As ServiceResult

    <OperationContract()> _
    Function GetBusinessDate() As Date

    <OperationContract()> _
    Function GetVersion() As VersionInfo

    <OperationContract()> _
    Function RequestIssueRyoshusho(ByVal slipno As Integer) As RyoshushoInfo

End Interface
