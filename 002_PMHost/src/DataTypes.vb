' Declares serializable message types for a WCF host: each class marked DataContract exposes only
' its DataMember fields to the DataContractSerializer, so these shapes are the wire format shared
' with clients. Several result types inherit ResultCode and ResultMessage from ServiceResult,
' while RoomInfo, PaymentResult and TV_SalesInfo declare their own fields with those names. Types
' nest by reference: RoomInfo holds an OrderItem array and a list of further RoomInfo objects,
' VerifyCardResult wraps a GuestInfo, and the sales and order types carry arrays of detail rows.
' The types hold data only and declare no methods or shared state.
Imports System.Runtime.Serialization
Imports System.ServiceModel

''' <summary>
''' No Name or Namespace is set on the contract or its members, so class and field names are the
''' element names on the wire, and renaming one changes the contract existing clients see. Without
''' Order values the serializer writes members alphabetically.
''' </summary>
<DataContract()> _
Public Class RoomInfo
    ''' <summary>
    ''' RoomInfo carries its own result fields instead of inheriting ServiceResult, so it cannot be
    ''' handled through a ServiceResult reference.
    ''' </summary>
    <DataMember()> _
    Public ResultCode As Integer
    <DataMember()> _
    Public ResultMessage As String

    <DataMember()> _
    Public RoomNumber As String
    <DataMember()> _
    Public RoomName As String
    <DataMember()> _
    Public GuestName As String
    <DataMember()> _
    Public MemberCode As String
    ''' <summary>
    ''' No member is marked IsRequired, so an element absent from an incoming message leaves its
    ''' field at the default: 0, False, Nothing, or DateTime.MinValue for CheckIn and CheckOut.
    ''' </summary>
    <DataMember()> _
    Public CheckIn As DateTime
    <DataMember()> _
    Public CheckOut As DateTime
    ''' <summary>
    ''' The serializer writes a TimeSpan as an XML duration, and nothing in this type keeps it equal
    ''' to CheckOut minus CheckIn.
    ''' </summary>
    <DataMember()> _
    Public TimeStayed As TimeSpan
    <DataMember()> _
    Public EarlyCheckout As Boolean
    <DataMember()> _
    Public RoomCourseID As Integer
    <DataMember()> _
    Public RoomCourseName As String

    <DataMember()> _
    Public NumberOfGuestType1 As Integer
    <DataMember()> _
    Public NumberOfGuestType2 As Integer
    <DataMember()> _
    Public NumberOfGuestType3 As Integer
    <DataMember()> _
    Public NumberOfGuestType4 As Integer

    ''' <summary>
    ''' Money and point fields are Integer, so amounts are whole units with no fractional part.
    ''' </summary>
    <DataMember()> _
    Public TotalAmount As Integer
    <DataMember()> _
    Public PointAvailable As Integer
    <DataMember()> _
    Public PointUsable As Integer
    <DataMember()> _
    Public PointUse As Integer
    <DataMember()> _
    Public PointGain As Integer
    <DataMember()> _
    Public PointBalance As Integer
    <DataMember()> _
    Public CanUsePoint As Boolean
    Private expires As String = ""

    <DataMember()> _
    Public PointNotSynced As Boolean

    <DataMember()> _
    Public DepositAmount As Integer
    <DataMember()> _
    Public BilledAmount As Integer
    <DataMember()> _
    Public InsideTax As Integer
    <DataMember()> _
    Public OutsideTax As Integer

    <DataMember()> _
    Public Message1 As String
    <DataMember()> _
    Public Message2 As String

    <DataMember()> _
    Public TotalFoodCharge As Integer
    <DataMember()> _
    Public TotalRoomCharge As Integer
    <DataMember()> _
    Public TotalOtherCharge As Integer

    ''' <summary>
    ''' An array that is Nothing when sent arrives as Nothing rather than empty, so a consumer
    ''' looping over Items has to handle both.
    ''' </summary>
    <DataMember()> _
    Public Items() As OrderItem

    <DataMember()> _
    Public IsCheckIn As Boolean

    <DataMember()> _
    Public TotalDiscount As Integer

    <DataMember()> _
    Public ActiveDiscountTypes As Integer

    <DataMember()> _
    Public MemberType As Integer
    <DataMember()> _
    Public MemberClass As Integer
    <DataMember()> _
    Public MemberAge As Integer
    <DataMember()> _
    Public OutsidePoint As Integer
    <DataMember()> _
    Public PrePayment As Boolean
    ''' <summary>
    ''' Holds further RoomInfo objects, each with its own Items and RoomInfoList, so the graph is
    ''' recursive. By default the serializer writes it as a tree: one object added twice is written
    ''' twice, and a cycle makes serialization fail.
    ''' </summary>
    <DataMember()> _
    Public RoomInfoList As List(Of RoomInfo)

    ''' <summary>
    ''' Tax figures are split into a normal and a reduced bracket, each with its own rate, target
    ''' amount and inside and outside tax; they are stored values, and nothing here derives one from
    ''' another.
    ''' </summary>
    <DataMember()> _
    Public EnabledReducedTax As Boolean
    <DataMember()> _
    Public NormalTaxRate As Integer
    <DataMember()> _
    Public NormalTaxTargetAmount As Integer
    <DataMember()> _
    Public NormalInsideTax As Integer
    <DataMember()> _
    Public NormalOutsideTax As Integer
    <DataMember()> _
    Public ReducedTaxRate As Integer
    <DataMember()> _
    Public ReducedTaxTargetAmount As Integer
    <DataMember()> _
    Public ReducedInsideTax As Integer
    <DataMember()> _
    Public ReducedOutsideTax As Integer
    <DataMember()> _
    Public NormalTaxInsideTarget As Integer
    <DataMember()> _
    Public NormalTaxOutsideTarget As Integer

    <DataMember()> _
    Public RoomTaxType As Integer

    <DataMember()> _
    Public NonMember As Boolean

    <DataMember()> _
    Public CouponCode As Integer
    <DataMember()> _
    Public CouponName As String

    <DataMember()> _
    Public CouponID As String
