Imports System.Runtime.Serialization

Namespace Global.CounterHost

    ''' <summary>クーポン確認 入力</summary>
    <DataContract()> _
    Public Class CouponInfo
        ''' <summary>
        ''' A DataMember with no Name is sent under its property name, so renaming any property in
        ''' these contracts changes the message that the counter terminals exchange.
        ''' </summary>
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property CouponQR As String
        ''' <summary>
        ''' Without an Order, the serializer writes members in alphabetical order, so moving a
        ''' declaration does not change the message layout.
        ''' </summary>
        <DataMember()> Public Property MemberCode As String
    End Class

    ''' <summary>クーポン確認 結果</summary>
    <DataContract()> _
    Public Class CouponResult
        ''' <summary>
        ''' Every result type in this file except VersionInfo carries this ErrorCode and
        ''' ErrorMessage pair.
        ''' </summary>
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        <DataMember()> Public Property CouponCode As Integer
        <DataMember()> Public Property CouponName As String
    End Class

    ''' <summary>入室 入力</summary>
    <DataContract()> _
    Public Class CheckinInfo
        ''' <summary>
        ''' Here RoomNumber is an Integer, while RoomInfo and RoomInfoResult carry it as a String.
        ''' </summary>
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property RoomNumber As Integer
        <DataMember()> Public Property MemberCode As String
        <DataMember()> Public Property MemberName As String
        <DataMember()> Public Property MemberType As Integer
        <DataMember()> Public Property Underage As Integer
        <DataMember()> Public Property UsageMinutes As Integer
        ''' <summary>
        ''' The four TypeNNumber counts appear in the same form in CheckinInfo, JoinCheckinInfo,
        ''' LeaveCheckoutInfo and RoomInfoResult; no member is marked IsRequired, so a count left
        ''' out of a request deserializes as 0.
        ''' </summary>
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
        <DataMember()> Public Property Course As Integer
        ''' <summary>
        ''' CouponCode has the same Integer type as CouponResult.CouponCode, while CouponID is a
        ''' separate String member.
        ''' </summary>
        <DataMember()> Public Property CouponCode As Integer
        <DataMember()> Public Property CouponID As String
        <DataMember()> Public Property AycdItemCode As String
        <DataMember()> Public Property AycdNumber As Integer
        <DataMember()> Public Property ReservationID As String
        <DataMember()> Public Property PhoneNumber As String
    End Class

    ''' <summary>入室 結果</summary>
    <DataContract()> _
    Public Class CheckinResult
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        ''' <summary>
        ''' The print data travels as plain strings, and the contract puts no format on them.
        ''' </summary>
        <DataMember()> Public Property ReceptionPrePrintData As String
        <DataMember()> Public Property ReceptionAfterPrintData As String
        <DataMember()> Public Property ReceptionQR As String
    End Class

    ''' <summary>追加 入力</summary>
    <DataContract()> _
    Public Class JoinCheckinInfo
        ''' <summary>
        ''' JoinCheckinInfo carries the same room, counts and Aycd items as CheckinInfo, but no
        ''' member, course or coupon data.
        ''' </summary>
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property RoomNumber As Integer
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
        <DataMember()> Public Property AycdItemCode As String
        <DataMember()> Public Property AycdNumber As Integer
    End Class

    ''' <summary>追加 結果</summary>
    <DataContract()> _
    Public Class JoinCheckinResult
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        <DataMember()> Public Property ReceptionPrePrintData As String
        <DataMember()> Public Property ReceptionAfterPrintData As String
        <DataMember()> Public Property ReceptionQR As String
    End Class

    ''' <summary>退室 入力</summary>
    <DataContract()> _
    Public Class LeaveCheckoutInfo
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property RoomNumber As Integer
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
    End Class

    ''' <summary>退室 結果</summary>
    <DataContract()> _
    Public Class LeaveCheckoutResult
        ''' <summary>
        ''' The checkout result carries only the error pair and no print data, unlike the check-in
        ''' results.
        ''' </summary>
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
    End Class

    ''' <summary>部屋情報取得 入力 (RoomNumber が "" なら全部屋)</summary>
    <DataContract()> _
    Public Class RoomInfo
        <DataMember()> Public Property TerminalID As Integer
        ''' <summary>
        ''' RoomNumber is a String so that the empty value can be sent; see the summary.
        ''' </summary>
        <DataMember()> Public Property RoomNumber As String
    End Class

    ''' <summary>部屋情報取得 結果</summary>
    <DataContract()> _
    Public Class RoomInfoList
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        ''' <summary>
        ''' The list has no initializer, so a result built without setting it is sent with a null
        ''' list.
        ''' </summary>
        <DataMember()> Public Property RoomInfos As List(Of RoomInfoResult)
    End Class

    ''' <summary>部屋ごとの状態</summary>
    <DataContract()> _
    Public Class RoomInfoResult
        <DataMember()> Public Property RoomNumber As String
        <DataMember()> Public Property Status As Integer
        ''' <summary>
        ''' The entry and exit times are Strings rather than Dates, so the contract itself puts no
        ''' format on them.
        ''' </summary>
        <DataMember()> Public Property EntryTime As String
        <DataMember()> Public Property UsageMinutes As Integer
        <DataMember()> Public Property ExitTime As String
        <DataMember()> Public Property Type1Number As Integer
        <DataMember()> Public Property Type2Number As Integer
        <DataMember()> Public Property Type3Number As Integer
        <DataMember()> Public Property Type4Number As Integer
        <DataMember()> Public Property Course As Integer
        <DataMember()> Public Property AycdType As String
        <DataMember()> Public Property AycdEndTime As String
    End Class

    ''' <summary>商品情報取得 入力</summary>
    <DataContract()> _
    Public Class ItemInfo
        <DataMember()> Public Property TerminalID As Integer
        <DataMember()> Public Property ItemCode As String
    End Class

    ''' <summary>商品情報取得 結果</summary>
    <DataContract()> _
    Public Class ItemResult
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property ErrorMessage As String
        <DataMember()> Public Property ItemCode As String
        <DataMember()> Public Property ItemName As String
        ''' <summary>
        ''' Price is a whole Integer, and the contract carries no currency or tax split.
        ''' </summary>
        <DataMember()> Public Property Price As Integer
    End Class

    ''' <summary>バージョン情報 (GetVersion で返すだけで、項目を読む呼び出し元はない)</summary>
    <DataContract()> _
    Public Class VersionInfo
    End Class

End Namespace
