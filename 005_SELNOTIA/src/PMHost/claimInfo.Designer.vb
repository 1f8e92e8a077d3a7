Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

Namespace PMHost
   
   <System.Diagnostics.DebuggerStepThroughAttribute(),  _
    System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
    System.Runtime.Serialization.DataContractAttribute(Name:="TerminalInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"),  _
    System.SerializableAttribute()>  _
   Partial Public Class TerminalInfo
       Inherits Object
       Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
       
       <System.NonSerializedAttribute()>  _
       Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private MoneyUnitCountsField As String
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private MoneyUnitStatusField As String
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private OnErrorField As Boolean
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private PrinterStatusField As String
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private TerminalIDField As Integer
       
       <Global.System.ComponentModel.BrowsableAttribute(false),  _
        Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
       Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
           Get
               Return Me.extensionDataField
           End Get
           Set
               Me.extensionDataField = value
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property MoneyUnitCounts() As String
           Get
               Return Me.MoneyUnitCountsField
           End Get
           Set
               If (Object.ReferenceEquals(Me.MoneyUnitCountsField, value) <> true) Then
                   Me.MoneyUnitCountsField = value
                   Me.RaisePropertyChanged("MoneyUnitCounts")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property MoneyUnitStatus() As String
           Get
               Return Me.MoneyUnitStatusField
           End Get
           Set
               If (Object.ReferenceEquals(Me.MoneyUnitStatusField, value) <> true) Then
                   Me.MoneyUnitStatusField = value
                   Me.RaisePropertyChanged("MoneyUnitStatus")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property OnError() As Boolean
           Get
               Return Me.OnErrorField
           End Get
           Set
               If (Me.OnErrorField.Equals(value) <> true) Then
                   Me.OnErrorField = value
                   Me.RaisePropertyChanged("OnError")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property PrinterStatus() As String
           Get
               Return Me.PrinterStatusField
           End Get
           Set
               If (Object.ReferenceEquals(Me.PrinterStatusField, value) <> true) Then
                   Me.PrinterStatusField = value
                   Me.RaisePropertyChanged("PrinterStatus")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property TerminalID() As Integer
           Get
               Return Me.TerminalIDField
           End Get
           Set
               If (Me.TerminalIDField.Equals(value) <> true) Then
                   Me.TerminalIDField = value
                   Me.RaisePropertyChanged("TerminalID")
               End If
           End Set
       End Property
       
       Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
       
       Protected Sub RaisePropertyChanged(ByVal propertyName As String)
           Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
           If (Not (propertyChanged) Is Nothing) Then
               propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
           End If
       End Sub
   End Class
   
   <System.Diagnostics.DebuggerStepThroughAttribute(),  _
    System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
    System.Runtime.Serialization.DataContractAttribute(Name:="CardInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/PMHost"),  _
    System.SerializableAttribute()>  _
   Partial Public Class CardInfo
       Inherits Object
       Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
       
       <System.NonSerializedAttribute()>  _
       Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private AvailablePointsField As Integer
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private CanUsePointField As Boolean
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private GuestNameField As String
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private MemberCDField As Long
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private ResultCodeField As Integer
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private ResultMessageField As String
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private RoomNumberField As String
       
       <System.Runtime.Serialization.OptionalFieldAttribute()>  _
       Private TotalChargeField As Integer
       
       <Global.System.ComponentModel.BrowsableAttribute(false),  _
        Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
       Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
           Get
               Return Me.extensionDataField
           End Get
           Set
               Me.extensionDataField = value
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property AvailablePoints() As Integer
           Get
               Return Me.AvailablePointsField
           End Get
           Set
               If (Me.AvailablePointsField.Equals(value) <> true) Then
                   Me.AvailablePointsField = value
                   Me.RaisePropertyChanged("AvailablePoints")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property CanUsePoint() As Boolean
           Get
               Return Me.CanUsePointField
           End Get
           Set
               If (Me.CanUsePointField.Equals(value) <> true) Then
                   Me.CanUsePointField = value
                   Me.RaisePropertyChanged("CanUsePoint")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property GuestName() As String
           Get
               Return Me.GuestNameField
           End Get
           Set
               If (Object.ReferenceEquals(Me.GuestNameField, value) <> true) Then
                   Me.GuestNameField = value
                   Me.RaisePropertyChanged("GuestName")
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
               If (Object.ReferenceEquals(Me.ResultMessageField, value) <> true) Then
                   Me.ResultMessageField = value
                   Me.RaisePropertyChanged("ResultMessage")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property RoomNumber() As String
           Get
               Return Me.RoomNumberField
           End Get
           Set
               If (Object.ReferenceEquals(Me.RoomNumberField, value) <> true) Then
                   Me.RoomNumberField = value
                   Me.RaisePropertyChanged("RoomNumber")
               End If
           End Set
       End Property
       
       <System.Runtime.Serialization.DataMemberAttribute()>  _
       Public Property TotalCharge() As Integer
           Get
               Return Me.TotalChargeField
           End Get
           Set
               If (Me.TotalChargeField.Equals(value) <> true) Then
                   Me.TotalChargeField = value
                   Me.RaisePropertyChanged("TotalCharge")
               End If
           End Set
       End Property
       
       Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
       
       Protected Sub RaisePropertyChanged(ByVal propertyName As String)
           Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
           If (Not (propertyChanged) Is Nothing) Then
               propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
           End If
       End Sub
   End Class
End Namespace