End Class

''' <summary>
''' One billed line listed in RoomInfo.Items; Amount and Price are separate fields, so any line
''' total is computed by the consumer.
''' </summary>
<DataContract()> _
Public Class OrderItem
    <DataMember()> _
    Public Name As String
    <DataMember()> _
    Public Amount As Integer
    <DataMember()> _
    Public Price As Integer
    <DataMember()> _
    Public Time As DateTime
    <DataMember()> _
    Public TaxType As Integer
    <DataMember()> _
    Public ApplyReducedTax As Boolean
    <DataMember()> _
    Public BathTax As Integer

    <DataMember()> _
    Public ItemType As Integer
End Class

''' <summary>
''' No member ties ChangedAmount to ReceivedAmount, so any check between them happens outside this
''' type.
''' </summary>
<DataContract()> _
Public Class PaymentDetails
    <DataMember()> _
    Public PaymentMethod As Integer
    <DataMember()> _
    Public ReceivedAmount As Integer
    <DataMember()> _
    Public ChangedAmount As Integer
End Class

''' <summary>
''' Like RoomInfo, declares its own ResultCode and ResultMessage instead of inheriting
''' ServiceResult.
''' </summary>
<DataContract()> _
Public Class PaymentResult
    <DataMember()> _
    Public ResultCode As Integer
    <DataMember()> _
    Public ResultMessage As String

    <DataMember()> _
    Public SlipNo As Integer

    <DataMember()> _
    Public Message1 As String
    <DataMember()> _
    Public Message2 As String
    ''' <summary>
    ''' Receipt text travels as arrays of lines, and each array can arrive as Nothing.
    ''' </summary>
    <DataMember()> _
    Public ReceiptHeaderMessages() As String
    <DataMember()> _
    Public ReceiptFooterMessages() As String

    <DataMember()> _
    Public ReceiptAd1Messages() As String
    <DataMember()> _
    Public ReceiptAd2Messages() As String
    <DataMember()> _
    Public ReceiptAd3Messages() As String

    ''' <summary>
    ''' SlipNoList is a single String beside the Integer SlipNo.
    ''' </summary>
    <DataMember()> _
    Public SlipNoList As String

    <DataMember()> _
    Public MemberPointsUsed As Integer
    <DataMember()> _
    Public MemberPointsGain As Integer
    <DataMember()> _
    Public MemberPointsBalance As Integer
    <DataMember()> _
    Public ReceiptNo As Integer
    <DataMember()> _
    Public CanIssueRyoshusho As Boolean
    <DataMember()> _
    Public ReceiptData As String
End Class

''' <summary>
''' Members of a base contract are serialized before those of the derived class, and a derived
''' instance sent where ServiceResult is declared needs the derived type known to the serializer.
''' </summary>
<DataContract()> _
Public Class ServiceResult
    <DataMember()> _
    Public ResultCode As Integer
    <DataMember()> _
    Public ResultMessage As String
End Class

''' <summary>
''' Every member except TransactionDate, ChargeAmount and CATType is a String, so SlipNo keeps
''' leading zeros as sent, unlike the Integer SlipNo in PaymentResult.
''' </summary>
<DataContract()> _
Public Class CreditPaymentInfo
    <DataMember()> _
    Public SequenceNo As String
    <DataMember()> _
    Public TransactionDate As DateTime
    <DataMember()> _
    Public TerminalNo As String
    <DataMember()> _
    Public TransactionType As String
    <DataMember()> _
    Public SlipNo As String
    <DataMember()> _
    Public ChargeAmount As Integer
    <DataMember()> _
    Public CardCompanyName As String
    <DataMember()> _
    Public MemberCode As String
    <DataMember()> _
    Public AuthNo As String
    <DataMember()> _
    Public KID As String
    <DataMember()> _
    Public CATType As Integer
