' Defines a data contract for one room record that is exchanged with a service. The record is a
' flat set of members: integer amounts, flags, strings, dates, a stay duration, an array of order
' items and a nested array of further room records. Each private field backs one public property.
' The data contract serializer fills the object through those property setters, and callers read
' or change it the same way. Every data-member setter compares the new value with the stored one;
' only when they differ does it store the value and call RaisePropertyChanged, so bound listeners
' can refresh. Members are independent: no setter reads or updates another member, so the code
' needs no order of calls.
Namespace PMHost
    
    ''' <summary>
    ''' These attributes serve two serializers. DataContractAttribute fixes the element name and
    ''' namespace for the data contract serializer. That namespace string must match the other side,
    ''' or incoming elements won't bind and every member stays at its default. SerializableAttribute
    ''' opts the fields into runtime serialization, where the OptionalField and NonSerialized marks
    ''' apply. DebuggerStepThrough makes the debugger step over these accessors. GeneratedCode marks
    ''' the class as tool-generated, so regenerating the service reference replaces hand edits.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="RoomInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"),  _
     System.SerializableAttribute()>  _
    Public Class RoomInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds elements read from the wire that match no data member, so a sender's extra data
        ''' survives a deserialize and serialize round trip. NonSerialized keeps this field out of
        ''' runtime field-based serialization. On that path the extension data is dropped and comes
        ''' back as Nothing.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets runtime deserialization accept a stream that lacks this field instead
        ''' of failing, and the field keeps its default. The same mark sits on every data field, so
        ''' each missing one defaults the same way: 0 for Integer, False for Boolean, Nothing for
        ''' strings and arrays.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActiveDiscountTypesField As Integer
        
        ''' <summary>
        ''' Stored as a whole Integer, so an amount carries no fractional part. This class performs
        ''' no arithmetic on it or on any other amount, so overflow can only come from the caller.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BilledAmountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CanUsePointField As Boolean
        
        ''' <summary>
        ''' A Date field defaults to Date.MinValue when the incoming data omits it. A reader can't
        ''' tell that apart from a value that was sent explicitly.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CheckInField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CheckOutField As Date
        
        ''' <summary>
        ''' This is an Integer while the two coupon fields after it are strings. The declared type
        ''' fixes the wire format, so if one side sends non-numeric text here, that element fails to
        ''' deserialize.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CouponCodeField As Integer
        
        ''' <summary>
        ''' Strings default to Nothing, not to an empty string, when the element is missing, so
        ''' readers of any string member must allow for Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CouponIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CouponNameField As String
        
        ''' <summary>
        ''' Deposit, billed and total amounts are separate fields. Nothing here subtracts a deposit
        ''' from a total or checks that the figures agree.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DepositAmountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EarlyCheckoutField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EnabledReducedTaxField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GuestNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InsideTaxField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsCheckInField As Boolean
        
        ''' <summary>
        ''' Holds the OrderItem elements by reference. The setter and the serializer treat the array
        ''' as a whole, so its length and contents are whatever the last assignment or
        ''' deserialization produced, which may be Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ItemsField() As SELNOTIA.PMHost.OrderItem
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemberAgeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemberClassField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemberCodeField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemberTypeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Message1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Message2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NonMemberField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NormalInsideTaxField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NormalOutsideTaxField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NormalTaxInsideTargetField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NormalTaxOutsideTargetField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NormalTaxRateField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NormalTaxTargetAmountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumberOfGuestType1Field As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumberOfGuestType2Field As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumberOfGuestType3Field As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumberOfGuestType4Field As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OutsidePointField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OutsideTaxField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PointAvailableField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PointBalanceField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PointGainField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PointNotSyncedField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PointUsableField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PointUseField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrePaymentField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReducedInsideTaxField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReducedOutsideTaxField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReducedTaxRateField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReducedTaxTargetAmountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResultCodeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResultMessageField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RoomCourseIDField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RoomCourseNameField As String
        
        ''' <summary>
        ''' Lets one RoomInfo carry further RoomInfo records, so the contract is recursive and the
        ''' nesting depth is set only by the data. A record that listed itself, directly or through
        ''' a child, would form a cycle. The data contract serializer rejects cycles unless
        ''' reference preservation is turned on.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RoomInfoListField() As SELNOTIA.PMHost.RoomInfo
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RoomNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RoomNumberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RoomTaxTypeField As Integer
        
        ''' <summary>
        ''' TimeSpan defaults to TimeSpan.Zero when the element is absent, so a zero duration and a
        ''' missing element look the same.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeStayedField As System.TimeSpan
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalAmountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalDiscountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalFoodChargeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalOtherChargeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalRoomChargeField As Integer
        
        ''' <summary>
        ''' Implements IExtensibleDataObject; the serializer reads and writes this property itself.
        ''' Unlike the data members, its setter has no equality check and raises no PropertyChanged,
        ''' so replacing the extension data is invisible to bound listeners.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Data members here set no Order, Name or IsRequired. Each one travels under its property
        ''' name, and a missing element leaves the field at its default. The data contract
        ''' serializer writes them in alphabetical order, which the declarations already follow.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ActiveDiscountTypes() As Integer
            Get
                Return Me.ActiveDiscountTypesField
            End Get
            Set
                ' Integer.Equals compares values, so assigning the current value again does
                ' nothing. With 3 stored, setting 3 leaves the field alone and raises nothing;
                ' setting 5 stores 5 and raises one event named ActiveDiscountTypes.
                If (Me.ActiveDiscountTypesField.Equals(value) <> True) Then
                    Me.ActiveDiscountTypesField = value
                    ' The string passed must match the property name exactly. A typo would still
                    ' compile, but listeners filtering on the real name would never refresh.
                    Me.RaisePropertyChanged("ActiveDiscountTypes")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BilledAmount() As Integer
            Get
                Return Me.BilledAmountField
            End Get
            Set
                ' The store happens before the raise, so a handler that reads BilledAmount sees
                ' the value just assigned. For example, after a change from 0 to 1200, a handler
                ' reads 1200.
                If (Me.BilledAmountField.Equals(value) <> True) Then
                    Me.BilledAmountField = value
                    ' The deserializer also runs these setters, but no handler can be attached to
                    ' an object the deserializer is still building. So the events raised while
                    ' reading data reach nobody.
                    Me.RaisePropertyChanged("BilledAmount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CanUsePoint() As Boolean
            Get
                Return Me.CanUsePointField
            End Get
            Set
                If (Me.CanUsePointField.Equals(value) <> True) Then
                    Me.CanUsePointField = value
                    ' Handlers run synchronously inside this setter on the caller's thread. If a
                    ' handler throws, the exception reaches the caller after the field has already
                    ' been updated.
                    Me.RaisePropertyChanged("CanUsePoint")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CheckIn() As Date
            Get
                Return Me.CheckInField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Replacing a local time with a
                ' UTC value of the same ticks therefore counts as unchanged and raises nothing,
                ' although the meaning differs.
                If (Me.CheckInField.Equals(value) <> True) Then
                    Me.CheckInField = value
                    Me.RaisePropertyChanged("CheckIn")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CheckOut() As Date
            Get
                Return Me.CheckOutField
            End Get
            Set
                ' The class keeps no rule between CheckIn and CheckOut, so a CheckOut earlier than
                ' CheckIn is stored as given.
                If (Me.CheckOutField.Equals(value) <> True) Then
                    Me.CheckOutField = value
                    Me.RaisePropertyChanged("CheckOut")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CouponCode() As Integer
            Get
                Return Me.CouponCodeField
            End Get
            Set
                If (Me.CouponCodeField.Equals(value) <> True) Then
                    Me.CouponCodeField = value
                    Me.RaisePropertyChanged("CouponCode")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CouponID() As String
            Get
                Return Me.CouponIDField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning a different String
                ' instance with the same characters still stores it and raises CouponID. Assigning
                ' the same instance, or Nothing over Nothing, does nothing.
                If (Object.ReferenceEquals(Me.CouponIDField, value) <> True) Then
                    Me.CouponIDField = value
                    Me.RaisePropertyChanged("CouponID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CouponName() As String
            Get
                Return Me.CouponNameField
            End Get
            Set
                ' Because of the reference check, equal text that comes from separate sources as
                ' separate instances can raise an event for a value that reads the same as before.
                If (Object.ReferenceEquals(Me.CouponNameField, value) <> True) Then
                    Me.CouponNameField = value
                    Me.RaisePropertyChanged("CouponName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DepositAmount() As Integer
            Get
                Return Me.DepositAmountField
            End Get
            Set
                If (Me.DepositAmountField.Equals(value) <> True) Then
                    Me.DepositAmountField = value
                    Me.RaisePropertyChanged("DepositAmount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EarlyCheckout() As Boolean
            Get
                Return Me.EarlyCheckoutField
            End Get
            Set
                If (Me.EarlyCheckoutField.Equals(value) <> True) Then
                    Me.EarlyCheckoutField = value
                    Me.RaisePropertyChanged("EarlyCheckout")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EnabledReducedTax() As Boolean
            Get
                Return Me.EnabledReducedTaxField
            End Get
            Set
                ' This flag and the reduced tax fields are independent. Turning it off does not
                ' clear ReducedInsideTax, ReducedOutsideTax, ReducedTaxRate or
                ' ReducedTaxTargetAmount.
                If (Me.EnabledReducedTaxField.Equals(value) <> True) Then
                    Me.EnabledReducedTaxField = value
                    Me.RaisePropertyChanged("EnabledReducedTax")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GuestName() As String
            Get
                Return Me.GuestNameField
            End Get
            Set
                ' Setting Nothing over an existing name is a change by reference and raises
                ' GuestName, so listeners must handle Nothing.
                If (Object.ReferenceEquals(Me.GuestNameField, value) <> True) Then
                    Me.GuestNameField = value
                    Me.RaisePropertyChanged("GuestName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property InsideTax() As Integer
            Get
                Return Me.InsideTaxField
            End Get
            Set
                ' Each tax amount is stored as it is given. InsideTax is not derived from
                ' NormalInsideTax and ReducedInsideTax here, so any rule that they sum up is kept
                ' by whoever fills the record.
                If (Me.InsideTaxField.Equals(value) <> True) Then
                    Me.InsideTaxField = value
                    Me.RaisePropertyChanged("InsideTax")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IsCheckIn() As Boolean
            Get
                Return Me.IsCheckInField
            End Get
            Set
                ' IsCheckIn and the CheckIn date are separate members, and setting one never
                ' updates the other.
                If (Me.IsCheckInField.Equals(value) <> True) Then
                    Me.IsCheckInField = value
                    Me.RaisePropertyChanged("IsCheckIn")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Items() As SELNOTIA.PMHost.OrderItem()
            Get
                Return Me.ItemsField
            End Get
            Set
                ' Arrays compare by reference. Editing Items in place, such as Items(0) = other,
                ' changes the data without raising anything. Assigning a new array, even one
                ' holding the same elements, raises Items.
                If (Object.ReferenceEquals(Me.ItemsField, value) <> True) Then
                    Me.ItemsField = value
                    Me.RaisePropertyChanged("Items")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MemberAge() As Integer
            Get
                Return Me.MemberAgeField
            End Get
            Set
                ' There is no range check, so negative or implausible values are stored as given.
                ' The same holds for every Integer member.
                If (Me.MemberAgeField.Equals(value) <> True) Then
                    Me.MemberAgeField = value
                    Me.RaisePropertyChanged("MemberAge")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MemberClass() As Integer
            Get
                Return Me.MemberClassField
            End Get
            Set
                If (Me.MemberClassField.Equals(value) <> True) Then
                    Me.MemberClassField = value
                    Me.RaisePropertyChanged("MemberClass")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MemberCode() As String
            Get
                Return Me.MemberCodeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MemberCodeField, value) <> True) Then
                    Me.MemberCodeField = value
                    Me.RaisePropertyChanged("MemberCode")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MemberType() As Integer
            Get
                Return Me.MemberTypeField
            End Get
            Set
                If (Me.MemberTypeField.Equals(value) <> True) Then
                    Me.MemberTypeField = value
                    Me.RaisePropertyChanged("MemberType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Message1() As String
            Get
                Return Me.Message1Field
            End Get
            Set
                ' Message1 and Message2 are plain strings. This class applies no length limit,
                ' trimming or formatting to them.
                If (Object.ReferenceEquals(Me.Message1Field, value) <> True) Then
                    Me.Message1Field = value
                    Me.RaisePropertyChanged("Message1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Message2() As String
            Get
                Return Me.Message2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Message2Field, value) <> True) Then
                    Me.Message2Field = value
                    Me.RaisePropertyChanged("Message2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NonMember() As Boolean
            Get
                Return Me.NonMemberField
            End Get
            Set
                ' NonMember isn't tied to MemberCode, MemberType or MemberClass. A record may set
                ' it together with a member code, and the class won't object.
                If (Me.NonMemberField.Equals(value) <> True) Then
                    Me.NonMemberField = value
                    Me.RaisePropertyChanged("NonMember")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NormalInsideTax() As Integer
            Get
                Return Me.NormalInsideTaxField
            End Get
            Set
                If (Me.NormalInsideTaxField.Equals(value) <> True) Then
                    Me.NormalInsideTaxField = value
                    Me.RaisePropertyChanged("NormalInsideTax")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NormalOutsideTax() As Integer
            Get
                Return Me.NormalOutsideTaxField
            End Get
            Set
                If (Me.NormalOutsideTaxField.Equals(value) <> True) Then
                    Me.NormalOutsideTaxField = value
                    Me.RaisePropertyChanged("NormalOutsideTax")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NormalTaxInsideTarget() As Integer
            Get
                Return Me.NormalTaxInsideTargetField
            End Get
            Set
                ' The target fields are stored independently of NormalTaxTargetAmount. The class
                ' doesn't check that inside plus outside equals the total, so 800 and 300 with a
                ' total of 1000 are accepted.
                If (Me.NormalTaxInsideTargetField.Equals(value) <> True) Then
                    Me.NormalTaxInsideTargetField = value
                    Me.RaisePropertyChanged("NormalTaxInsideTarget")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NormalTaxOutsideTarget() As Integer
            Get
                Return Me.NormalTaxOutsideTargetField
            End Get
            Set
                If (Me.NormalTaxOutsideTargetField.Equals(value) <> True) Then
                    Me.NormalTaxOutsideTargetField = value
                    Me.RaisePropertyChanged("NormalTaxOutsideTarget")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NormalTaxRate() As Integer
            Get
                Return Me.NormalTaxRateField
            End Get
            Set
                ' The rate is an Integer, so a fractional rate can't be held directly. This class
                ' applies no scale or conversion to it.
                If (Me.NormalTaxRateField.Equals(value) <> True) Then
                    Me.NormalTaxRateField = value
                    Me.RaisePropertyChanged("NormalTaxRate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NormalTaxTargetAmount() As Integer
            Get
                Return Me.NormalTaxTargetAmountField
            End Get
            Set
                If (Me.NormalTaxTargetAmountField.Equals(value) <> True) Then
                    Me.NormalTaxTargetAmountField = value
                    Me.RaisePropertyChanged("NormalTaxTargetAmount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumberOfGuestType1() As Integer
            Get
                Return Me.NumberOfGuestType1Field
            End Get
            Set
                ' Each of the four guest counts is its own member and there is no total field. A
                ' caller that needs the total adds them itself; for example, 2, 1, 0 and 0 make 3.
                If (Me.NumberOfGuestType1Field.Equals(value) <> True) Then
                    Me.NumberOfGuestType1Field = value
                    Me.RaisePropertyChanged("NumberOfGuestType1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumberOfGuestType2() As Integer
            Get
                Return Me.NumberOfGuestType2Field
            End Get
            Set
                If (Me.NumberOfGuestType2Field.Equals(value) <> True) Then
                    Me.NumberOfGuestType2Field = value
                    Me.RaisePropertyChanged("NumberOfGuestType2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumberOfGuestType3() As Integer
            Get
                Return Me.NumberOfGuestType3Field
            End Get
            Set
                If (Me.NumberOfGuestType3Field.Equals(value) <> True) Then
                    Me.NumberOfGuestType3Field = value
                    Me.RaisePropertyChanged("NumberOfGuestType3")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumberOfGuestType4() As Integer
            Get
                Return Me.NumberOfGuestType4Field
            End Get
            Set
                If (Me.NumberOfGuestType4Field.Equals(value) <> True) Then
                    Me.NumberOfGuestType4Field = value
                    Me.RaisePropertyChanged("NumberOfGuestType4")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OutsidePoint() As Integer
            Get
                Return Me.OutsidePointField
            End Get
            Set
                If (Me.OutsidePointField.Equals(value) <> True) Then
                    Me.OutsidePointField = value
                    Me.RaisePropertyChanged("OutsidePoint")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OutsideTax() As Integer
            Get
                Return Me.OutsideTaxField
            End Get
            Set
                If (Me.OutsideTaxField.Equals(value) <> True) Then
                    Me.OutsideTaxField = value
                    Me.RaisePropertyChanged("OutsideTax")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PointAvailable() As Integer
            Get
                Return Me.PointAvailableField
            End Get
            Set
                If (Me.PointAvailableField.Equals(value) <> True) Then
                    Me.PointAvailableField = value
                    Me.RaisePropertyChanged("PointAvailable")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PointBalance() As Integer
            Get
                Return Me.PointBalanceField
            End Get
            Set
                If (Me.PointBalanceField.Equals(value) <> True) Then
                    Me.PointBalanceField = value
                    Me.RaisePropertyChanged("PointBalance")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PointGain() As Integer
            Get
                Return Me.PointGainField
            End Get
            Set
                If (Me.PointGainField.Equals(value) <> True) Then
                    Me.PointGainField = value
                    Me.RaisePropertyChanged("PointGain")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PointNotSynced() As Boolean
            Get
                Return Me.PointNotSyncedField
            End Get
            Set
                ' This flag sits beside the point amounts, and clearing it does not change
                ' PointBalance, PointAvailable or any other point field.
                If (Me.PointNotSyncedField.Equals(value) <> True) Then
                    Me.PointNotSyncedField = value
                    Me.RaisePropertyChanged("PointNotSynced")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PointUsable() As Integer
            Get
                Return Me.PointUsableField
            End Get
            Set
                If (Me.PointUsableField.Equals(value) <> True) Then
                    Me.PointUsableField = value
                    Me.RaisePropertyChanged("PointUsable")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PointUse() As Integer
            Get
                Return Me.PointUseField
            End Get
            Set
                ' PointUse is not checked against PointUsable or PointBalance. Setting 500 while
                ' PointUsable is 300 is stored and raises PointUse as usual.
                If (Me.PointUseField.Equals(value) <> True) Then
                    Me.PointUseField = value
                    Me.RaisePropertyChanged("PointUse")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrePayment() As Boolean
            Get
                Return Me.PrePaymentField
            End Get
            Set
                If (Me.PrePaymentField.Equals(value) <> True) Then
                    Me.PrePaymentField = value
                    Me.RaisePropertyChanged("PrePayment")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReducedInsideTax() As Integer
            Get
                Return Me.ReducedInsideTaxField
            End Get
            Set
                If (Me.ReducedInsideTaxField.Equals(value) <> True) Then
                    Me.ReducedInsideTaxField = value
                    Me.RaisePropertyChanged("ReducedInsideTax")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReducedOutsideTax() As Integer
            Get
                Return Me.ReducedOutsideTaxField
            End Get
            Set
                If (Me.ReducedOutsideTaxField.Equals(value) <> True) Then
                    Me.ReducedOutsideTaxField = value
                    Me.RaisePropertyChanged("ReducedOutsideTax")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReducedTaxRate() As Integer
            Get
                Return Me.ReducedTaxRateField
            End Get
            Set
                If (Me.ReducedTaxRateField.Equals(value) <> True) Then
                    Me.ReducedTaxRateField = value
                    Me.RaisePropertyChanged("ReducedTaxRate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReducedTaxTargetAmount() As Integer
            Get
                Return Me.ReducedTaxTargetAmountField
            End Get
            Set
                If (Me.ReducedTaxTargetAmountField.Equals(value) <> True) Then
                    Me.ReducedTaxTargetAmountField = value
                    Me.RaisePropertyChanged("ReducedTaxTargetAmount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ResultCode() As Integer
            Get
                Return Me.ResultCodeField
            End Get
            Set
                ' Nothing here resets ResultMessage when ResultCode changes. If an object is
                ' reused, the two can describe different outcomes.
                If (Me.ResultCodeField.Equals(value) <> True) Then
                    Me.ResultCodeField = value
                    Me.RaisePropertyChanged("ResultCode")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ResultMessage() As String
            Get
                Return Me.ResultMessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ResultMessageField, value) <> True) Then
                    Me.ResultMessageField = value
                    Me.RaisePropertyChanged("ResultMessage")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RoomCourseID() As Integer
            Get
                Return Me.RoomCourseIDField
            End Get
            Set
                If (Me.RoomCourseIDField.Equals(value) <> True) Then
                    Me.RoomCourseIDField = value
                    Me.RaisePropertyChanged("RoomCourseID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RoomCourseName() As String
            Get
                Return Me.RoomCourseNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RoomCourseNameField, value) <> True) Then
                    Me.RoomCourseNameField = value
                    Me.RaisePropertyChanged("RoomCourseName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RoomInfoList() As SELNOTIA.PMHost.RoomInfo()
            Get
                Return Me.RoomInfoListField
            End Get
            Set
                ' As with Items, replacing an element inside RoomInfoList raises nothing on this
                ' object. A nested RoomInfo raises changes only on itself, not on this parent.
                If (Object.ReferenceEquals(Me.RoomInfoListField, value) <> True) Then
                    Me.RoomInfoListField = value
                    Me.RaisePropertyChanged("RoomInfoList")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RoomName() As String
            Get
                Return Me.RoomNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RoomNameField, value) <> True) Then
                    Me.RoomNameField = value
                    Me.RaisePropertyChanged("RoomName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RoomNumber() As String
            Get
                Return Me.RoomNumberField
            End Get
            Set
                ' RoomNumber is a String, so leading zeros and letters survive. For example,
                ' "0101" and "101" are different values.
                If (Object.ReferenceEquals(Me.RoomNumberField, value) <> True) Then
                    Me.RoomNumberField = value
                    Me.RaisePropertyChanged("RoomNumber")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RoomTaxType() As Integer
            Get
                Return Me.RoomTaxTypeField
            End Get
            Set
                If (Me.RoomTaxTypeField.Equals(value) <> True) Then
                    Me.RoomTaxTypeField = value
                    Me.RaisePropertyChanged("RoomTaxType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TimeStayed() As System.TimeSpan
            Get
                Return Me.TimeStayedField
            End Get
            Set
                ' TimeSpan.Equals compares ticks, so a duration recomputed to the same length
                ' raises nothing. TimeStayed isn't derived from CheckIn and CheckOut here; all
                ' three are set independently.
                If (Me.TimeStayedField.Equals(value) <> True) Then
                    Me.TimeStayedField = value
                    Me.RaisePropertyChanged("TimeStayed")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalAmount() As Integer
            Get
                Return Me.TotalAmountField
            End Get
            Set
                ' TotalAmount isn't computed from the room, food and other charges or from the
                ' discount. A caller that changes one of those must set TotalAmount itself, or the
                ' record holds figures that don't add up. Each of those sets raises its own event.
                If (Me.TotalAmountField.Equals(value) <> True) Then
                    Me.TotalAmountField = value
                    Me.RaisePropertyChanged("TotalAmount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalDiscount() As Integer
            Get
                Return Me.TotalDiscountField
            End Get
            Set
                If (Me.TotalDiscountField.Equals(value) <> True) Then
                    Me.TotalDiscountField = value
                    Me.RaisePropertyChanged("TotalDiscount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalFoodCharge() As Integer
            Get
                Return Me.TotalFoodChargeField
            End Get
            Set
                If (Me.TotalFoodChargeField.Equals(value) <> True) Then
                    Me.TotalFoodChargeField = value
                    Me.RaisePropertyChanged("TotalFoodCharge")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalOtherCharge() As Integer
            Get
                Return Me.TotalOtherChargeField
            End Get
            Set
                If (Me.TotalOtherChargeField.Equals(value) <> True) Then
                    Me.TotalOtherChargeField = value
                    Me.RaisePropertyChanged("TotalOtherCharge")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalRoomCharge() As Integer
            Get
                Return Me.TotalRoomChargeField
            End Get
            Set
                If (Me.TotalRoomChargeField.Equals(value) <> True) Then
                    Me.TotalRoomChargeField = value
                    Me.RaisePropertyChanged("TotalRoomCharge")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Visual Basic backs this event with a hidden delegate field that stays Nothing until a
        ''' handler is added. While this object lives, it keeps every subscribed handler's target
        ''' reachable.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so subclasses can raise the event for their own members. RaiseEvent does
        ''' nothing when no handler is attached, so the setters can call it without a check.
        ''' Otherwise it calls each handler in turn on the current thread, with this object as
        ''' sender and a new event-args object per call.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
