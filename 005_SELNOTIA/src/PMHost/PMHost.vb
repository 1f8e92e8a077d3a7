' Defines the data contracts the program exchanges with a service in the PMHost contract
' namespace: order lines, payment results, and a ServiceResult base class with its store,
' check-in, member, card-check and file-transfer variants. Each class is a plain property bag. The
' data contract serializer reads and writes it through its DataMember properties, while the
' <Serializable> and <OptionalField> markings cover runtime serialization of the same backing
' fields. Every setter compares the new value with the old one and raises PropertyChanged only
' when they differ, so bound UI or listeners see real changes only. ServiceResult owns the event
' and RaisePropertyChanged, and its subclasses reuse both instead of declaring their own.
Imports System.Runtime.Serialization
Imports System.ComponentModel

Namespace PMHost
    ''' <summary>
    ''' One line of an order sent to the service. It stands alone and does not derive from
    ''' ServiceResult, so it carries no result code or message. DebuggerStepThrough makes the
    ''' debugger step over its trivial accessors.
    ''' </summary>
    <Serializable, System.Diagnostics.DebuggerStepThrough, _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     DataContractAttribute(Name:="OrderItem", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")> _
    Public Class OrderItem
        Inherits Object
        Implements IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' ExtensionDataObject holds unknown XML members that the data contract serializer kept
        ''' during reading. The field is marked NonSerialized so runtime serialization skips it, and
        ''' data from a newer contract is lost if the object takes that route.
        ''' </summary>
        <NonSerialized> _
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets runtime deserialization accept a stream that lacks this field and
        ''' leave it at its default (0, False, Nothing or Date.MinValue) instead of failing. The
        ''' same holds for every field marked this way below.
        ''' </summary>
        <OptionalField> _
        Private AmountField As Integer

        <OptionalField> _
        Private ApplyReducedTaxField As Boolean

        <OptionalField> _
        Private BathTaxField As Integer

        <OptionalField> _
        Private ItemTypeField As Integer

        <OptionalField> _
        Private NameField As String

        <OptionalField> _
        Private PriceField As Integer

        <OptionalField> _
        Private TaxTypeField As Integer

        <OptionalField> _
        Private TimeField As Date

        ''' <summary>
        ''' Used only by the data contract serializer for round-tripping. The setter raises no
        ''' PropertyChanged because it is not a data member and not a value callers watch.
        ''' </summary>
        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(ByVal value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' The data contract serializer reads and writes through this property, not the field, so
        ''' the member name on the wire is "Amount". Renaming the property changes the contract and
        ''' breaks interop with the service.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property Amount() As Integer
            Get
                Return Me.AmountField
            End Get
            Set(ByVal value As Integer)
                ' Value comparison for Integer. On a new OrderItem, Amount is 0, so setting 0
                ' raises nothing, while setting 3 stores it and raises PropertyChanged with
                ' "Amount". Setting 3 again is then a no-op.
                If Not Me.AmountField.Equals(value) Then
                    Me.AmountField = value
                    Me.RaisePropertyChanged("Amount")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ApplyReducedTax() As Boolean
            Get
                Return Me.ApplyReducedTaxField
            End Get
            Set(ByVal value As Boolean)
                If Not Me.ApplyReducedTaxField.Equals(value) Then
                    Me.ApplyReducedTaxField = value
                    Me.RaisePropertyChanged("ApplyReducedTax")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property BathTax() As Integer
            Get
                Return Me.BathTaxField
            End Get
            Set(ByVal value As Integer)
                If Not Me.BathTaxField.Equals(value) Then
                    Me.BathTaxField = value
                    Me.RaisePropertyChanged("BathTax")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ItemType() As Integer
            Get
                Return Me.ItemTypeField
            End Get
            Set(ByVal value As Integer)
                If Not Me.ItemTypeField.Equals(value) Then
                    Me.ItemTypeField = value
                    Me.RaisePropertyChanged("ItemType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Name is a String, so its setter below compares references, not text.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set(ByVal value As String)
                ' ReferenceEquals compares string identity, not content. Assigning the same
                ' literal twice raises nothing, but an equal string built at runtime (for example
                ' by concatenation) is a different object, so it replaces the field and raises
                ' PropertyChanged even though the text is unchanged.
                If Not Object.ReferenceEquals(Me.NameField, value) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Price and Amount are independent Integers. No total or tax is computed from them in this
        ''' class.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property Price() As Integer
            Get
                Return Me.PriceField
            End Get
            Set(ByVal value As Integer)
                If Not Me.PriceField.Equals(value) Then
                    Me.PriceField = value
                    Me.RaisePropertyChanged("Price")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property TaxType() As Integer
            Get
                Return Me.TaxTypeField
            End Get
            Set(ByVal value As Integer)
                If Not Me.TaxTypeField.Equals(value) Then
                    Me.TaxTypeField = value
                    Me.RaisePropertyChanged("TaxType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Time defaults to Date.MinValue until set. DateTime.Equals compares ticks only, so
        ''' changing only the Kind of an otherwise equal value does not raise PropertyChanged.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property Time() As Date
            Get
                Return Me.TimeField
            End Get
            Set(ByVal value As Date)
                If Not Me.TimeField.Equals(value) Then
                    Me.TimeField = value
                    Me.RaisePropertyChanged("Time")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The event has no subscribers during deserialization, so setter calls made by the
        ''' serializer raise nothing visible. The same holds in each class that declares this event.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The string passed in must match the property name exactly, because binding listeners
        ''' match on it. RaiseEvent does nothing when no handler is attached, so calling this
        ''' without subscribers is harmless.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class


    ''' <summary>
    ''' Result of a payment call. It duplicates ResultCode and ResultMessage itself instead of
    ''' inheriting them from ServiceResult, and it is not in ServiceResult's known-type list. It
    ''' therefore cannot arrive where a ServiceResult is declared.
    ''' </summary>
    <Serializable, System.Diagnostics.DebuggerStepThrough, _
  System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
   DataContractAttribute(Name:="PaymentResult", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")> _
    Public Class PaymentResult
        Inherits Object
        Implements IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Excluded from runtime serialization for the same reason as in OrderItem.
        ''' </summary>
        <NonSerialized> _
        Private extensionDataField As ExtensionDataObject

        <OptionalField> _
        Private CanIssueRyoshushoField As Boolean

        <OptionalField> _
        Private MemberPointsBalanceField As Integer

        <OptionalField> _
        Private MemberPointsGainField As Integer

        <OptionalField> _
        Private MemberPointsUsedField As Integer

        <OptionalField> _
        Private Message1Field As String

        <OptionalField> _
        Private Message2Field As String

        ''' <summary>
        ''' The receipt message members are String arrays that may be Nothing when the service omits
        ''' them, so readers should check before iterating.
        ''' </summary>
        <OptionalField> _
        Private ReceiptAd1MessagesField() As String

        <OptionalField> _
        Private ReceiptAd2MessagesField() As String

        <OptionalField> _
        Private ReceiptAd3MessagesField() As String

        ''' <summary>
        ''' ReceiptData is a single String. Nothing in this class parses or checks its format.
        ''' </summary>
        <OptionalField> _
        Private ReceiptDataField As String

        <OptionalField> _
        Private ReceiptFooterMessagesField() As String

        <OptionalField> _
        Private ReceiptHeaderMessagesField() As String

        <OptionalField> _
        Private ReceiptNoField As Integer

        <OptionalField> _
        Private ResultCodeField As Integer

        <OptionalField> _
        Private ResultMessageField As String

        <OptionalField> _
        Private SlipNoField As Integer

        ''' <summary>
        ''' SlipNoList is a String alongside the Integer SlipNo. This class applies no relation
        ''' between the two.
        ''' </summary>
        <OptionalField> _
        Private SlipNoListField As String

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(ByVal value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property CanIssueRyoshusho() As Boolean
            Get
                Return Me.CanIssueRyoshushoField
            End Get
            Set(ByVal value As Boolean)
                If Not Me.CanIssueRyoshushoField.Equals(value) Then
                    Me.CanIssueRyoshushoField = value
                    Me.RaisePropertyChanged("CanIssueRyoshusho")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property MemberPointsBalance() As Integer
            Get
                Return Me.MemberPointsBalanceField
            End Get
            Set(ByVal value As Integer)
                If Not Me.MemberPointsBalanceField.Equals(value) Then
                    Me.MemberPointsBalanceField = value
                    Me.RaisePropertyChanged("MemberPointsBalance")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property MemberPointsGain() As Integer
            Get
                Return Me.MemberPointsGainField
            End Get
            Set(ByVal value As Integer)
                If Not Me.MemberPointsGainField.Equals(value) Then
                    Me.MemberPointsGainField = value
                    Me.RaisePropertyChanged("MemberPointsGain")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property MemberPointsUsed() As Integer
            Get
                Return Me.MemberPointsUsedField
            End Get
            Set(ByVal value As Integer)
                If Not Me.MemberPointsUsedField.Equals(value) Then
                    Me.MemberPointsUsedField = value
                    Me.RaisePropertyChanged("MemberPointsUsed")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property Message1() As String
            Get
                Return Me.Message1Field
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.Message1Field, value) Then
                    Me.Message1Field = value
                    Me.RaisePropertyChanged("Message1")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property Message2() As String
            Get
                Return Me.Message2Field
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.Message2Field, value) Then
                    Me.Message2Field = value
                    Me.RaisePropertyChanged("Message2")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ReceiptAd1Messages() As String()
            Get
                Return Me.ReceiptAd1MessagesField
            End Get
            Set(ByVal value As String())
                ' Array setters compare references only. Replacing an element inside the current
                ' array raises no PropertyChanged, and listeners are notified only when a
                ' different array instance is assigned.
                If Not Object.ReferenceEquals(Me.ReceiptAd1MessagesField, value) Then
                    Me.ReceiptAd1MessagesField = value
                    Me.RaisePropertyChanged("ReceiptAd1Messages")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ReceiptAd2Messages() As String()
            Get
                Return Me.ReceiptAd2MessagesField
            End Get
            Set(ByVal value As String())
                If Not Object.ReferenceEquals(Me.ReceiptAd2MessagesField, value) Then
                    Me.ReceiptAd2MessagesField = value
                    Me.RaisePropertyChanged("ReceiptAd2Messages")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ReceiptAd3Messages() As String()
            Get
                Return Me.ReceiptAd3MessagesField
            End Get
            Set(ByVal value As String())
                If Not Object.ReferenceEquals(Me.ReceiptAd3MessagesField, value) Then
                    Me.ReceiptAd3MessagesField = value
                    Me.RaisePropertyChanged("ReceiptAd3Messages")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ReceiptData() As String
            Get
                Return Me.ReceiptDataField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.ReceiptDataField, value) Then
                    Me.ReceiptDataField = value
                    Me.RaisePropertyChanged("ReceiptData")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ReceiptFooterMessages() As String()
            Get
                Return Me.ReceiptFooterMessagesField
            End Get
            Set(ByVal value As String())
                If Not Object.ReferenceEquals(Me.ReceiptFooterMessagesField, value) Then
                    Me.ReceiptFooterMessagesField = value
                    Me.RaisePropertyChanged("ReceiptFooterMessages")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ReceiptHeaderMessages() As String()
            Get
                Return Me.ReceiptHeaderMessagesField
            End Get
            Set(ByVal value As String())
                If Not Object.ReferenceEquals(Me.ReceiptHeaderMessagesField, value) Then
                    Me.ReceiptHeaderMessagesField = value
                    Me.RaisePropertyChanged("ReceiptHeaderMessages")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ReceiptNo() As Integer
            Get
                Return Me.ReceiptNoField
            End Get
            Set(ByVal value As Integer)
                If Not Me.ReceiptNoField.Equals(value) Then
                    Me.ReceiptNoField = value
                    Me.RaisePropertyChanged("ReceiptNo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This ResultCode is independent of ServiceResult.ResultCode. Code handling both kinds of
        ''' result has to read it from PaymentResult directly.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property ResultCode() As Integer
            Get
                Return Me.ResultCodeField
            End Get
            Set(ByVal value As Integer)
                If Not Me.ResultCodeField.Equals(value) Then
                    Me.ResultCodeField = value
                    Me.RaisePropertyChanged("ResultCode")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ResultMessage() As String
            Get
                Return Me.ResultMessageField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.ResultMessageField, value) Then
                    Me.ResultMessageField = value
                    Me.RaisePropertyChanged("ResultMessage")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property SlipNo() As Integer
            Get
                Return Me.SlipNoField
            End Get
            Set(ByVal value As Integer)
                If Not Me.SlipNoField.Equals(value) Then
                    Me.SlipNoField = value
                    Me.RaisePropertyChanged("SlipNo")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property SlipNoList() As String
            Get
                Return Me.SlipNoListField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.SlipNoListField, value) Then
                    Me.SlipNoListField = value
                    Me.RaisePropertyChanged("SlipNoList")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class


    ''' <summary>
    ''' Base result for most service replies. Each KnownTypeAttribute lets the data contract
    ''' serializer accept the named subclass where a ServiceResult is declared. Adding a new
    ''' subclass without listing it here makes deserializing that subtype fail.
    ''' </summary>
    <Serializable, System.Diagnostics.DebuggerStepThrough, _
   System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
    DataContractAttribute(Name:="ServiceResult", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
    KnownTypeAttribute(GetType(StoreInfo)), _
    KnownTypeAttribute(GetType(CheckinResult)), _
    KnownTypeAttribute(GetType(MemberInfo)), _
    KnownTypeAttribute(GetType(VerifyCardResult)), _
    KnownTypeAttribute(GetType(FileTransfer)), _
    KnownTypeAttribute(GetType(FileList)), _
    KnownTypeAttribute(GetType(RyoshushoInfo))> _
    Public Class ServiceResult
        Inherits Object
        Implements IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Subclasses inherit this single extension store, so unknown members from any derived
        ''' contract are kept in one place.
        ''' </summary>
        <NonSerialized> _
        Private extensionDataField As ExtensionDataObject

        <OptionalField> _
        Private ResultCodeField As Integer

        <OptionalField> _
        Private ResultMessageField As String

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(ByVal value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Inherited by every known subtype, so callers can check ResultCode on a ServiceResult
        ''' without knowing the concrete class. This class does not assign any meaning to particular
        ''' codes.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property ResultCode() As Integer
            Get
                Return Me.ResultCodeField
            End Get
            Set(ByVal value As Integer)
                If Not Me.ResultCodeField.Equals(value) Then
                    Me.ResultCodeField = value
                    Me.RaisePropertyChanged("ResultCode")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ResultMessage() As String
            Get
                Return Me.ResultMessageField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.ResultMessageField, value) Then
                    Me.ResultMessageField = value
                    Me.RaisePropertyChanged("ResultMessage")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Subclasses declare no event of their own. Their setters raise this one through
        ''' RaisePropertyChanged.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected so derived contracts can raise the shared PropertyChanged event, while outside
        ''' code cannot fire it.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

    ''' <summary>
    ''' ServiceResult variant carrying store-level status. Its setters reuse the base class's
    ''' RaisePropertyChanged, so subscribers to a StoreInfo get these notifications through the
    ''' inherited event.
    ''' </summary>
    <Serializable, System.Diagnostics.DebuggerStepThrough, _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
  DataContractAttribute(Name:="StoreInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")> _
    Public Class StoreInfo
        Inherits ServiceResult

        <OptionalField> _
        Private MasterLastUpdatedField As Date

        <OptionalField> _
        Private RoomsOccupiedField As Boolean

        <OptionalField> _
        Private VacantRoomsField As Integer

        <DataMemberAttribute()> _
        Public Property MasterLastUpdated() As Date
            Get
                Return Me.MasterLastUpdatedField
            End Get
            Set(ByVal value As Date)
                ' MasterLastUpdated starts at Date.MinValue. Assigning Date.MinValue to a fresh
                ' instance therefore raises nothing, because the values compare equal.
                If Not Me.MasterLastUpdatedField.Equals(value) Then
                    Me.MasterLastUpdatedField = value
                    Me.RaisePropertyChanged("MasterLastUpdated")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property RoomsOccupied() As Boolean
            Get
                Return Me.RoomsOccupiedField
            End Get
            Set(ByVal value As Boolean)
                ' RoomsOccupied and VacantRooms are set independently, and this class does not
                ' keep them consistent with each other.
                If Not Me.RoomsOccupiedField.Equals(value) Then
                    Me.RoomsOccupiedField = value
                    Me.RaisePropertyChanged("RoomsOccupied")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property VacantRooms() As Integer
            Get
                Return Me.VacantRoomsField
            End Get
            Set(ByVal value As Integer)
                If Not Me.VacantRoomsField.Equals(value) Then
                    Me.VacantRoomsField = value
                    Me.RaisePropertyChanged("VacantRooms")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' ServiceResult variant for a check-in reply. It carries times, room and guest fields plus
    ''' footer message lines.
    ''' </summary>
    <Serializable, System.Diagnostics.DebuggerStepThrough, _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
  DataContractAttribute(Name:="CheckinResult", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")> _
    Public Class CheckinResult
        Inherits ServiceResult

        <OptionalField> _
        Private CheckinTimeField As Date

        <OptionalField> _
        Private CheckoutTimeField As Date

        ''' <summary>
        ''' Array member, compared by reference in its setter like the receipt arrays in
        ''' PaymentResult.
        ''' </summary>
        <OptionalField> _
        Private FooterMessagesField() As String

        <OptionalField> _
        Private GuestIDField As Integer

        <OptionalField> _
        Private NumberOfGuestField As Integer

        <OptionalField> _
        Private RoomNameField As String

        ''' <summary>
        ''' RoomNo is a String, not an Integer, so it can hold non-numeric room identifiers exactly
        ''' as the service sends them.
        ''' </summary>
        <OptionalField> _
        Private RoomNoField As String

        ''' <summary>
        ''' StayingTime is a TimeSpan stored as sent. It is not derived from CheckinTime and
        ''' CheckoutTime here.
        ''' </summary>
        <OptionalField> _
        Private StayingTimeField As TimeSpan

        <DataMemberAttribute()> _
        Public Property CheckinTime() As Date
            Get
                Return Me.CheckinTimeField
            End Get
            Set(ByVal value As Date)
                If Not Me.CheckinTimeField.Equals(value) Then
                    Me.CheckinTimeField = value
                    Me.RaisePropertyChanged("CheckinTime")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property CheckoutTime() As Date
            Get
                Return Me.CheckoutTimeField
            End Get
            Set(ByVal value As Date)
                If Not Me.CheckoutTimeField.Equals(value) Then
                    Me.CheckoutTimeField = value
                    Me.RaisePropertyChanged("CheckoutTime")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property FooterMessages() As String()
            Get
                Return Me.FooterMessagesField
            End Get
            Set(ByVal value As String())
                If Not Object.ReferenceEquals(Me.FooterMessagesField, value) Then
                    Me.FooterMessagesField = value
                    Me.RaisePropertyChanged("FooterMessages")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property GuestID() As Integer
            Get
                Return Me.GuestIDField
            End Get
            Set(ByVal value As Integer)
                If Not Me.GuestIDField.Equals(value) Then
                    Me.GuestIDField = value
                    Me.RaisePropertyChanged("GuestID")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property NumberOfGuest() As Integer
            Get
                Return Me.NumberOfGuestField
            End Get
            Set(ByVal value As Integer)
                If Not Me.NumberOfGuestField.Equals(value) Then
                    Me.NumberOfGuestField = value
                    Me.RaisePropertyChanged("NumberOfGuest")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property RoomName() As String
            Get
                Return Me.RoomNameField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.RoomNameField, value) Then
                    Me.RoomNameField = value
                    Me.RaisePropertyChanged("RoomName")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property RoomNo() As String
            Get
                Return Me.RoomNoField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.RoomNoField, value) Then
                    Me.RoomNoField = value
                    Me.RaisePropertyChanged("RoomNo")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property StayingTime() As TimeSpan
            Get
                Return Me.StayingTimeField
            End Get
            Set(ByVal value As TimeSpan)
                ' TimeSpan.Equals compares ticks. Going from the default zero duration to, say, 90
                ' minutes raises PropertyChanged once, and setting 90 minutes again raises
                ' nothing.
                If Not Me.StayingTimeField.Equals(value) Then
                    Me.StayingTimeField = value
                    Me.RaisePropertyChanged("StayingTime")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' ServiceResult variant describing a member. IsValid and NeedsExtension are plain flags from
    ''' the service; nothing here checks them against Expiration or ServerTime.
    ''' </summary>
    <Serializable, System.Diagnostics.DebuggerStepThrough, _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
  DataContractAttribute(Name:="MemberInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")> _
    Public Class MemberInfo
        Inherits ServiceResult

        <OptionalField> _
        Private AgeField As Integer

        <OptionalField> _
        Private ExpirationField As Date

        <OptionalField> _
        Private GenderField As String

        <OptionalField> _
        Private IsValidField As Boolean

        ''' <summary>
        ''' This Name is unrelated to OrderItem.Name despite the same member name, because each
        ''' class has its own contract name.
        ''' </summary>
        <OptionalField> _
        Private NameField As String

        <OptionalField> _
        Private NeedsExtensionField As Boolean

        <OptionalField> _
        Private PointAvailableField As Integer

        ''' <summary>
        ''' ServerTime is carried separately from the local clock, so comparisons with Expiration
        ''' can use the service's time as sent.
        ''' </summary>
        <OptionalField> _
        Private ServerTimeField As Date

        <DataMemberAttribute()> _
        Public Property Age() As Integer
            Get
                Return Me.AgeField
            End Get
            Set(ByVal value As Integer)
                If Not Me.AgeField.Equals(value) Then
                    Me.AgeField = value
                    Me.RaisePropertyChanged("Age")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property Expiration() As Date
            Get
                Return Me.ExpirationField
            End Get
            Set(ByVal value As Date)
                If Not Me.ExpirationField.Equals(value) Then
                    Me.ExpirationField = value
                    Me.RaisePropertyChanged("Expiration")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property Gender() As String
            Get
                Return Me.GenderField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.GenderField, value) Then
                    Me.GenderField = value
                    Me.RaisePropertyChanged("Gender")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property IsValid() As Boolean
            Get
                Return Me.IsValidField
            End Get
            Set(ByVal value As Boolean)
                If Not Me.IsValidField.Equals(value) Then
                    Me.IsValidField = value
                    Me.RaisePropertyChanged("IsValid")
                End If
            End Set
        End Property

        ''' <summary>
        ''' String setter with reference comparison, so an equal but separately built string still
        ''' raises PropertyChanged.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set(ByVal value As String)
                If Not Object.ReferenceEquals(Me.NameField, value) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property NeedsExtension() As Boolean
            Get
                Return Me.NeedsExtensionField
            End Get
            Set(ByVal value As Boolean)
                If Not Me.NeedsExtensionField.Equals(value) Then
                    Me.NeedsExtensionField = value
                    Me.RaisePropertyChanged("NeedsExtension")
                End If
            End Set
        End Property

        ''' <summary>
        ''' PointAvailable is an Integer as received. Nothing here stops negative values or ties it
        ''' to PaymentResult's point members.
        ''' </summary>
        <DataMemberAttribute()> _
        Public Property PointAvailable() As Integer
            Get
                Return Me.PointAvailableField
            End Get
            Set(ByVal value As Integer)
                If Not Me.PointAvailableField.Equals(value) Then
                    Me.PointAvailableField = value
                    Me.RaisePropertyChanged("PointAvailable")
                End If
            End Set
        End Property

        <DataMemberAttribute()> _
        Public Property ServerTime() As Date
            Get
                Return Me.ServerTimeField
            End Get
            Set(ByVal value As Date)
                If Not Me.ServerTimeField.Equals(value) Then
                    Me.ServerTimeField = value
                    Me.RaisePropertyChanged("ServerTime")
                End If
            End Set
        End Property
    End Class


    ''' <summary>
    ''' This class uses implicit line continuation instead of the underscore form above, which has
    ''' the same effect. Its contract name and namespace keep to the same pattern as the other
    ''' classes.
    ''' </summary>
    <Serializable(), System.Diagnostics.DebuggerStepThrough(),
        CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
        DataContractAttribute(Name:="VerifyCardResult", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")>
    Public Class VerifyCardResult
        Inherits ServiceResult

        ''' <summary>
        ''' InfoField holds a GuestInfo reference and is Nothing until the service supplies one or a
        ''' caller assigns it.
        ''' </summary>
        <OptionalField()>
        Private InfoField As GuestInfo

        <DataMemberAttribute()>
        Public Property Info As GuestInfo
            Get
                Return InfoField
            End Get
            Set(value As GuestInfo)
                ' IsNot is a reference comparison for the GuestInfo object. Assigning a different
                ' object with identical contents still raises PropertyChanged, and changes made
                ' inside the current GuestInfo raise nothing here.
                If (InfoField IsNot value) Then
                    InfoField = value
                    RaisePropertyChanged("Info")
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' ServiceResult variant carrying one file as raw bytes together with its name and last write
    ''' time.
    ''' </summary>
    <Serializable(), System.Diagnostics.DebuggerStepThrough(),
     CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
     DataContractAttribute(Name:="FileTransfer", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")>
    Public Class FileTransfer
        Inherits ServiceResult

        ''' <summary>
        ''' The whole file content travels as a single Byte array in the message, so its size is
        ''' limited by the message limits set for the transport.
        ''' </summary>
        <OptionalField()>
        Private ContentField() As Byte

        <OptionalField()>
        Private FilenameField As String

        <OptionalField()>
        Private LastWriteTimeField As Date

        <DataMemberAttribute()>
        Public Property Content() As Byte()
            Get
                Return Me.ContentField
            End Get
            Set(ByVal value() As Byte)
                ' Writing ReferenceEquals(...) <> True is the same as Not ReferenceEquals(...). A
                ' different array instance raises PropertyChanged even if its bytes are identical.
                If (Object.ReferenceEquals(Me.ContentField, value) <> True) Then
                    Me.ContentField = value
                    Me.RaisePropertyChanged("Content")
                End If
            End Set
        End Property

        <DataMemberAttribute()>
        Public Property Filename() As String
            Get
                Return Me.FilenameField
            End Get
            Set(ByVal value As String)
                ' Reference comparison on the file name, matching the String setters elsewhere in
                ' the file.
                If (Object.ReferenceEquals(Me.FilenameField, value) <> True) Then
                    Me.FilenameField = value
                    Me.RaisePropertyChanged("Filename")
                End If
            End Set
        End Property

        <DataMemberAttribute()>
        Public Property LastWriteTime() As Date
            Get
                Return Me.LastWriteTimeField
            End Get
            Set(ByVal value As Date)
                ' Ticks comparison as for other Date members. An unset LastWriteTime stays
                ' Date.MinValue, and readers should treat that as no time given before applying it
                ' to a file on disk.
                If (Me.LastWriteTimeField.Equals(value) <> True) Then
                    Me.LastWriteTimeField = value
                    Me.RaisePropertyChanged("LastWriteTime")
                End If
            End Set
        End Property

    End Class
End Namespace
