''' <summary>
''' Connects the scanner control to the BarcodeScanner base class. Start opens, claims and enables
''' the device, Stop undoes this in reverse order, and each scan arriving through the container's
''' DataEvent has its prefix stripped and is passed to subscribers via RaiseScanData. The _Open flag
''' keeps repeated Start or Stop calls from reopening or re-closing the device. Start uses _Scanner
''' directly, so GetControl must have created the container first.
''' </summary>
Public Class FujitsuScanner
    Inherits BarcodeScanner


    Private WithEvents _Scanner As ScannerContainer
    Const DIO_SETCODETYPE As Integer = 2
    Const BARCODE_CODE39 As Integer = 3

    Dim _Open As Boolean


    Public Overrides Function GetControl() As Control
        If _Scanner Is Nothing Then
            _Scanner = New ScannerContainer()
        End If
        Return _Scanner
    End Function

    Public Sub New()
    End Sub


    Public Overrides Sub Start()
        ' If Open fails, nothing is held and _Open stays False, so the next Start tries again; if
        ' the claim fails, the device is closed before returning.
        If Not _Open Then
            Dim ret As Integer = _Scanner.Open("FujitsuFP7PSC2")
            Logger.WriteTrace("Scanner", "Open({0})={1}", "FujitsuFP7PSC2", ret)
            If Not ret = 0 Then
                Logger.Write("Scanner", "Open Error ({0},{1})", ret, _Scanner.ResultCodeExtended)
                Return
            End If
            ret = _Scanner.ClaimDevice(0)
            Logger.WriteTrace("Scanner", "Claim(0)={0}", ret)
            If Not ret = 0 Then
                Logger.Write("Scanner", "Claim Error ({0},{1})", ret, _Scanner.ResultCodeExtended)
                _Scanner.Close()
                Return
            End If
            _Scanner.DeviceEnabled = True
            _Scanner.DataEventEnabled = True
            _Open = True
        End If
    End Sub


    Public Overrides Sub [Stop]()
        If _Open Then
            ' Reverses Start in order: data events first, then the device, then the claim, then
            ' the open handle.
            _Scanner.DataEventEnabled = False
            _Scanner.DeviceEnabled = False
            _Scanner.ReleaseDevice()
            _Scanner.Close()
            Logger.WriteTrace("Scanner", "Close")
            _Open = False
        End If
    End Sub


    ' FOR AX HOST
    Private Sub _Scanner_DataEvent(sender As Object, e As AxSCANNERLib._DScannerEvents_DataEventEvent) Handles _Scanner.DataEvent
        Dim data As String = _Scanner.ScanData
        Dim body As String
        ' Example: "FF12345" gives "12345" and "A4901" gives "4901"; every prefix other than "FF"
        ' loses one character.
        If data.StartsWith("FF") Then
            body = data.Substring(2)
        ElseIf data.StartsWith("M") OrElse data.StartsWith("N") Then
            body = data.Substring(1)
        Else
            body = data.Substring(1)
        End If
        Logger.WriteTrace("Scanner", "data={0} body={1}", data, body)
        Dim arg As New BarcodeScanner.ScanDataEventArgs() With {.Data = body}
        Me.RaiseScanData(Me, arg)
        Logger.WriteTrace("Scanner", "StopReading={0}", arg.StopReading)
        ' A subscriber that sets StopReading causes the device to be disabled without being
        ' released; otherwise data events are switched on again so the next scan is delivered.
        If arg.StopReading Then
            _Scanner.DeviceEnabled = False
        Else
            _Scanner.DataEventEnabled = True
        End If
    End Sub
End Class
