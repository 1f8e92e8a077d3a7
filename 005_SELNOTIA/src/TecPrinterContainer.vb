''' <summary>
''' Wraps the OPOS printer control AxOPOSPrinter1: each method and property forwards to the control
''' and returns its result code or value unchanged, and the control's StatusUpdate and DirectIO
''' events are raised again from this object. Callers open and claim the device, set DeviceEnabled,
''' print to a station such as OposConstants.PTR_S_RECEIPT, and finally release and close.
''' </summary>
Public Class TecPrinterContainer

    ''' <summary>
    ''' Both events pass the control's event arguments through untouched but give this container,
    ''' not the inner control, as sender.
    ''' </summary>
    Public Event StatusUpdateEvent(sender As Object, e As AxOPOSPRINTERLib._DOPOSPrinterEvents_StatusUpdateEventEvent)
    Public Event DirectIOEvent(sender As Object, e As AxOPOSPRINTERLib._DOPOSPrinterEvents_DirectIOEventEvent)

    ''' <summary>
    ''' Like the other methods, returns the OPOS result code, where zero means success; the same
    ''' code stays readable through ResultCode.
    ''' </summary>
    Public Function Open(ByVal deviceName As String) As Integer
        Return AxOPOSPrinter1.Open(deviceName)
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Return AxOPOSPrinter1.ClaimDevice(timeout)
    End Function

    Public Function ReleaseDevice() As Integer
        Return AxOPOSPrinter1.ReleaseDevice()
    End Function

    Public Function Close() As Integer
        Return AxOPOSPrinter1.Close()
    End Function

    ''' <summary>
    ''' pData and pString are ByRef, so values the control writes back for a command reach the
    ''' caller.
    ''' </summary>
    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return AxOPOSPrinter1.DirectIO(command, pData, pString)
    End Function

    Public Function PrintNormal(ByVal station As Integer, ByVal data As String) As Integer
        Return AxOPOSPrinter1.PrintNormal(station, data)
    End Function

    Public Function PrintBitmap(ByVal station As Integer, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer) As Integer
        Return AxOPOSPrinter1.PrintBitmap(station, fileName, width, alignment)
    End Function

    ''' <summary>
    ''' Fits the OposConstants values: a PTR_BCS symbology, PTR_BC_CENTER alignment and
    ''' PTR_BC_TEXT_NONE textposition, which is taken as Short.
    ''' </summary>
    Public Function PrintBarcode(ByVal station As Integer, ByVal data As String, ByVal symbology As Integer, ByVal height As Integer, ByVal width As Integer, ByVal alignment As Integer, ByVal textposition As Short) As Integer
        Return AxOPOSPrinter1.PrintBarCode(station, data, symbology, height, width, alignment, textposition)
    End Function

    Public ReadOnly Property Claimed() As Boolean
        Get
            Return AxOPOSPrinter1.Claimed
        End Get
    End Property

    ''' <summary>
    ''' Under OPOS the device must be claimed before enabling succeeds, and output calls fail while
    ''' it is disabled.
    ''' </summary>
    Public Property DeviceEnabled() As Boolean
        Get
            Return AxOPOSPrinter1.DeviceEnabled
        End Get
        Set(ByVal vNewValue As Boolean)
            AxOPOSPrinter1.DeviceEnabled = vNewValue
        End Set
    End Property

    Public ReadOnly Property ResultCode() As Integer
        Get
            Return AxOPOSPrinter1.ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended() As Integer
        Get
            Return AxOPOSPrinter1.ResultCodeExtended
        End Get
    End Property

    Public Property RecLetterQuality() As Boolean
        Get
            Return AxOPOSPrinter1.RecLetterQuality
        End Get
        Set(ByVal vNewValue As Boolean)
            AxOPOSPrinter1.RecLetterQuality = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Unlike the print calls this returns nothing, so check ResultCode to learn whether the bitmap
    ''' was registered.
    ''' </summary>
    Public Sub SetBitmap(ByVal number As Integer, ByVal station As Integer, ByVal filename As String, ByVal width As Integer, ByVal alignment As Integer)
        AxOPOSPrinter1.SetBitmap(number, station, filename, width, alignment)
    End Sub

    Private Sub AxOPOSPrinter1_DirectIOEvent(sender As Object, e As AxOPOSPRINTERLib._DOPOSPrinterEvents_DirectIOEventEvent) Handles AxOPOSPrinter1.DirectIOEvent
        RaiseEvent DirectIOEvent(Me, e)
    End Sub

    Private Sub AxOPOSPrinter1_StatusUpdateEvent(sender As Object, e As AxOPOSPRINTERLib._DOPOSPrinterEvents_StatusUpdateEventEvent) Handles AxOPOSPrinter1.StatusUpdateEvent
        RaiseEvent StatusUpdateEvent(Me, e)
    End Sub
End Class
