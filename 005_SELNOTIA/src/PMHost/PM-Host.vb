' Defines the data contracts exchanged under the PMHost contract namespace: an order with its line
' items, a check-in request and a daily closing summary. Each class is a plain property bag.
' DataContractSerializer moves its values through the DataMember properties, while a formatter
' that honours Serializable moves them through the backing fields. Every DataMember setter stores
' the new value and raises PropertyChanged only when the value differs, so bound views refresh
' once per real change. ExtensionData keeps elements the receiver could not map, so they are
' written back unchanged when the same object is sent again. No class holds shared state or needs
' its members set in any particular order.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace PMHost

#Region "DataContract"

    ''' <summary>
    ''' Order serialized as OrderData. The DataContract Name and Namespace strings are its identity
    ''' on the wire: renaming the VB class changes nothing sent, but editing either string means the
    ''' payload no longer matches what the other side expects. DebuggerStepThrough makes the
    ''' debugger step over these accessors, so a breakpoint must be placed inside one to stop there.
    ''' </summary>
    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="OrderData", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")>
    Public Class OrderData
        Inherits Object
        Implements IExtensibleDataObject, INotifyPropertyChanged

        ''' <summary>
        ''' NonSerialized keeps this out of formatters that honour Serializable. Unknown elements
        ''' therefore survive a DataContractSerializer round trip but are dropped when the object is
        ''' copied by such a formatter.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets a Serializable-style formatter read a stream that lacks this field
        ''' without failing. The field then keeps its default: Nothing for this array, and 0 or
        ''' Nothing for the fields below.
        ''' </summary>
        <OptionalField()>
        Private DetailsField As OrderDetail()

        <OptionalField()>
        Private OrderIDField As Integer

        <OptionalField()>
        Private RoomNumberField As String

        ''' <summary>
        ''' DataContractSerializer fills this with elements it could not map to a DataMember and
        ''' emits them again on the next write. Assigning it raises no PropertyChanged, because it
        ''' is not a member of the contract itself.
        ''' </summary>
        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Line items of the order, with change detection by reference. Assigning a new array
        ''' raises "Details" even if its contents match the old one. Editing elements of the current
        ''' array in place raises nothing, so a caller that needs a notification must assign a fresh
        ''' array. Setting Nothing when the field is already Nothing raises nothing, because
        ''' ReferenceEquals(Nothing, Nothing) is True.
        ''' </summary>
        <DataMember()>
        Public Property Details() As OrderDetail()
            Get
                Return Me.DetailsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DetailsField, value) <> True) Then
                    Me.DetailsField = value
                    Me.RaisePropertyChanged("Details")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Compared by value through Integer.Equals. Setting 5 when the field holds 0 stores it and
        ''' raises "OrderID" once; setting 5 again changes nothing and raises nothing.
        ''' </summary>
        <DataMember()>
        Public Property OrderID() As Integer
            Get
                Return Me.OrderIDField
            End Get
            Set
                If (Me.OrderIDField.Equals(value) <> True) Then
                    Me.OrderIDField = value
                    Me.RaisePropertyChanged("OrderID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Strings are compared by reference, not by content. Assigning an equal string built at
        ''' run time, for example by concatenation, still raises "RoomNumber". Assigning the very
        ''' same instance, such as the same literal twice, does not.
        ''' </summary>
        <DataMember()>
        Public Property RoomNumber() As String
            Get
                Return Me.RoomNumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RoomNumberField, value) <> True) Then
                    Me.RoomNumberField = value
                    Me.RaisePropertyChanged("RoomNumber")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Raised only after the backing field is updated, so a handler reading the property sees
        ''' the new value. It fires on whichever thread ran the setter.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Each setter passes its property name as a literal string. Renaming a property without
        ''' updating that literal leaves listeners waiting on a name that is never raised.
        ''' RaiseEvent does nothing when no handler is attached, so setting properties on an unbound
        ''' instance has no side effects.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

    ''' <summary>
    ''' One line item of an order, carried inside OrderData.Details and serialized as OrderDetail
    ''' under the same contract namespace and with the same change-checked setters.
    ''' </summary>
    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="OrderDetail", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")>
    Public Class OrderDetail
        Inherits Object
        Implements IExtensibleDataObject, INotifyPropertyChanged

        ''' <summary>
        ''' Same role as in OrderData: NonSerialized, so only a DataContractSerializer round trip
        ''' preserves unknown elements of a detail.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        <OptionalField()>
        Private AmountField As Integer

        ''' <summary>
        ''' ItemCode is Long while every other member of this class is Integer, so codes above
        ''' Integer.MaxValue (2147483647) fit here but would overflow if copied into an Integer.
        ''' </summary>
        <OptionalField()>
        Private ItemCodeField As Long

        <OptionalField()>
        Private PriceField As Integer

        <OptionalField()>
        Private SetAField As Integer

        <OptionalField()>
        Private SetBField As Integer

        <OptionalField()>
        Private SetCField As Integer

        <OptionalField()>
        Private SetDField As Integer

        <OptionalField()>
        Private SetEField As Integer

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' Amount and Price are stored independently, and no line total is derived in this class.
        ''' Setting Amount to 0 on a new detail raises nothing, because the field already holds its
        ''' default of 0.
        ''' </summary>
        <DataMember()>
        Public Property Amount() As Integer
            Get
                Return Me.AmountField
            End Get
            Set
                If (Me.AmountField.Equals(value) <> True) Then
                    Me.AmountField = value
                    Me.RaisePropertyChanged("Amount")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ItemCode() As Long
            Get
                Return Me.ItemCodeField
            End Get
            Set
                If (Me.ItemCodeField.Equals(value) <> True) Then
                    Me.ItemCodeField = value
                    Me.RaisePropertyChanged("ItemCode")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Price() As Integer
            Get
                Return Me.PriceField
            End Get
            Set
                If (Me.PriceField.Equals(value) <> True) Then
                    Me.PriceField = value
                    Me.RaisePropertyChanged("Price")
                End If
            End Set
        End Property

        ''' <summary>
        ''' SetA through SetE are independent Integers with the same pattern. Each raises only its
        ''' own name, so a listener watching "SetA" hears nothing when SetB changes.
        ''' </summary>
        <DataMember()>
        Public Property SetA() As Integer
            Get
                Return Me.SetAField
            End Get
            Set
                If (Me.SetAField.Equals(value) <> True) Then
                    Me.SetAField = value
                    Me.RaisePropertyChanged("SetA")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property SetB() As Integer
            Get
                Return Me.SetBField
            End Get
            Set
                If (Me.SetBField.Equals(value) <> True) Then
                    Me.SetBField = value
                    Me.RaisePropertyChanged("SetB")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property SetC() As Integer
            Get
                Return Me.SetCField
            End Get
            Set
                If (Me.SetCField.Equals(value) <> True) Then
                    Me.SetCField = value
                    Me.RaisePropertyChanged("SetC")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property SetD() As Integer
            Get
                Return Me.SetDField
            End Get
            Set
                If (Me.SetDField.Equals(value) <> True) Then
                    Me.SetDField = value
                    Me.RaisePropertyChanged("SetD")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property SetE() As Integer
            Get
                Return Me.SetEField
            End Get
            Set
                If (Me.SetEField.Equals(value) <> True) Then
                    Me.SetEField = value
                    Me.RaisePropertyChanged("SetE")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each contract class declares its own event and raiser rather than sharing a base class.
        ''' A change to the notification pattern must therefore be repeated in all four classes.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

    ''' <summary>
    ''' Check-in request serialized as CheckinInfo. No DataMember sets IsRequired, so a message that
    ''' omits a member leaves that property at its default: 0, False, Nothing, or Date.MinValue for
    ''' LimitTime.
    ''' </summary>
    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="CheckinInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")>
    Public Class CheckinInfo
        Inherits Object
        Implements IExtensibleDataObject, INotifyPropertyChanged

        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' CheckInType, PlanCode, RoomCourseID and Option1 to Option4 are raw Integers, not enums.
        ''' Any Integer value is accepted, stored and serialized unchanged, with no range check.
        ''' </summary>
        <OptionalField()>
        Private CheckInTypeField As Integer

        <OptionalField()>
        Private CouponCodeField As String

        <OptionalField()>
        Private CourseDataField As String

        <OptionalField()>
        Private ExtendMembershipField As Boolean

        <OptionalField()>
        Private GuestNameField As String

        <OptionalField()>
        Private LimitField As Boolean

        <OptionalField()>
        Private LimitTimeField As Date

        <OptionalField()>
        Private MemberCodeField As String

        ''' <summary>
        ''' The four guest-type counts and TotalNumberOfGuests are separate fields, and no setter
        ''' recomputes the total from the counts. A caller changing a count must also set
        ''' TotalNumberOfGuests itself if the two are to agree.
        ''' </summary>
        <OptionalField()>
        Private NumberOfGuestType1Field As Integer

        <OptionalField()>
        Private NumberOfGuestType2Field As Integer

        <OptionalField()>
        Private NumberOfGuestType3Field As Integer

        <OptionalField()>
        Private NumberOfGuestType4Field As Integer

        <OptionalField()>
        Private Option1Field As Integer

        <OptionalField()>
        Private Option2Field As Integer

        <OptionalField()>
        Private Option3Field As Integer

        <OptionalField()>
        Private Option4Field As Integer

        <OptionalField()>
        Private PlanCodeField As Integer

        <OptionalField()>
        Private RoomCourseIDField As Integer

        <OptionalField()>
        Private RoomNumberField As String

        ''' <summary>
        ''' TimeInHhmm and TimeInHhmmBefor are plain Integers with no validation, so any Integer is
        ''' stored and sent exactly as given.
        ''' </summary>
        <OptionalField()>
        Private TimeInHhmmField As Integer

        <OptionalField()>
        Private TimeInHhmmBeforField As Integer

        <OptionalField()>
        Private TotalNumberOfGuestsField As Integer

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <DataMember()>
        Public Property CheckInType() As Integer
            Get
                Return Me.CheckInTypeField
            End Get
            Set
                If (Me.CheckInTypeField.Equals(value) <> True) Then
                    Me.CheckInTypeField = value
                    Me.RaisePropertyChanged("CheckInType")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property CouponCode() As String
            Get
                Return Me.CouponCodeField
            End Get
            Set
                ' Like every String member here, change detection is by reference. Going from
                ' Nothing to Nothing raises nothing, while going from Nothing to any string
                ' instance raises "CouponCode".
                If (Object.ReferenceEquals(Me.CouponCodeField, value) <> True) Then
                    Me.CouponCodeField = value
                    Me.RaisePropertyChanged("CouponCode")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property CourseData() As String
            Get
                Return Me.CourseDataField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CourseDataField, value) <> True) Then
                    Me.CourseDataField = value
                    Me.RaisePropertyChanged("CourseData")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Because Boolean members default to False, a message that omits ExtendMembership or Limit
        ''' is read as False. The class cannot tell an absent value from an explicit False.
        ''' </summary>
        <DataMember()>
        Public Property ExtendMembership() As Boolean
            Get
                Return Me.ExtendMembershipField
            End Get
            Set
                If (Me.ExtendMembershipField.Equals(value) <> True) Then
                    Me.ExtendMembershipField = value
                    Me.RaisePropertyChanged("ExtendMembership")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property GuestName() As String
            Get
                Return Me.GuestNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.GuestNameField, value) <> True) Then
                    Me.GuestNameField = value
                    Me.RaisePropertyChanged("GuestName")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Limit and LimitTime are independent. Setting Limit to False does not clear LimitTime,
        ''' which keeps whatever was last assigned.
        ''' </summary>
        <DataMember()>
        Public Property Limit() As Boolean
            Get
                Return Me.LimitField
            End Get
            Set
                If (Me.LimitField.Equals(value) <> True) Then
                    Me.LimitField = value
                    Me.RaisePropertyChanged("Limit")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Date.Equals compares only tick counts. Assigning the same instant with a different Kind,
        ''' Local versus Utc, therefore counts as no change: the field keeps its old Kind and no
        ''' event is raised.
        ''' </summary>
        <DataMember()>
        Public Property LimitTime() As Date
            Get
                Return Me.LimitTimeField
            End Get
            Set
                If (Me.LimitTimeField.Equals(value) <> True) Then
                    Me.LimitTimeField = value
                    Me.RaisePropertyChanged("LimitTime")
                End If
            End Set
        End Property

        ''' <summary>
        ''' MemberCode is stored as an opaque String. This class neither trims nor validates it, and
        ''' content-equal strings from different instances still raise "MemberCode".
        ''' </summary>
        <DataMember()>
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

        <DataMember()>
        Public Property NumberOfGuestType1() As Integer
            Get
                Return Me.NumberOfGuestType1Field
            End Get
            Set
                If (Me.NumberOfGuestType1Field.Equals(value) <> True) Then
                    Me.NumberOfGuestType1Field = value
                    Me.RaisePropertyChanged("NumberOfGuestType1")
                End If
            End Set
        End Property

        <DataMember()>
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

        <DataMember()>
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

        <DataMember()>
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

        <DataMember()>
        Public Property Option1() As Integer
            Get
                Return Me.Option1Field
            End Get
            Set
                If (Me.Option1Field.Equals(value) <> True) Then
                    Me.Option1Field = value
                    Me.RaisePropertyChanged("Option1")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Option2() As Integer
            Get
                Return Me.Option2Field
            End Get
            Set
                If (Me.Option2Field.Equals(value) <> True) Then
                    Me.Option2Field = value
                    Me.RaisePropertyChanged("Option2")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Option3() As Integer
            Get
                Return Me.Option3Field
            End Get
            Set
                If (Me.Option3Field.Equals(value) <> True) Then
                    Me.Option3Field = value
                    Me.RaisePropertyChanged("Option3")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property Option4() As Integer
            Get
                Return Me.Option4Field
            End Get
            Set
                If (Me.Option4Field.Equals(value) <> True) Then
                    Me.Option4Field = value
                    Me.RaisePropertyChanged("Option4")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property PlanCode() As Integer
            Get
                Return Me.PlanCodeField
            End Get
            Set
                If (Me.PlanCodeField.Equals(value) <> True) Then
                    Me.PlanCodeField = value
                    Me.RaisePropertyChanged("PlanCode")
                End If
            End Set
        End Property

        <DataMember()>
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

        <DataMember()>
        Public Property RoomNumber() As String
            Get
                Return Me.RoomNumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RoomNumberField, value) <> True) Then
                    Me.RoomNumberField = value
                    Me.RaisePropertyChanged("RoomNumber")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TimeInHhmm() As Integer
            Get
                Return Me.TimeInHhmmField
            End Get
            Set
                If (Me.TimeInHhmmField.Equals(value) <> True) Then
                    Me.TimeInHhmmField = value
                    Me.RaisePropertyChanged("TimeInHhmm")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TimeInHhmmBefor() As Integer
            Get
                Return Me.TimeInHhmmBeforField
            End Get
            Set
                If (Me.TimeInHhmmBeforField.Equals(value) <> True) Then
                    Me.TimeInHhmmBeforField = value
                    Me.RaisePropertyChanged("TimeInHhmmBefor")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Settable on its own like the other members. Changing it raises only
        ''' "TotalNumberOfGuests", never the names of the per-type counts.
        ''' </summary>
        <DataMember()>
        Public Property TotalNumberOfGuests() As Integer
            Get
                Return Me.TotalNumberOfGuestsField
            End Get
            Set
                If (Me.TotalNumberOfGuestsField.Equals(value) <> True) Then
                    Me.TotalNumberOfGuestsField = value
                    Me.RaisePropertyChanged("TotalNumberOfGuests")
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

    ''' <summary>
    ''' End-of-day cash summary serialized as DailyClosingInfo. Every amount is an Integer, so no
    ''' fractional value can be carried and each must lie between -2147483648 and 2147483647.
    ''' </summary>
    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="DailyClosingInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost")>
    Public Class DailyClosingInfo
        Inherits Object
        Implements IExtensibleDataObject, INotifyPropertyChanged

        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' ActualCashAmount and ExpectedCashAmount are both stored exactly as assigned. No
        ''' difference between them is computed or stored in this class.
        ''' </summary>
        <OptionalField()>
        Private ActualCashAmountField As Integer

        ''' <summary>
        ''' ClerkID is Long, unlike the Integer amounts beside it, so it accepts values beyond
        ''' Integer range.
        ''' </summary>
        <OptionalField()>
        Private ClerkIDField As Long

        ''' <summary>
        ''' CollectCounts travels as one opaque String. This class neither parses nor validates it,
        ''' and change detection is by reference as with the other strings.
        ''' </summary>
        <OptionalField()>
        Private CollectCountsField As String

        <OptionalField()>
        Private ExpectedCashAmountField As Integer

        <OptionalField()>
        Private TotalDepositAmountField As Integer

        <OptionalField()>
        Private TotalSalesField As Integer

        <OptionalField()>
        Private TotalWithdrawAmountField As Integer

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <DataMember()>
        Public Property ActualCashAmount() As Integer
            Get
                Return Me.ActualCashAmountField
            End Get
            Set
                If (Me.ActualCashAmountField.Equals(value) <> True) Then
                    Me.ActualCashAmountField = value
                    Me.RaisePropertyChanged("ActualCashAmount")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ClerkID() As Long
            Get
                Return Me.ClerkIDField
            End Get
            Set
                If (Me.ClerkIDField.Equals(value) <> True) Then
                    Me.ClerkIDField = value
                    Me.RaisePropertyChanged("ClerkID")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property CollectCounts() As String
            Get
                Return Me.CollectCountsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CollectCountsField, value) <> True) Then
                    Me.CollectCountsField = value
                    Me.RaisePropertyChanged("CollectCounts")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ExpectedCashAmount() As Integer
            Get
                Return Me.ExpectedCashAmountField
            End Get
            Set
                If (Me.ExpectedCashAmountField.Equals(value) <> True) Then
                    Me.ExpectedCashAmountField = value
                    Me.RaisePropertyChanged("ExpectedCashAmount")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TotalDepositAmount() As Integer
            Get
                Return Me.TotalDepositAmountField
            End Get
            Set
                If (Me.TotalDepositAmountField.Equals(value) <> True) Then
                    Me.TotalDepositAmountField = value
                    Me.RaisePropertyChanged("TotalDepositAmount")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TotalSales() As Integer
            Get
                Return Me.TotalSalesField
            End Get
            Set
                If (Me.TotalSalesField.Equals(value) <> True) Then
                    Me.TotalSalesField = value
                    Me.RaisePropertyChanged("TotalSales")
                End If
            End Set
        End Property

        ''' <summary>
        ''' TotalDepositAmount, TotalSales and TotalWithdrawAmount are independent totals. None is
        ''' summed from OrderDetail values or from the other fields within this class.
        ''' </summary>
        <DataMember()>
        Public Property TotalWithdrawAmount() As Integer
            Get
                Return Me.TotalWithdrawAmountField
            End Get
            Set
                If (Me.TotalWithdrawAmountField.Equals(value) <> True) Then
                    Me.TotalWithdrawAmountField = value
                    Me.RaisePropertyChanged("TotalWithdrawAmount")
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected, so a derived type can raise PropertyChanged for members it adds. Unknown
        ''' names are passed to listeners as given.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

#End Region

End Namespace
