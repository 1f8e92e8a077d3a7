''' <summary>
''' Drives an OPOS barcode scanner. Start opens, claims and enables the device chosen from
''' ScannerParams. Each data event strips a leading type prefix from the scan and passes the rest to
''' RaiseScanData, and Stop undoes Start in reverse. GetControl creates _Scanner, which Start then
''' uses, so GetControl has to run first.
''' </summary>
Public Class TecScanner
    Inherits BarcodeScanner
    Dim WithEvents _Scanner As TecScannerContainer
    Dim _Open As Boolean
    Const DEVICENAME As String = "USBSCANNER"
    Const DEVICENAME2 As String = "USBSCANNER.EX"
    Dim _CurrentDevice As String
    Public Overrides Function GetControl() As System.Windows.Forms.Control
        If _Scanner Is Nothing Then
            _Scanner = New TecScannerContainer
        End If
        Return _Scanner
    End Function

    Public Sub New()
    End Sub

    Public Overrides Sub Start()
        If Not _Open Then
            ' ScannerParams containing EXSCANNER, matched case-sensitively, selects the alternate
            ' device name.
            If My.Settings.ScannerParams.IndexOf("EXSCANNER") < 0 Then
                _CurrentDevice = DEVICENAME
            Else
                _CurrentDevice = DEVICENAME2
            End If
            Dim err As Integer = _Scanner.Open(_CurrentDevice)
            Logger.WriteTrace("Scanner", "Open({0})={1}", _CurrentDevice, err)
            If err Then
                Logger.Write("Scanner", "Open Error ({0},{1})", err, _Scanner.ResultCodeExtended)
                Exit Sub
            End If
            ' A timeout of 0 attempts the claim without waiting. _Open is set only after every
            ' step succeeds, so a failed Start can be retried.
            err = _Scanner.ClaimDevice(0)
            Logger.WriteTrace("Scanner", "Claim(0)={0}", err)
            If err Then
                Logger.Write("Scanner", "Claim Error ({0},{1})", err, _Scanner.ResultCodeExtended)
                _Scanner.Close()
                Exit Sub
            End If
            _Scanner.DeviceEnabled = True
            _Scanner.DataEventEnabled = True
            _Open = True
        End If
    End Sub
    Public Overrides Sub [Stop]()
        If _Open Then
            _Scanner.DataEventEnabled = False
            _Scanner.DeviceEnabled = False
            _Scanner.ReleaseDevice()
            _Scanner.Close()
            Logger.WriteTrace("Scanner", "Close")
            _Open = False
        End If
    End Sub

    Private Sub _Scanner_DataEvent(sender As Object, e As AxOPOSSCANLib._DOPOSSCANEvents_DataEventEvent) Handles _Scanner.DataEvent

        ' The prefix length depends on the first characters: "FF" drops 2, N/M/K drop 3, Q drops
        ' 5, anything else 1. For example, "Q1234ABC" yields "ABC".
        Dim data As String = _Scanner.ScanData
        Dim body As String

        'データを切り出し
        If data.StartsWith("FF") Then
            '標準2次元の場合
            body = data.Substring(2)
        ElseIf data.StartsWith("N") OrElse data.StartsWith("M") OrElse data.StartsWith("K") Then
            'JAN8,JAN13,CodeBar
            body = data.Substring(3)
        ElseIf data.StartsWith("Q") Then
            'Qコード
            body = data.Substring(5)
        Else
            body = data.Substring(1)
        End If

        Logger.WriteTrace("Scanner", "data={0} body={1}", data, body)

        Dim ev As New ScanDataEventArgs With {
            .Data = body
            }

        RaiseScanData(Me, ev)
        Logger.WriteTrace("Scanner", "StopReading={0}", ev.StopReading)
        ' OPOS clears DataEventEnabled after delivering each event, so it is re-armed here. If a
        ' handler set StopReading, the device is disabled instead while it stays claimed and _Open
        ' remains True.
        If ev.StopReading Then
            _Scanner.DeviceEnabled = False
        Else
            _Scanner.DataEventEnabled = True
        End If
    End Sub
End Class
