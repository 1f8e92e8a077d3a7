''' <summary>
''' Wraps the OPOS POS printer control hosted in this container so that callers can drive the
''' printer through plain methods and properties. Each member forwards to that one hosted control
''' and returns its OPOS result code or property value unchanged. Callers follow the usual OPOS
''' order: Open, ClaimDevice, set DeviceEnabled, print, then ReleaseDevice and Close. Status changes
''' from the control are raised again as this container's own StatusUpdateEvent. When the window
''' handle is destroyed, Close runs first, so the device is closed before the control goes away.
''' </summary>
Public Class IMUPrinterContainer
    Event StatusUpdateEvent(ByVal sender As Object, ByVal e As AxOposPOSPrinter_CCO._IOPOSPOSPrinterEvents_StatusUpdateEventEvent)

    Public Sub New()

        ' この呼び出しは必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Protected Overrides Sub DestroyHandle()
        ' Close runs before the base call so the device is shut while the hosted control still
        ' exists; its result code is discarded.
        Me.Close()
        MyBase.DestroyHandle()
    End Sub

    Public Function Open(ByVal deviceName As String) As Integer
        Return Me.AxOPOSPOSPrinter1.Open(deviceName)
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        ' Letter quality is switched on at every claim, so a caller that turned it off earlier
        ' gets it back on each ClaimDevice; only the claim's result code is returned.
        Me.AxOPOSPOSPrinter1.RecLetterQuality = True
        Return Me.AxOPOSPOSPrinter1.ClaimDevice(timeout)
    End Function

    Public Function ReleaseDevice() As Integer
        Return Me.AxOPOSPOSPrinter1.ReleaseDevice()
    End Function

    Public Function Close() As Integer
        Return Me.AxOPOSPOSPrinter1.Close()
    End Function

    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        ' pData and pString are ByRef so that values the service writes back reach the caller.
        Return Me.AxOPOSPOSPrinter1.DirectIO(command, pData, pString)

    End Function

    Public Function PrintNormal(ByVal station As Integer, ByVal data As String) As Integer
        Return Me.AxOPOSPOSPrinter1.PrintNormal(station, data)
    End Function

    Public Function PrintBitmap(ByVal station As Integer, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer) As Integer
        Return Me.AxOPOSPOSPrinter1.PrintBitmap(station, fileName, width, alignment)
    End Function

    Public Function PrintBarcode(ByVal station As Integer, ByVal data As String, ByVal symbology As Integer, ByVal height As Integer, ByVal width As Integer, ByVal alignment As Integer, ByVal textposition As Short) As Integer
        Return Me.AxOPOSPOSPrinter1.PrintBarCode(station, data, symbology, height, width, alignment, textposition)
    End Function

    Public ReadOnly Property Claimed() As Boolean
        Get
            Return Me.AxOPOSPOSPrinter1.Claimed
        End Get
    End Property

    Public Property DeviceEnabled() As Boolean
        Get
            Return Me.AxOPOSPOSPrinter1.DeviceEnabled
        End Get
        Set(ByVal Value As Boolean)
            Me.AxOPOSPOSPrinter1.DeviceEnabled = Value
        End Set
    End Property

    Public ReadOnly Property ResultCode() As Integer
        Get
            Return Me.AxOPOSPOSPrinter1.ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended() As Integer
        Get
            Return Me.AxOPOSPOSPrinter1.ResultCodeExtended
        End Get
    End Property

    Public Property RecLetterQuality() As Boolean
        Get
            Return Me.AxOPOSPOSPrinter1.RecLetterQuality
        End Get
        Set(ByVal Value As Boolean)
            Me.AxOPOSPOSPrinter1.RecLetterQuality = Value
        End Set
    End Property

    Public Property RecLineSpacing() As Integer
        Get
            Return Me.AxOPOSPOSPrinter1.RecLineSpacing
        End Get
        Set(ByVal Value As Integer)
            Me.AxOPOSPOSPrinter1.RecLineSpacing = Value
        End Set
    End Property

    Public ReadOnly Property RecLineCharsList() As String
        Get
            Return Me.AxOPOSPOSPrinter1.RecLineCharsList
        End Get
    End Property

    Public Property RecLineChars() As Integer
        Get
            Return Me.AxOPOSPOSPrinter1.RecLineChars
        End Get
        Set(ByVal Value As Integer)
            Me.AxOPOSPOSPrinter1.RecLineChars = Value
        End Set
    End Property

    Public ReadOnly Property PaperEnd() As Boolean
        Get
            ' Only the receipt station's empty sensor is reported; the result means something only
            ' where CapRecEmptySensor is true.
            Return Me.AxOPOSPOSPrinter1.RecEmpty
        End Get
    End Property

    Public ReadOnly Property PaperNearEnd() As Boolean
        Get
            ' Reads the receipt near-end sensor, which is meaningful only where
            ' CapRecNearEndSensor is true.
            Return Me.AxOPOSPOSPrinter1.RecNearEnd
        End Get
    End Property

    ' ステータスアップデートイベントの中継
    Private Sub AxOPOSPOSPrinter1_StatusUpdateEvent(ByVal sender As Object, ByVal e As AxOposPOSPrinter_CCO._IOPOSPOSPrinterEvents_StatusUpdateEventEvent) Handles AxOPOSPOSPrinter1.StatusUpdateEvent
        ' The sender is replaced by this container, while the event arguments carrying the status
        ' value pass through untouched.
        RaiseEvent StatusUpdateEvent(Me, e)
    End Sub

    Public Property CharacterSet() As Integer
        Get
            Return Me.AxOPOSPOSPrinter1.CharacterSet
        End Get
        Set(ByVal Value As Integer)
            Me.AxOPOSPOSPrinter1.CharacterSet = Value
        End Set
    End Property

    Public ReadOnly Property RecLineWidth() As Integer
        Get
            Return Me.AxOPOSPOSPrinter1.RecLineWidth
        End Get
    End Property

    Public ReadOnly Property CapRecEmptySensor() As Boolean
        Get
            Return Me.AxOPOSPOSPrinter1.CapRecEmptySensor
        End Get
    End Property

    Public ReadOnly Property CapRecNearEndSensor() As Boolean
        Get
            Return Me.AxOPOSPOSPrinter1.CapRecNearEndSensor
        End Get
    End Property

    Public Property FlagWhenIdle() As Boolean
        Get
            Return Me.AxOPOSPOSPrinter1.FlagWhenIdle
        End Get
        Set(ByVal Value As Boolean)
            ' When set, the OPOS device signals idle output through a status update, which reaches
            ' callers via StatusUpdateEvent.
            Me.AxOPOSPOSPrinter1.FlagWhenIdle = Value
        End Set

    End Property

    Public Property AsyncMode() As Boolean
        Get
            Return Me.AxOPOSPOSPrinter1.AsyncMode
        End Get
        Set(ByVal Value As Boolean)
            ' With async mode on, print calls return before output finishes, so their return code
            ' no longer reports the printing outcome.
            Me.AxOPOSPOSPrinter1.AsyncMode = Value
        End Set
    End Property

    Public Sub StatusUpdate()
        ' Passes a fixed 0 to the control's status update entry point and returns nothing to the
        ' caller.
        AxOPOSPOSPrinter1.SOStatusUpdate(0)
    End Sub

    Public Function CheckHealth(ByVal level As Integer) As Integer
        ' The level is passed through unchanged, and the OPOS result code is returned as is.
        Return AxOPOSPOSPrinter1.CheckHealth(level)
    End Function
End Class
