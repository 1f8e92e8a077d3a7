''' <summary>
''' Wraps the OPOS scanner control AxOPOSSCAN1, forwarding calls and returning its result codes
''' unchanged, and raises each DataEvent again with this container as sender. After Open,
''' ClaimDevice and setting DeviceEnabled and DataEventEnabled, a scan fires DataEvent and the
''' handler reads ScanData.
''' </summary>
Public Class TecScannerContainer

    Public Event DataEvent(sender As Object, e As AxOPOSSCANLib._DOPOSSCANEvents_DataEventEvent)

    Private Sub AxOPOSSCAN1_DataEvent(sender As Object, e As AxOPOSSCANLib._DOPOSSCANEvents_DataEventEvent) Handles AxOPOSSCAN1.DataEvent
        RaiseEvent DataEvent(Me, e)
    End Sub

    Public Function Open(ByVal deviceName As String) As Integer
        Return AxOPOSSCAN1.Open(deviceName)
    End Function

    Public Function Close() As Integer
        Return AxOPOSSCAN1.Close()
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Return AxOPOSSCAN1.ClaimDevice(timeout)
    End Function

    Public Function ReleaseDevice() As Integer
        Return AxOPOSSCAN1.ReleaseDevice()
    End Function

    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return AxOPOSSCAN1.DirectIO(command, pData, pString)
    End Function

    Public Property DeviceEnabled() As Boolean
        Get
            Return AxOPOSSCAN1.DeviceEnabled
        End Get
        Set(ByVal vNewValue As Boolean)
            AxOPOSSCAN1.DeviceEnabled = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' OPOS clears this flag when it delivers a DataEvent, so a handler must set it True again to
    ''' receive the next scan.
    ''' </summary>
    Public Property DataEventEnabled() As Boolean
        Get
            Return AxOPOSSCAN1.DataEventEnabled
        End Get
        Set(ByVal vNewValue As Boolean)
            AxOPOSSCAN1.DataEventEnabled = vNewValue
        End Set
    End Property

    Public ReadOnly Property ResultCode() As Integer
        Get
            Return AxOPOSSCAN1.ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended() As Integer
        Get
            Return AxOPOSSCAN1.ResultCodeExtended
        End Get
    End Property

    ''' <summary>
    ''' Holds the data from the latest scan, so read it in the DataEvent handler before the next
    ''' scan arrives.
    ''' </summary>
    Public ReadOnly Property ScanData() As String
        Get
            Return AxOPOSSCAN1.ScanData
        End Get
    End Property
End Class
