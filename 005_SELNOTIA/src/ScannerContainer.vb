''' <summary>
''' Wraps the scanner control AxScanner1 in plain methods and properties, passing each call straight
''' through and returning the control's integer result codes unchanged. Its DataEvent re-raises the
''' control's event with the container as sender, and FujitsuScanner handles that event.
''' </summary>
Public Class ScannerContainer

    Delegate Sub DataEventEventHandler(ByVal sender As Object, ByVal e As AxSCANNERLib._DScannerEvents_DataEventEvent)

    Public Event DataEvent As DataEventEventHandler

    Public Function Open(ByVal deviceName As String) As Integer
        Return AxScanner1.Open(deviceName)
    End Function

    Public Function Close() As Integer
        Return AxScanner1.Close()
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Return AxScanner1.ClaimDevice(timeout)
    End Function

    Public Function ReleaseDevice() As Integer
        Return AxScanner1.ReleaseDevice()
    End Function

    ''' <summary>
    ''' pData and pString are ByRef, so any values the control writes back reach the caller.
    ''' </summary>
    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return AxScanner1.DirectIO(command, pData, pString)
    End Function

    Public Property DeviceEnabled() As Boolean
        Get
            Return AxScanner1.DeviceEnabled
        End Get
        Set(ByVal value As Boolean)
            AxScanner1.DeviceEnabled = value
        End Set
    End Property

    Public Property DataEventEnabled() As Boolean
        Get
            Return AxScanner1.DataEventEnabled
        End Get
        Set(ByVal value As Boolean)
            AxScanner1.DataEventEnabled = value
        End Set
    End Property

    Public ReadOnly Property ResultCode() As Integer
        Get
            Return AxScanner1.ResultCode
        End Get
    End Property

    ''' <summary>
    ''' FujitsuScanner reads this right after a failed Open or ClaimDevice to log the extended code.
    ''' </summary>
    Public ReadOnly Property ResultCodeExtended() As Integer
        Get
            Return AxScanner1.ResultCodeExtended
        End Get
    End Property

    Public ReadOnly Property ScanData() As String
        Get
            Return AxScanner1.ScanData
        End Get
    End Property

    Private Sub AxScanner1_DataEvent(sender As Object, e As AxSCANNERLib._DScannerEvents_DataEventEvent) Handles AxScanner1.DataEvent
        ' The container replaces the original sender, so handlers see the container; the event
        ' arguments pass through unchanged.
        RaiseEvent DataEvent(Me, e)
    End Sub
End Class
