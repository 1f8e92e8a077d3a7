Imports System.Runtime.Serialization

''' <summary>
''' Data-contract record of one terminal's state: money unit and printer status strings, a count
''' string, and an error flag.
''' </summary>
<DataContract>
Public Class TerminalInfo
    <DataMember> Public TerminalID As Integer
    <DataMember> Public MoneyUnitStatus As String
    <DataMember> Public MoneyUnitCounts As String
    <DataMember> Public PrinterStatus As String
    <DataMember> Public OnError As Boolean
End Class