End Class

''' <summary>
''' Code and Number are Integer here, while RoomInfo and CheckinInfo carry the room number as a
''' String, so matching rooms across these types needs a conversion.
''' </summary>
<DataContract()> _
Public Class RoomStat
    <DataMember()> Public Code As Integer
    <DataMember()> Public Number As Integer
    <DataMember()> Public Name As String
    <DataMember()> Public Status As Integer

    <DataMember()> Public Booking As Boolean
    <DataMember()> Public BookingTime As DateTime
End Class

''' <summary>
''' Inherits ResultCode and ResultMessage, so a MemberInfo can be returned with only those fields
''' filled.
''' </summary>
<DataContract()> _
Public Class MemberInfo
    Inherits ServiceResult

    <DataMember()> _
    Public Name As String
    <DataMember()> _
    Public Gender As String
    <DataMember()> _
    Public Expiration As DateTime
    <DataMember()> _
    Public IsValid As Boolean
    <DataMember()> _
    Public PointAvailable As Integer
    <DataMember()> _
    Public Age As Integer
    <DataMember()> _
    Public ServerTime As DateTime
    <DataMember()> _
    Public NeedsExtension As Boolean
End Class

''' <summary>
''' Has no result fields. The four guest-type counts and TotalNumberOfGuests are independent fields,
''' and nothing here makes the total equal their sum; CouponCode is a String here but an Integer in
''' RoomInfo.
''' </summary>
<DataContract()> _
Public Class CheckinInfo

    <DataMember()> _
    Public RoomNumber As String

    <DataMember()> _
    Public NumberOfGuestType1 As Integer

    <DataMember()> _
    Public NumberOfGuestType2 As Integer

    <DataMember()> _
    Public NumberOfGuestType3 As Integer

    <DataMember()> _
    Public NumberOfGuestType4 As Integer

    <DataMember()> _
    Public TotalNumberOfGuests As Integer

    <DataMember()> _
    Public RoomCourseID As Integer

    <DataMember()> _
    Public TimeInHhmm As Integer

    <DataMember()> _
    Public MemberCode As String

    <DataMember()> _
    Public CouponCode As String

    <DataMember()> _
    Public GuestName As String

    <DataMember()> _
    Public CourseData As String

    <DataMember()> _
    Public PlanCode As Integer

    <DataMember()> _
    Public Option1 As Integer

    <DataMember()> _
    Public Option2 As Integer

    <DataMember()> _
    Public Option3 As Integer

    <DataMember()> _
    Public Option4 As Integer

    <DataMember()> _
    Public CheckInType As Integer

    <DataMember()> _
    Public Limit As Boolean

    <DataMember()> _
    Public LimitTime As Date

    <DataMember()> _
    Public ExtendMembership As Boolean

    <DataMember()> _
    Public TimeInHhmmBefor As Integer

End Class

''' <summary>
''' Date in Visual Basic is the same type as DateTime, so these fields serialize exactly like the
''' DateTime fields of RoomInfo.
''' </summary>
<DataContract()> _
Public Class CheckinResult
    Inherits ServiceResult

    <DataMember()> Public RoomNo As String
    <DataMember()> Public RoomName As String
    <DataMember()> Public CheckinTime As Date
    <DataMember()> Public CheckoutTime As Date
    <DataMember()> Public StayingTime As TimeSpan
    <DataMember()> Public NumberOfGuest As Integer
    <DataMember()> Public GuestID As Integer

    <DataMember()> Public FooterMessages() As String

End Class

''' <summary>
''' Carries one whole file in memory.
''' </summary>
<DataContract()> _
Public Class FileTransfer
    Inherits ServiceResult

    <DataMember()> Public Filename As String
    <DataMember()> Public LastWriteTime As DateTime
    ''' <summary>
    ''' The serializer writes a byte array as base64, so a 3,000-byte file becomes 4,000 characters,
    ''' and the binding's message-size limits apply to the result.
    ''' </summary>
    <DataMember()> Public Content As Byte()
End Class

''' <summary>
''' Inherits the result fields and lists files as an array of UpdateFileInfo entries.
''' </summary>
<DataContract()> _
Public Class FileList
    Inherits ServiceResult
    <DataMember()> Public Item() As UpdateFileInfo
End Class

<DataContract()> _
Public Class UpdateFileInfo
    <DataMember()> Public Name As String
    ''' <summary>
    ''' Integer length caps a reported file size at 2,147,483,647 bytes.
    ''' </summary>
    <DataMember()> Public Length As Integer
    <DataMember()> Public LastUpdate As DateTime
