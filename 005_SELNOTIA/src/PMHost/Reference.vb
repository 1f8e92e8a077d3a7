Option Strict On
Option Explicit On


Namespace PMHost
    
    ''' <summary>
    ''' Name and Namespace must match the host's contract exactly, or the record is not recognized
    ''' on either side.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="TV_SalesData", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"),  _
     System.SerializableAttribute()>  _
    Public Class TV_SalesData
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Marked NonSerialized, so extension data survives a DataContractSerializer round trip but
        ''' is dropped if this object goes through a binary formatter via the Serializable
        ''' attribute.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept older data that lacks this field,
        ''' leaving it at zero.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ChangeCashField As Integer
        
        ''' <summary>
        ''' Unlike the Integer fields, this array stays Nothing rather than zero when binary data
        ''' from an older shape lacks it. Each element is a separate TV_SalesDetail that carries its
        ''' own change notification.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetailsField() As TV_SalesDetail
        
        ''' <summary>
        ''' The two cash amounts are stored independently. Nothing in this class derives one from
        ''' the other or from TotalAmount.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InsertedCashField As Integer
        
        ''' <summary>
        ''' Held as a 64-bit number, while operations such as CommitCheckin and VerifyMember take
        ''' member codes as String. Converting between the two drops leading zeros, so "00123"
        ''' becomes 123 and cannot be turned back into the original text.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemberCDField As Long
        
        ''' <summary>
        ''' A plain Integer with no enumeration here. Any value the caller sets is sent unchecked,
        ''' and any value the host returns is accepted.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PaymentTypeField As Integer
        
        ''' <summary>
        ''' Has the same Integer type as the slipno argument of RequestIssueRyoshusho. Nothing in
        ''' this class keeps the two in step.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SlipNumberField As Integer
        
        ''' <summary>
        ''' Stored as given. No code here checks it against the sum of the Details amounts or
        ''' against the cash fields.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalAmountField As Integer
        
        ''' <summary>
        ''' Holds members the host sent that this contract does not declare, and writes them back
        ''' when the object is sent again. Replacing or clearing it loses those values.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                ' Returns the held object itself, so two records that share one
                ' ExtensionDataObject also share the unknown members they will write back.
                Return Me.extensionDataField
            End Get
            Set
                ' Unlike the data members, assigning here raises no PropertyChanged. The
                ' serializer fills this through the interface while reading a reply.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no Name or Order given, the wire element is named after the property and members
        ''' are written in alphabetical order. Renaming a property changes both, and the host no
        ''' longer binds the value.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ChangeCash() As Integer
            Get
                ' The serializer fills the field directly without running a constructor, so a
                ' member the host left out reads as zero. An explicit zero from the host reads the
                ' same.
                Return Me.ChangeCashField
            End Get
            Set
                ' Setting the value already held raises no event. Integer.Equals compares by
                ' value, so only a real change notifies.
                If (Me.ChangeCashField.Equals(value) <> true) Then
                    ' The field is assigned before the event is raised, so a handler that reads
                    ' ChangeCash sees the new value. If a handler throws, the new value stays in
                    ' place and the exception leaves the setter.
                    Me.ChangeCashField = value
                    ' The literal must be kept in step with the property name by hand. If the
                    ' property is renamed and the literal is not, bound controls silently stop
                    ' refreshing.
                    Me.RaisePropertyChanged("ChangeCash")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' If the host omits Details it stays Nothing, not an empty array, so check it before
        ''' iterating.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Details() As TV_SalesDetail()
            Get
                ' Returns the held array, not a copy. A caller that replaces an element changes
                ' what this record will send without any notification.
                Return Me.DetailsField
            End Get
            Set
                ' Arrays are compared by reference. Assigning a new array raises PropertyChanged
                ' even if its contents match, while changing elements of the current array in
                ' place raises nothing.
                If (Object.ReferenceEquals(Me.DetailsField, value) <> true) Then
                    ' Nothing is not compared specially: replacing an array with Nothing, or
                    ' Nothing with an array, counts as a change and notifies.
                    Me.DetailsField = value
                    ' Only the Details property itself is reported. Changes inside a
                    ' TV_SalesDetail raise events on that element, not on this record.
                    Me.RaisePropertyChanged("Details")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With alphabetical ordering, the wire order for this record is ChangeCash, Details,
        ''' InsertedCash, MemberCD, PaymentType, SlipNumber, TotalAmount. Adding a member inserts it
        ''' by name, not at the end.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property InsertedCash() As Integer
            Get
                Return Me.InsertedCashField
            End Get
            Set
                ' Integer.Equals with an Integer argument compares values without boxing, so 5
                ' over 5 raises nothing and 5 over 6 raises one event.
                If (Me.InsertedCashField.Equals(value) <> true) Then
                    Me.InsertedCashField = value
                    Me.RaisePropertyChanged("InsertedCash")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Carries the full Long range up to 9,223,372,036,854,775,807. Any Integer field that
        ''' receives this value by conversion throws once the value exceeds 2,147,483,647.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MemberCD() As Long
            Get
                Return Me.MemberCDField
            End Get
            Set
                ' Same value test as the Integer properties, widened to Long.
                If (Me.MemberCDField.Equals(value) <> true) Then
                    Me.MemberCDField = value
                    Me.RaisePropertyChanged("MemberCD")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The Integer parameters named method in Payment and CommitCheckout are separate
        ''' arguments. This field is sent only inside TV_SalesData.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PaymentType() As Integer
            Get
                Return Me.PaymentTypeField
            End Get
            Set
                If (Me.PaymentTypeField.Equals(value) <> true) Then
                    Me.PaymentTypeField = value
                    Me.RaisePropertyChanged("PaymentType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Zero is also the value when the host leaves this member out, so a zero slip number does
        ''' not show whether the host sent one.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SlipNumber() As Integer
            Get
                Return Me.SlipNumberField
            End Get
            Set
                If (Me.SlipNumberField.Equals(value) <> true) Then
                    Me.SlipNumberField = value
                    Me.RaisePropertyChanged("SlipNumber")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Integer arithmetic in Visual Basic is overflow-checked by default, so callers that sum
        ''' line amounts into this field get an OverflowException past 2,147,483,647 rather than a
        ''' wrapped total.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalAmount() As Integer
            Get
                Return Me.TotalAmountField
            End Get
            Set
                If (Me.TotalAmountField.Equals(value) <> true) Then
                    Me.TotalAmountField = value
                    Me.RaisePropertyChanged("TotalAmount")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters are safe to call before
        ''' any binding exists. Handlers run in the order they were added.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raised synchronously on the thread that runs the setter. Handlers that touch Windows
        ''' Forms controls must marshal to the UI thread when a setter runs elsewhere.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The name passed must equal the property name, since bound controls match on it.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' One line item inside TV_SalesData.Details, sent in the same contract namespace. Its Name
    ''' must match the host's type name just as the parent's must.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="TV_SalesDetail", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"),  _
     System.SerializableAttribute()>  _
    Public Class TV_SalesDetail
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Unknown members are kept per object. Copying property values into a fresh TV_SalesDetail
        ''' leaves them behind, and the copy sends none of them back.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Each of the five numeric fields defaults to zero, so an omitted member and an explicit
        ''' zero look the same after deserialization.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AmountField As Integer
        
        ''' <summary>
        ''' Sent as received or as set. This class gives it no range and checks nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BandNumberField As Integer
        
        ''' <summary>
        ''' Stored independently of Price. Nothing here looks the code up or ties it to a price.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ItemCodeField As Integer
        
        ''' <summary>
        ''' No relation between Price and Amount is computed or enforced in this class. The caller
        ''' supplies both.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PriceField As Integer
        
        ''' <summary>
        ''' Has the same Integer type as the other detail fields. Nothing here requires it to be
        ''' unique within Details.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SerialNumberField As Integer
        
        ''' <summary>
        ''' Works as on TV_SalesData: it is not a data member, and setting it raises no event.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                ' Returns the held reference without copying.
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Wire order for a detail is Amount, BandNumber, ItemCode, Price, SerialNumber,
        ''' alphabetical by property name because no Order is given.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Amount() As Integer
            Get
                Return Me.AmountField
            End Get
            Set
                ' Value comparison, so reassigning the current amount does not notify bound views.
                If (Me.AmountField.Equals(value) <> true) Then
                    ' Assigned before the notification, so handlers read the new amount.
                    Me.AmountField = value
                    Me.RaisePropertyChanged("Amount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BandNumber() As Integer
            Get
                Return Me.BandNumberField
            End Get
            Set
                If (Me.BandNumberField.Equals(value) <> true) Then
                    Me.BandNumberField = value
                    Me.RaisePropertyChanged("BandNumber")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ItemCode() As Integer
            Get
                Return Me.ItemCodeField
            End Get
            Set
                If (Me.ItemCodeField.Equals(value) <> true) Then
                    Me.ItemCodeField = value
                    Me.RaisePropertyChanged("ItemCode")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Price() As Integer
            Get
                Return Me.PriceField
            End Get
            Set
                If (Me.PriceField.Equals(value) <> true) Then
                    Me.PriceField = value
                    Me.RaisePropertyChanged("Price")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SerialNumber() As Integer
            Get
                Return Me.SerialNumberField
            End Get
            Set
                If (Me.SerialNumberField.Equals(value) <> true) Then
                    Me.SerialNumberField = value
                    Me.RaisePropertyChanged("SerialNumber")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Each TV_SalesDetail has its own event. Listening on the parent TV_SalesData does not
        ''' report changes made here.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected and not Overridable. Only this class or a subclass can raise the event, and a
        ''' subclass cannot change how it is raised.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The record TV_EntrySales returns. It is built from the host's reply, so its fields reflect
    ''' only what the host sent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="TV_SalesInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"),  _
     System.SerializableAttribute()>  _
    Public Class TV_SalesInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' A point balance held as Integer. No arithmetic on it happens here.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AvailablePointsField As Integer
        
        ''' <summary>
        ''' Same Long type as TV_SalesData.MemberCD. Nothing here compares the two.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemberCDField As Long
        
        ''' <summary>
        ''' Stored as received. It is not added to AvailablePoints in this class.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PointGainField As Integer
        
        ''' <summary>
        ''' Meanings of result codes are not defined here. A zero may come from the host or from the
        ''' member being omitted.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResultCodeField As Integer
        
        ''' <summary>
        ''' Stays Nothing if the host omits it, so a caller that shows it directly must allow for
        ''' Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResultMessageField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Wire order here is AvailablePoints, MemberCD, PointGain, ResultCode, ResultMessage.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AvailablePoints() As Integer
            Get
                Return Me.AvailablePointsField
            End Get
            Set
                ' Value comparison, the same as the other Integer setters.
                If (Me.AvailablePointsField.Equals(value) <> true) Then
                    Me.AvailablePointsField = value
                    Me.RaisePropertyChanged("AvailablePoints")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MemberCD() As Long
            Get
                Return Me.MemberCDField
            End Get
            Set
                If (Me.MemberCDField.Equals(value) <> true) Then
                    Me.MemberCDField = value
                    Me.RaisePropertyChanged("MemberCD")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PointGain() As Integer
            Get
                Return Me.PointGainField
            End Get
            Set
                If (Me.PointGainField.Equals(value) <> true) Then
                    Me.PointGainField = value
                    Me.RaisePropertyChanged("PointGain")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ResultCode() As Integer
            Get
                Return Me.ResultCodeField
            End Get
            Set
                If (Me.ResultCodeField.Equals(value) <> true) Then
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
                ' Strings are compared by reference, so an equal string held in a different
                ' instance still raises the event; Nothing over Nothing does not.
                If (Object.ReferenceEquals(Me.ResultMessageField, value) <> true) Then
                    ' Assigned before the event, so a handler sees the new message.
                    Me.ResultMessageField = value
                    Me.RaisePropertyChanged("ResultMessage")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The record GetVersion returns. Its version numbers arrive as Double rather than text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="VersionInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"),  _
     System.SerializableAttribute()>  _
    Public Class VersionInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Held as Double, so version text such as "1.10" and "1.1" both become the same value 1.1,
        ''' and a comparison cannot tell them apart.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MagicVersionField As Double
        
        ''' <summary>
        ''' Comparisons with = on Double are exact, so a value like 2.1 read from text may not match
        ''' 2.1 produced by arithmetic.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PMHostVersionField As Double
        
        ''' <summary>
        ''' Nothing when the host omits it. Compare it with String.Equals or = rather than by
        ''' reference.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SystemTypeField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MagicVersion() As Double
            Get
                Return Me.MagicVersionField
            End Get
            Set
                ' Double.Equals treats NaN as equal to NaN, so assigning NaN over NaN raises no
                ' event, unlike a comparison with =.
                If (Me.MagicVersionField.Equals(value) <> true) Then
                    Me.MagicVersionField = value
                    Me.RaisePropertyChanged("MagicVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PMHostVersion() As Double
            Get
                Return Me.PMHostVersionField
            End Get
            Set
                ' Double.Equals treats 0.0 and -0.0 as equal, so setting -0.0 over 0.0 raises no
                ' event.
                If (Me.PMHostVersionField.Equals(value) <> true) Then
                    Me.PMHostVersionField = value
                    Me.RaisePropertyChanged("PMHostVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SystemType() As String
            Get
                Return Me.SystemTypeField
            End Get
            Set
                ' An empty string and Nothing are different references, so switching between them
                ' raises the event even though both read as empty in most displays.
                If (Object.ReferenceEquals(Me.SystemTypeField, value) <> true) Then
                    Me.SystemTypeField = value
                    Me.RaisePropertyChanged("SystemType")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Hand edits in this file are lost when the service reference is regenerated.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class PMHostServiceClient
        Inherits System.ServiceModel.ClientBase(Of SELNOTIA.PMHost.IPMHostService)
        Implements SELNOTIA.PMHost.IPMHostService
        
        ''' <summary>
        ''' Reads the IPMHostService endpoint from application configuration. Throws if no endpoint,
        ''' or more than one, is configured for the contract.
        ''' </summary>
        Public Sub New()
            ' ClientBase opens the channel on the first operation call. After a communication
            ' error the channel is Faulted, further calls on this instance throw, and a new client
            ' instance is needed.
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            ' The name must match the name attribute of an endpoint element in configuration; a
            ' missing name throws from this constructor.
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The given address replaces the one in the named configuration; binding and behaviors
        ''' still come from configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            ' The string is parsed as a URI, so an invalid address throws here rather than on the
            ' first call.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' Takes an EndpointAddress, so the caller can supply identity or headers that a plain
            ' string cannot carry.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration entry; the binding and address alone define the endpoint.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' The binding's timeouts and message size limits then come only from this object.
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The TerminalInfo is serialized as it stands at call time. Later changes to term are not
        ''' sent.
        ''' </summary>
        Public Sub RequestSession(ByVal term As SELNOTIA.PMHost.TerminalInfo) Implements SELNOTIA.PMHost.IPMHostService.RequestSession
            ' Every operation here is synchronous and blocks the calling thread until the host
            ' replies or the binding's timeout expires. Called on the Windows Forms UI thread, it
            ' freezes the screen for that time. Returns no value, so a failure shows only as an
            ' exception.
            MyBase.Channel.RequestSession(term)
        End Sub
        
        ''' <summary>
        ''' The card data string goes to the host verbatim. No format check or trimming happens on
        ''' this side.
        ''' </summary>
        Public Function QueryCardInfo(ByVal carddata As String) As SELNOTIA.PMHost.CardInfo Implements SELNOTIA.PMHost.IPMHostService.QueryCardInfo
            ' A fault raised by the host surfaces as an exception from this call, not as a
            ' returned object.
            Return MyBase.Channel.QueryCardInfo(carddata)
        End Function
        
        ''' <summary>
        ''' BeginCheckout and EndCheckout are host operation names, not the asynchronous Begin/End
        ''' pair. Each returns its own result synchronously.
        ''' </summary>
        Public Function BeginCheckout(ByVal usepoint As Boolean) As SELNOTIA.PMHost.RoomInfo Implements SELNOTIA.PMHost.IPMHostService.BeginCheckout
            ' The usepoint flag is forwarded alone. Other checkout inputs such as card or coupon
            ' go through RequestCheckout or RequestCheckout2, which return the same RoomInfo type.
            Return MyBase.Channel.BeginCheckout(usepoint)
        End Function
        
        Public Function Payment(ByVal method As Integer) As SELNOTIA.PMHost.PaymentResult Implements SELNOTIA.PMHost.IPMHostService.Payment
            ' method is an Integer the host interprets. Nothing here restricts its values.
            Return MyBase.Channel.Payment(method)
        End Function
        
        Public Function CancelCheckout() As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.CancelCheckout
            ' Takes no argument, so which checkout it cancels is decided by the host, not by
            ' anything passed here.
            Return MyBase.Channel.CancelCheckout
        End Function
        
        Public Function EndCheckout() As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.EndCheckout
            ' Like CancelCheckout, it has no parameters and returns a ServiceResult that the
            ' caller must inspect.
            Return MyBase.Channel.EndCheckout
        End Function
        
        Public Sub UpdateTerminalStatus(ByVal term As SELNOTIA.PMHost.TerminalInfo) Implements SELNOTIA.PMHost.IPMHostService.UpdateTerminalStatus
            ' A one-way status push in shape: no result comes back, so only an exception signals
            ' that it was not delivered.
            MyBase.Channel.UpdateTerminalStatus(term)
        End Sub
        
        Public Function GetStoreInfo() As SELNOTIA.PMHost.StoreInfo Implements SELNOTIA.PMHost.IPMHostService.GetStoreInfo
            ' Each call makes a new request; the returned StoreInfo is not cached by this client.
            Return MyBase.Channel.GetStoreInfo
        End Function
        
        Public Function RequestCheckout(ByVal card As String, ByVal first As Boolean, ByVal usepoint As Boolean, ByVal targetlanguage As String, ByVal discountcd As Integer, ByVal coupondata As String, ByVal pointuseamount As Integer) As SELNOTIA.PMHost.RoomInfo Implements SELNOTIA.PMHost.IPMHostService.RequestCheckout
            ' Seven arguments are sent in the order given. The discountcd and pointuseamount
            ' Integers are not validated here.
            Return MyBase.Channel.RequestCheckout(card, first, usepoint, targetlanguage, discountcd, coupondata, pointuseamount)
        End Function
        
        Public Function RequestCheckout2(ByVal card As String, ByVal first As Boolean, ByVal usepoint As Boolean, ByVal targetlanguage As String, ByVal discountcd As Integer, ByVal coupondata As String, ByVal pointuseamount As Integer, ByVal membercode As String, ByVal proctype As Integer, ByVal couponid As String) As SELNOTIA.PMHost.RoomInfo Implements SELNOTIA.PMHost.IPMHostService.RequestCheckout2
            ' Takes the seven arguments of RequestCheckout plus membercode, proctype and couponid.
            ' Member codes travel as String here, unlike the Long MemberCD in the sales records.
            Return MyBase.Channel.RequestCheckout2(card, first, usepoint, targetlanguage, discountcd, coupondata, pointuseamount, membercode, proctype, couponid)
        End Function
        
        Public Function CommitCheckout(ByVal method As Integer, ByVal cinfo As SELNOTIA.PMHost.CreditPaymentInfo, ByVal details() As SELNOTIA.PMHost.PaymentDetails) As SELNOTIA.PMHost.PaymentResult Implements SELNOTIA.PMHost.IPMHostService.CommitCheckout
            ' cinfo and details are sent exactly as given, including Nothing or an empty array.
            Return MyBase.Channel.CommitCheckout(method, cinfo, details)
        End Function
        
        Public Function GetRoomList() As SELNOTIA.PMHost.RoomStat() Implements SELNOTIA.PMHost.IPMHostService.GetRoomList
            ' Each call yields a new array built from the reply, so a kept array does not reflect
            ' later room changes.
            Return MyBase.Channel.GetRoomList
        End Function
        
        Public Function RequestCheckin(ByVal roomno As Integer) As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.RequestCheckin
            ' The room number is forwarded unchecked. A CommitCheckin or AbortCheckin follows in
            ' the host's flow, but this client does not enforce that order.
            Return MyBase.Channel.RequestCheckin(roomno)
        End Function
        
        Public Function CommitCheckin(ByVal roomno As Integer, ByVal numguests As Integer, ByVal course As Integer, ByVal time As Integer, ByVal membercd As String) As SELNOTIA.PMHost.CheckinResult Implements SELNOTIA.PMHost.IPMHostService.CommitCheckin
            ' Sends five loose values, whereas CommitCheckinC sends one CheckinInfo. Both return a
            ' CheckinResult.
            Return MyBase.Channel.CommitCheckin(roomno, numguests, course, time, membercd)
        End Function
        
        Public Function CommitCheckinC(ByVal info As SELNOTIA.PMHost.CheckinInfo) As SELNOTIA.PMHost.CheckinResult Implements SELNOTIA.PMHost.IPMHostService.CommitCheckinC
            ' The whole CheckinInfo object is serialized at call time.
            Return MyBase.Channel.CommitCheckinC(info)
        End Function
        
        ''' <summary>
        ''' Nothing here ties each CheckinResult to its CheckinInfo; the pairing is whatever order
        ''' the host returns.
        ''' </summary>
        Public Function MultiCheckin(ByVal infos() As SELNOTIA.PMHost.CheckinInfo) As SELNOTIA.PMHost.CheckinResult() Implements SELNOTIA.PMHost.IPMHostService.MultiCheckin
            ' The infos array is sent in its current order. Nothing or an empty array is passed
            ' through as it is.
            Return MyBase.Channel.MultiCheckin(infos)
        End Function
        
        Public Function AbortCheckin() As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.AbortCheckin
            ' Has no parameters, like the other abort and cancel operations without a card
            ' argument.
            Return MyBase.Channel.AbortCheckin
        End Function
        
        Public Function VerifyMember(ByVal code As String) As SELNOTIA.PMHost.MemberInfo Implements SELNOTIA.PMHost.IPMHostService.VerifyMember
            ' The code string is passed verbatim, so leading zeros and spaces reach the host
            ' unchanged.
            Return MyBase.Channel.VerifyMember(code)
        End Function
        
        Public Function VerifyICCard(ByVal cardid As String, ByVal code As String) As SELNOTIA.PMHost.VerifyCardResult Implements SELNOTIA.PMHost.IPMHostService.VerifyICCard
            ' Both strings are forwarded without checks. The returned VerifyCardResult is the only
            ' outcome apart from an exception.
            Return MyBase.Channel.VerifyICCard(cardid, code)
        End Function
        
        Public Function GetMaster(ByVal type As String, ByVal encoded As Boolean) As SELNOTIA.PMHost.FileTransfer Implements SELNOTIA.PMHost.IPMHostService.GetMaster
            ' type and encoded are forwarded unchanged. How the returned FileTransfer content is
            ' encoded depends on the host.
            Return MyBase.Channel.GetMaster(type, encoded)
        End Function
        
        Public Function GetResourceFileList(ByVal type As String) As SELNOTIA.PMHost.FileList Implements SELNOTIA.PMHost.IPMHostService.GetResourceFileList
            ' Returns a list for one type. A name taken from it is passed back as fileName to
            ' GetResourceFile.
            Return MyBase.Channel.GetResourceFileList(type)
        End Function
        
        Public Function GetResourceFile(ByVal type As String, ByVal fileName As String) As SELNOTIA.PMHost.FileTransfer Implements SELNOTIA.PMHost.IPMHostService.GetResourceFile
            ' fileName is sent verbatim. Nothing here checks it against a list from
            ' GetResourceFileList.
            Return MyBase.Channel.GetResourceFile(type, fileName)
        End Function
        
        Public Function SendDailyClosingInfo(ByVal dci As SELNOTIA.PMHost.DailyClosingInfo) As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.SendDailyClosingInfo
            ' The whole DailyClosingInfo is serialized at call time.
            Return MyBase.Channel.SendDailyClosingInfo(dci)
        End Function
        
        Public Function DepositAndWithdrawal(ByVal type As Integer, ByVal amount As Integer) As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.DepositAndWithdrawal
            ' Both Integers go unchecked. This client adds no sign or range rule for amount.
            Return MyBase.Channel.DepositAndWithdrawal(type, amount)
        End Function
        
        Public Function GetCurrentTime() As Date Implements SELNOTIA.PMHost.IPMHostService.GetCurrentTime
            ' This is the host's clock, so it can differ from the local Date.Now by any skew
            ' between the machines.
            Return MyBase.Channel.GetCurrentTime
        End Function
        
        Public Function GetRoomInfo(ByVal card As String) As SELNOTIA.PMHost.RoomInfo Implements SELNOTIA.PMHost.IPMHostService.GetRoomInfo
            ' Same RoomInfo type the checkout operations return, fetched here by card alone.
            Return MyBase.Channel.GetRoomInfo(card)
        End Function
        
        Public Function EntryOrder(ByVal card As String, ByVal orderdata As SELNOTIA.PMHost.OrderData) As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.EntryOrder
            ' The card string and the OrderData object are both sent as given.
            Return MyBase.Channel.EntryOrder(card, orderdata)
        End Function
        
        Public Function TV_QueryCheckin(ByVal card As String, ByVal first As Boolean, ByVal discountcd As Integer, ByVal coupondata As String, ByVal getProductDataUrl As String) As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.TV_QueryCheckin
            ' getProductDataUrl is passed as an opaque string; this client neither parses nor
            ' fetches it.
            Return MyBase.Channel.TV_QueryCheckin(card, first, discountcd, coupondata, getProductDataUrl)
        End Function
        
        ''' <summary>
        ''' No total or change is computed or checked before sending; the host receives each field
        ''' of salesdata exactly as the caller set it.
        ''' </summary>
        Public Function TV_EntrySales(ByVal salesdata As SELNOTIA.PMHost.TV_SalesData) As SELNOTIA.PMHost.TV_SalesInfo Implements SELNOTIA.PMHost.IPMHostService.TV_EntrySales
            ' Any ExtensionData held by salesdata and by each detail goes back to the host along
            ' with the declared members.
            Return MyBase.Channel.TV_EntrySales(salesdata)
        End Function
        
        Public Function TV_CancelCheckin(ByVal card As String) As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.TV_CancelCheckin
            ' Takes the card string. TV_AbortCheckin takes nothing, so the two target the check-in
            ' differently.
            Return MyBase.Channel.TV_CancelCheckin(card)
        End Function
        
        Public Function TV_AbortCheckin() As SELNOTIA.PMHost.ServiceResult Implements SELNOTIA.PMHost.IPMHostService.TV_AbortCheckin
            ' With no arguments, which check-in is aborted is determined on the host side.
            Return MyBase.Channel.TV_AbortCheckin
        End Function
        
        Public Function GetBusinessDate() As Date Implements SELNOTIA.PMHost.IPMHostService.GetBusinessDate
            ' A separate call from GetCurrentTime. Nothing here derives one Date from the other.
            Return MyBase.Channel.GetBusinessDate
        End Function
        
        Public Function GetVersion() As SELNOTIA.PMHost.VersionInfo Implements SELNOTIA.PMHost.IPMHostService.GetVersion
            ' Returns a new VersionInfo on each call, built from the host's reply.
            Return MyBase.Channel.GetVersion
        End Function
        
        Public Function RequestIssueRyoshusho(ByVal slipno As Integer) As SELNOTIA.PMHost.RyoshushoInfo Implements SELNOTIA.PMHost.IPMHostService.RequestIssueRyoshusho
            ' slipno has the same Integer type as TV_SalesData.SlipNumber. The result is whatever
            ' RyoshushoInfo the host sends back.
            Return MyBase.Channel.RequestIssueRyoshusho(slipno)
        End Function
    End Class
End Namespace
