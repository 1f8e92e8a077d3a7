''' <summary>
''' Abstract base for scanners whose subclasses supply a control, Start and Stop, and report reads
''' through RaiseScanData, where ScanData handlers can set StopReading.
''' </summary>
Public MustInherit Class BarcodeScanner
    Public Event ScanData(sender As Object, e As ScanDataEventArgs)
    Public MustOverride Function GetControl() As Windows.Forms.Control
    Protected Sub RaiseScanData(sender As Object, e As ScanDataEventArgs)
        Dim ee As New ScanDataEventArgs
        With ee
            .Data = e.Data
            .StopReading = e.StopReading
        End With
        RaiseEvent ScanData(sender, ee)
        ' Only StopReading is copied back to the caller's args, so changes a handler makes to Data
        ' stay with the copy.
        e.StopReading = ee.StopReading
    End Sub

    Public Class ScanDataEventArgs
        Inherits System.EventArgs
        Public Data As String
        Public StopReading As Boolean
    End Class
    Public MustOverride Sub Start()
    Public MustOverride Sub [Stop]()
End Class