End Class

''' <summary>
''' RoomsOccupied and VacantRooms are separate fields, and nothing here keeps them consistent.
''' </summary>
<DataContract()> _
Public Class StoreInfo
    Inherits ServiceResult

    <DataMember()> Public RoomsOccupied As Boolean
    <DataMember()> Public VacantRooms As Integer
    <DataMember()> Public MasterLastUpdated As DateTime
End Class

''' <summary>
''' Does not inherit ServiceResult and has no result fields; ClerkID is Int64 and CollectCounts is
''' one String.
''' </summary>
<DataContract()> _
Public Class DailyClosingInfo
    <DataMember()> Public TotalDepositAmount As Integer
    <DataMember()> Public TotalWithdrawAmount As Integer
    <DataMember()> Public CollectCounts As String
    <DataMember()> Public TotalSales As Integer
    <DataMember()> Public ExpectedCashAmount As Integer
    <DataMember()> Public ActualCashAmount As Integer
    <DataMember()> Public ClerkID As Int64
End Class

''' <summary>
''' Wraps a GuestInfo rather than inheriting from it, and Info is a reference member that can arrive
''' as Nothing.
''' </summary>
<DataContract()> _
Public Class VerifyCardResult
    Inherits ServiceResult

    <DataMember()> Public Info As GuestInfo
End Class

<DataContract()> _
Public Class GuestInfo

    <DataMember()> _
    Public ICCardID As String

    <DataMember()> _
    Public Code As String

    <DataMember()> _
    Public GuestName As String

End Class

''' <summary>
''' MemberCD is Int64 while MemberCode elsewhere in this file is a String, so values passed between
''' them need conversion.
''' </summary>
<DataContract()> _
Public Class TV_SalesData
    <DataMember()> Public MemberCD As Int64
    <DataMember()> Public SlipNumber As Integer
    <DataMember()> Public TotalAmount As Integer
    <DataMember()> Public PaymentType As Integer
    <DataMember()> Public InsertedCash As Integer
    <DataMember()> Public ChangeCash As Integer
    <DataMember()> Public Details() As TV_SalesDetail
End Class

<DataContract()> _
Public Class TV_SalesDetail
    <DataMember()> Public BandNumber As Integer
    <DataMember()> Public ItemCode As Integer
    <DataMember()> Public Amount As Integer
    <DataMember()> Public Price As Integer
    <DataMember()> Public SerialNumber As Integer
End Class

''' <summary>
''' Declares result fields of the same shape as ServiceResult instead of inheriting it.
''' </summary>
Public Class TV_SalesInfo
    <DataMember()> Public ResultCode As Integer
    <DataMember()> Public ResultMessage As String

    <DataMember()> Public MemberCD As Int64
    <DataMember()> Public PointGain As Integer
    <DataMember()> Public AvailablePoints As Integer
End Class

<DataContract()> _
Public Class OrderData

    <DataMember()> Public RoomNumber As String

    <DataMember()> Public OrderID As Integer
    <DataMember()> Public Details As OrderDetail()
End Class

<DataContract()> _
Public Class OrderDetail
    ''' <summary>
    ''' ItemCode is Int64 here but Integer in TV_SalesDetail, so a code above 2,147,483,647 copied
    ''' from this type into that one overflows.
    ''' </summary>
    <DataMember()> Public ItemCode As Int64
    <DataMember()> Public Amount As Integer
    <DataMember()> Public Price As Integer
    <DataMember()> Public SetA As Integer
    <DataMember()> Public SetB As Integer
    <DataMember()> Public SetC As Integer
    <DataMember()> Public SetD As Integer
    <DataMember()> Public SetE As Integer
End Class

''' <summary>
''' Versions are Double, so 1.10 and 1.1 are the same value and cannot be told apart.
''' </summary>
<DataContract()> _
Public Class VersionInfo
    <DataMember()> Public PMHostVersion As Double
    <DataMember()> Public MagicVersion As Double
    <DataMember()> Public SystemType As String
End Class

''' <summary>
''' The four CorpName lines are fixed fields rather than an array, so adding a fifth changes the
''' contract.
''' </summary>
<DataContract()> _
Public Class RyoshushoInfo
    Inherits ServiceResult
    <DataMember()> _
    Public RyoshushoNo As Integer
    <DataMember()> _
    Public TaxAmount As Integer
    <DataMember()> _
    Public TotalBathTax As Integer
    <DataMember()> _
    Public ToName As String
    <DataMember()> _
    Public Proviso As String
    <DataMember()> _
    Public CorpName1 As String
    <DataMember()> _
    Public CorpName2 As String
    <DataMember()> _
    Public CorpName3 As String
    <DataMember()> _
    Public CorpName4 As String
End Class
