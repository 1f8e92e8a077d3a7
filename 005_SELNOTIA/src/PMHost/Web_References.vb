' Declares seven serializable data classes that carry values between this program and a service: a
' file list with each file's name, length and last-update time, guest, card payment, payment
' amount and room status records, and RyoshushoInfo. Each class keeps its values in private
' backing fields and exposes them through properties marked as data members.
' DataContractSerializer reads and writes those properties under the contract name and namespace
' on each class, while formatters that honour SerializableAttribute work on the fields instead.
' Every setter stores a new value and raises PropertyChanged only when it differs from the old
' one. FileList and RyoshushoInfo inherit ServiceResult and use its RaisePropertyChanged, and
' FileList.Item ties the two file types together as an array of UpdateFileInfo.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace PMHost
    ''' <summary>
    ''' The Name and Namespace in DataContractAttribute fix the wire identity, so renaming the VB
    ''' class leaves the contract unchanged. Changing those two strings makes the type unreadable to
    ''' a peer that still expects the old ones. DebuggerStepThrough makes the debugger step over
    ''' these members instead of into them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="FileList", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
     System.SerializableAttribute()> _
    Public Class FileList
        Inherits ServiceResult

        ''' <summary>
        ''' OptionalField lets a field-based formatter read a stream that lacks this field without
        ''' failing. The array is then left as Nothing, so callers should not assume Item is
        ''' non-null.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ItemField() As UpdateFileInfo

        ''' <summary>
        ''' The getter hands out the stored array itself, not a copy. Editing its elements changes
        ''' this object's state without any PropertyChanged notification. DataMember has no Name
        ''' argument, so the member is named after the property, and renaming the property breaks
        ''' the contract.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Item() As UpdateFileInfo()
            Get
                Return Me.ItemField
            End Get
            Set
                ' The comparison is by reference. Assigning a different array with identical
                ' contents still replaces the field and raises the event, while writing new
                ' elements into the current array and re-assigning it raises nothing.
                If (Object.ReferenceEquals(Me.ItemField, value) <> True) Then
                    Me.ItemField = value
                    Me.RaisePropertyChanged("Item")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Like FileList, this class adds its members to those of ServiceResult. DataContractSerializer
    ''' writes base-class members first, then this class's members in alphabetical order, because no
    ''' Order is set on any DataMember.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="RyoshushoInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
     System.SerializableAttribute()> _
    Public Class RyoshushoInfo
        Inherits ServiceResult

        ''' <summary>
        ''' All four company-name fields are independent strings. They default to Nothing when
        ''' absent from a stream read by a field-based formatter, since each carries OptionalField.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CorpName1Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CorpName2Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CorpName3Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CorpName4Field As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ProvisoField As String

        ''' <summary>
        ''' Integer fields such as this one cannot be Nothing. When the value is missing from the
        ''' stream they are left at 0, so 0 cannot be told apart from "not sent".
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private RyoshushoNoField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private TaxAmountField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ToNameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private TotalBathTaxField As Integer

        ''' <summary>
        ''' The string setters in this class all follow the same pattern. A change only becomes
        ''' visible to listeners through RaisePropertyChanged, which this class does not declare and
        ''' therefore takes from ServiceResult.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property CorpName1() As String
            Get
                Return Me.CorpName1Field
            End Get
            Set
                ' Strings are compared by reference, not by content. Setting "A" and then a second
                ' "A" built at run time raises the event twice, while assigning the very same
                ' instance again raises nothing. Setting Nothing when the field already holds
                ' Nothing also raises nothing.
                If (Object.ReferenceEquals(Me.CorpName1Field, value) <> True) Then
                    Me.CorpName1Field = value
                    ' The name passed must match the property name exactly, because listeners such
                    ' as data binding match on this string. A renamed property with a stale string
                    ' here silently stops updating bound views.
                    Me.RaisePropertyChanged("CorpName1")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property CorpName2() As String
            Get
                Return Me.CorpName2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.CorpName2Field, value) <> True) Then
                    Me.CorpName2Field = value
                    Me.RaisePropertyChanged("CorpName2")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property CorpName3() As String
            Get
                Return Me.CorpName3Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.CorpName3Field, value) <> True) Then
                    Me.CorpName3Field = value
                    Me.RaisePropertyChanged("CorpName3")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property CorpName4() As String
            Get
                Return Me.CorpName4Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.CorpName4Field, value) <> True) Then
                    Me.CorpName4Field = value
                    Me.RaisePropertyChanged("CorpName4")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Proviso() As String
            Get
                Return Me.ProvisoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProvisoField, value) <> True) Then
                    Me.ProvisoField = value
                    Me.RaisePropertyChanged("Proviso")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property RyoshushoNo() As Integer
            Get
                Return Me.RyoshushoNoField
            End Get
            Set
                ' Integer values are compared with Equals, which compares by value. With
                ' RyoshushoNo at 42, setting 42 again leaves the field alone and raises no event,
                ' while setting 43 stores it and raises one event.
                If (Me.RyoshushoNoField.Equals(value) <> True) Then
                    Me.RyoshushoNoField = value
                    Me.RaisePropertyChanged("RyoshushoNo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property TaxAmount() As Integer
            Get
                Return Me.TaxAmountField
            End Get
            Set
                If (Me.TaxAmountField.Equals(value) <> True) Then
                    Me.TaxAmountField = value
                    Me.RaisePropertyChanged("TaxAmount")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ToName() As String
            Get
                Return Me.ToNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ToNameField, value) <> True) Then
                    Me.ToNameField = value
                    Me.RaisePropertyChanged("ToName")
                End If
            End Set
        End Property

        ''' <summary>
        ''' TaxAmount and TotalBathTax are separate integers. Neither setter reads or adjusts the
        ''' other, so any relation between them is kept by the code that fills this object.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property TotalBathTax() As Integer
            Get
                Return Me.TotalBathTaxField
            End Get
            Set
                If (Me.TotalBathTaxField.Equals(value) <> True) Then
                    Me.TotalBathTaxField = value
                    Me.RaisePropertyChanged("TotalBathTax")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This class and the four that follow derive directly from Object. Each therefore supplies its
    ''' own ExtensionData slot, PropertyChanged event and RaisePropertyChanged method rather than
    ''' inheriting them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="GuestInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
     System.SerializableAttribute()> _
    Public Class GuestInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' NonSerialized keeps the extension data out of field-based formatting. The slot is only
        ''' used by DataContractSerializer, through the ExtensionData property.
        ''' </summary>
        <System.NonSerializedAttribute()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CodeField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private GuestNameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ICCardIDField As String

        ''' <summary>
        ''' DataContractSerializer stores members it does not recognise here when reading and writes
        ''' them back when this object is serialized again. That lets data from a newer contract
        ''' survive a round trip. Browsable(False) hides the property from property grids and
        ''' designers.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(False)> _
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Unlike the data-member setters, this one never raises PropertyChanged and has no
                ' equality check.
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Code() As String
            Get
                Return Me.CodeField
            End Get
            Set
                ' The reference check treats Nothing and an empty string as different. Changing
                ' Code from Nothing to "" raises the event, while re-setting Nothing when it is
                ' already Nothing does not.
                If (Object.ReferenceEquals(Me.CodeField, value) <> True) Then
                    Me.CodeField = value
                    Me.RaisePropertyChanged("Code")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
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

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ICCardID() As String
            Get
                Return Me.ICCardIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ICCardIDField, value) <> True) Then
                    Me.ICCardIDField = value
                    Me.RaisePropertyChanged("ICCardID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' DataContractSerializer fills data members through these setters, so handlers attached to
        ''' an object before it is populated receive a notification for each value that differs from
        ''' its default.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The method is Protected so only this class and subclasses can raise the event. Each
        ''' setter calls it after storing the value, so a handler reading the property sees the new
        ''' value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent in VB does nothing when no handler is attached, so setters can call this
            ' without checking for subscribers.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' FileList.Item holds instances of this class, one per listed file. Name, Length and
    ''' LastUpdate describe that file.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="UpdateFileInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
     System.SerializableAttribute()> _
    Public Class UpdateFileInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' A missing LastUpdate is left at Date's default value rather than Nothing, because Date
        ''' is a value type.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private LastUpdateField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private LengthField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private NameField As String

        <Global.System.ComponentModel.BrowsableAttribute(False)> _
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property LastUpdate() As Date
            Get
                Return Me.LastUpdateField
            End Get
            Set
                ' Date.Equals compares only the tick count and ignores Kind. Setting the same
                ' instant with a different Kind therefore neither stores the new Kind nor raises
                ' the event.
                If (Me.LastUpdateField.Equals(value) <> True) Then
                    Me.LastUpdateField = value
                    Me.RaisePropertyChanged("LastUpdate")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Length() As Integer
            Get
                Return Me.LengthField
            End Get
            Set
                ' Length is an Integer, so it cannot carry a value above Integer.MaxValue. The
                ' setter adds no range or sign check.
                If (Me.LengthField.Equals(value) <> True) Then
                    Me.LengthField = value
                    Me.RaisePropertyChanged("Length")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                ' Name follows the same reference comparison as the other string setters, so two
                ' equal names from different sources still count as a change.
                If (Object.ReferenceEquals(Me.NameField, value) <> True) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Every text value of a card payment is kept as a string, including the numeric-looking ones
    ''' such as slip and terminal numbers. Leading zeros are therefore kept as given. Only CATType
    ''' and ChargeAmount are integers.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="CreditPaymentInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
     System.SerializableAttribute()> _
    Public Class CreditPaymentInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private AuthNoField As String

        ''' <summary>
        ''' CATType is a plain Integer. The setter accepts any value, and no meaning is attached to
        ''' particular numbers within this class.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CATTypeField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CardCompanyNameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ChargeAmountField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private KIDField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private MemberCodeField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private SequenceNoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private SlipNoField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private TerminalNoField As String

        ''' <summary>
        ''' TransactionDateField defaults to Date's minimum value when the field is missing from the
        ''' stream.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private TransactionDateField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private TransactionTypeField As String

        <Global.System.ComponentModel.BrowsableAttribute(False)> _
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property AuthNo() As String
            Get
                Return Me.AuthNoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AuthNoField, value) <> True) Then
                    Me.AuthNoField = value
                    Me.RaisePropertyChanged("AuthNo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property CATType() As Integer
            Get
                Return Me.CATTypeField
            End Get
            Set
                ' Same value-based comparison as the other Integer setters: re-assigning the
                ' current number raises no event.
                If (Me.CATTypeField.Equals(value) <> True) Then
                    Me.CATTypeField = value
                    Me.RaisePropertyChanged("CATType")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property CardCompanyName() As String
            Get
                Return Me.CardCompanyNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardCompanyNameField, value) <> True) Then
                    Me.CardCompanyNameField = value
                    Me.RaisePropertyChanged("CardCompanyName")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ChargeAmount() As Integer
            Get
                Return Me.ChargeAmountField
            End Get
            Set
                ' ChargeAmount accepts any Integer, including zero and negative values. The setter
                ' only compares and stores.
                If (Me.ChargeAmountField.Equals(value) <> True) Then
                    Me.ChargeAmountField = value
                    Me.RaisePropertyChanged("ChargeAmount")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property KID() As String
            Get
                Return Me.KIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.KIDField, value) <> True) Then
                    Me.KIDField = value
                    Me.RaisePropertyChanged("KID")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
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

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property SequenceNo() As String
            Get
                Return Me.SequenceNoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SequenceNoField, value) <> True) Then
                    Me.SequenceNoField = value
                    Me.RaisePropertyChanged("SequenceNo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property SlipNo() As String
            Get
                Return Me.SlipNoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SlipNoField, value) <> True) Then
                    Me.SlipNoField = value
                    Me.RaisePropertyChanged("SlipNo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property TerminalNo() As String
            Get
                Return Me.TerminalNoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TerminalNoField, value) <> True) Then
                    Me.TerminalNoField = value
                    Me.RaisePropertyChanged("TerminalNo")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property TransactionDate() As Date
            Get
                Return Me.TransactionDateField
            End Get
            Set
                If (Me.TransactionDateField.Equals(value) <> True) Then
                    Me.TransactionDateField = value
                    Me.RaisePropertyChanged("TransactionDate")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property TransactionType() As String
            Get
                Return Me.TransactionTypeField
            End Get
            Set
                ' TransactionType is free text here. The setter does not check it against a fixed
                ' set of values.
                If (Object.ReferenceEquals(Me.TransactionTypeField, value) <> True) Then
                    Me.TransactionTypeField = value
                    Me.RaisePropertyChanged("TransactionType")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' PaymentDetails keeps three independent integers. ChangedAmount is not computed from
    ''' ReceivedAmount, or the reverse, anywhere in this class, so whoever fills it sets each one.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="PaymentDetails", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
     System.SerializableAttribute()> _
    Public Class PaymentDetails
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ChangedAmountField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private PaymentMethodField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private ReceivedAmountField As Integer

        <Global.System.ComponentModel.BrowsableAttribute(False)> _
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ChangedAmount() As Integer
            Get
                Return Me.ChangedAmountField
            End Get
            Set
                ' With ChangedAmount at 0, a received object that never set it also reads 0, so a
                ' zero here does not show whether the value was sent.
                If (Me.ChangedAmountField.Equals(value) <> True) Then
                    Me.ChangedAmountField = value
                    Me.RaisePropertyChanged("ChangedAmount")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property PaymentMethod() As Integer
            Get
                Return Me.PaymentMethodField
            End Get
            Set
                If (Me.PaymentMethodField.Equals(value) <> True) Then
                    Me.PaymentMethodField = value
                    Me.RaisePropertyChanged("PaymentMethod")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property ReceivedAmount() As Integer
            Get
                Return Me.ReceivedAmountField
            End Get
            Set
                If (Me.ReceivedAmountField.Equals(value) <> True) Then
                    Me.ReceivedAmountField = value
                    Me.RaisePropertyChanged("ReceivedAmount")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' RoomStat carries Code and Number as Integers, Name as a string, and a Booking flag with its
    ''' time. Status is an Integer whose values are interpreted outside this class.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
     System.Runtime.Serialization.DataContractAttribute(Name:="RoomStat", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"), _
     System.SerializableAttribute()> _
    Public Class RoomStat
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' BookingField and BookingTimeField are stored separately. Clearing Booking does not reset
        ''' BookingTime, so an old time can remain alongside a False flag.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private BookingField As Boolean

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private BookingTimeField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private CodeField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private NameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private NumberField As Integer

        <System.Runtime.Serialization.OptionalFieldAttribute()> _
        Private StatusField As Integer

        <Global.System.ComponentModel.BrowsableAttribute(False)> _
        Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Booking() As Boolean
            Get
                Return Me.BookingField
            End Get
            Set
                ' Boolean.Equals compares by value. Setting True twice raises one event, on the
                ' first assignment only.
                If (Me.BookingField.Equals(value) <> True) Then
                    Me.BookingField = value
                    Me.RaisePropertyChanged("Booking")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property BookingTime() As Date
            Get
                Return Me.BookingTimeField
            End Get
            Set
                ' As with the other Date setters, a BookingTime that differs only in Kind from the
                ' stored one counts as equal and is ignored.
                If (Me.BookingTimeField.Equals(value) <> True) Then
                    Me.BookingTimeField = value
                    Me.RaisePropertyChanged("BookingTime")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Code() As Integer
            Get
                Return Me.CodeField
            End Get
            Set
                ' Here Code is an Integer, while GuestInfo.Code is a string. Values passed between
                ' the two types need an explicit conversion.
                If (Me.CodeField.Equals(value) <> True) Then
                    Me.CodeField = value
                    Me.RaisePropertyChanged("Code")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NameField, value) <> True) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Number() As Integer
            Get
                Return Me.NumberField
            End Get
            Set
                If (Me.NumberField.Equals(value) <> True) Then
                    Me.NumberField = value
                    Me.RaisePropertyChanged("Number")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()> _
        Public Property Status() As Integer
            Get
                Return Me.StatusField
            End Get
            Set
                If (Me.StatusField.Equals(value) <> True) Then
                    Me.StatusField = value
                    Me.RaisePropertyChanged("Status")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' This method is declared separately in each of the five Object-derived classes. A change
        ''' to how the event is raised has to be made in every copy.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
