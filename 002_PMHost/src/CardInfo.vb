Imports System.Runtime.Serialization

''' <summary>
''' Data-contract record of a card lookup result: a result code and message, room and guest details,
''' member code, charge, and point figures.
''' </summary>
<DataContract>
Public Class CardInfo
    <DataMember> Public ResultCode As Integer
    <DataMember> Public ResultMessage As String
    <DataMember> Public RoomNumber As String
    <DataMember> Public GuestName As String
    <DataMember> Public MemberCD As Long
    <DataMember> Public TotalCharge As Integer
    <DataMember> Public CanUsePoint As Boolean
    <DataMember> Public AvailablePoints As Integer
End Class
