' Wraps the OPOS cash changer ActiveX control AxCashChanger1 behind a plain .NET surface. Every
' method and property forwards one-to-one to the control and returns its value or result code
' unchanged. The three control events are re-raised with this container's own argument types and
' with the container as sender. No state is kept here; all of it lives in the control. Callers
' follow the OPOS order: Open, ClaimDevice and setting DeviceEnabled, then the deposit or dispense
' work, then ReleaseDevice and Close.
Imports SELNOTIA.GloryMoneyUnit

Public Class GloryMoneyUnitContainer


    ''' <summary>
    ''' The returned code is the only failure signal this wrapper passes on; it adds no check, so
    ''' callers must test it and read ResultCodeExtended for detail.
    ''' </summary>
    Public Function Open(ByVal deviceName As String) As Integer
        Return AxCashChanger1.Open(deviceName)
    End Function

    ''' <summary>
    ''' Exclusive access must be claimed before DeviceEnabled can be set or any deposit or dispense
    ''' call is made. The timeout is in milliseconds, as OPOS defines it.
    ''' </summary>
    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Return AxCashChanger1.ClaimDevice(timeout)
    End Function

    Public Function ReleaseDevice() As Integer
        Return AxCashChanger1.ReleaseDevice()
    End Function

    Public Function Close() As Integer
        Return AxCashChanger1.Close()
    End Function

    ''' <summary>
    ''' BeginDeposit, FixDeposit and EndDeposit form one deposit cycle and are called in that order.
    ''' DepositAmount, DepositCounts and DepositStatus report on the cycle in progress.
    ''' </summary>
    Public Function BeginDeposit() As Integer
        Return AxCashChanger1.BeginDeposit()
    End Function

    Public Function FixDeposit() As Integer
        Return AxCashChanger1.FixDeposit()
    End Function

    ''' <summary>
    ''' success is an OPOS deposit-end constant passed through untouched; this wrapper does not
    ''' validate it.
    ''' </summary>
    Public Function EndDeposit(ByVal success As Integer) As Integer
        Return AxCashChanger1.EndDeposit(success)
    End Function

    Public Function DispenseChange(ByVal amount As Integer) As Integer
        Return AxCashChanger1.DispenseChange(amount)
    End Function

    ''' <summary>
    ''' cashCounts is in the OPOS cash-counts string format and is handed over as is; the cash goes
    ''' to the exit selected through CurrentExit.
    ''' </summary>
    Public Function DispenseCash(ByVal cashCounts As String) As Integer
        Return AxCashChanger1.DispenseCash(cashCounts)
    End Function

    ''' <summary>
    ''' Both ByRef arguments are filled by the control, so after the call the caller's variables
    ''' hold the counts string and the discrepancy flag.
    ''' </summary>
    Public Function ReadCashCounts(ByRef pCashCounts As String, ByRef pDiscrepancy As Boolean) As Integer
        Return AxCashChanger1.ReadCashCounts(pCashCounts, pDiscrepancy)
    End Function

    ''' <summary>
    ''' This is a vendor-specific command channel: command, pData and pString are passed through,
    ''' and the control may overwrite pData and pString.
    ''' </summary>
    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return AxCashChanger1.DirectIO(command, pData, pString)
    End Function

    Public Property DeviceEnabled As Boolean
        Get
            Return AxCashChanger1.DeviceEnabled
        End Get
        Set(ByVal value As Boolean)
            AxCashChanger1.DeviceEnabled = value
        End Set
    End Property

    Public ReadOnly Property Claimed As Boolean
        Get
            Return AxCashChanger1.Claimed
        End Get
    End Property

    Public ReadOnly Property ResultCode As Integer
        Get
            Return AxCashChanger1.ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended As Integer
        Get
            Return AxCashChanger1.ResultCodeExtended
        End Get
    End Property

    Public ReadOnly Property DepositAmount As Integer
        Get
            Return AxCashChanger1.DepositAmount
        End Get
    End Property

    Public ReadOnly Property DepositCounts As String
        Get
            Return AxCashChanger1.DepositCounts
        End Get
    End Property

    Public ReadOnly Property DepositStatus As Integer
        Get
            Return AxCashChanger1.DepositStatus
        End Get
    End Property

    Public Property CurrentExit As Integer
        Get
            Return AxCashChanger1.CurrentExit
        End Get
        Set(ByVal value As Integer)
            AxCashChanger1.CurrentExit = value
        End Set
    End Property

    Public Event StatusUpdateEvent(ByVal sender As Object, ByVal e As OposStatusUpdateEventArgs)
    ''' <summary>
    ''' The control's sender is dropped and replaced by Me, so subscribers see the container. e.data
    ''' is assigned into the wrapper's own args type, so handlers need no reference to the ActiveX
    ''' interop types.
    ''' </summary>
    Private Sub AxCashChanger1_StatusUpdateEvent(ByVal sender As Object, ByVal e As AxOposCashChanger_CCO._IOPOSCashChangerEvents_StatusUpdateEventEvent) Handles AxCashChanger1.StatusUpdateEvent
        RaiseEvent StatusUpdateEvent(Me, New OposStatusUpdateEventArgs() With {.data = e.data})
    End Sub

    Public Event DirectIOEvent(ByVal sender As Object, ByVal e As OposDirectIOEventArgs)
    Private Sub AxCashChanger1_DirectIOEvent(ByVal sender As Object, ByVal e As AxOposCashChanger_CCO._IOPOSCashChangerEvents_DirectIOEventEvent) Handles AxCashChanger1.DirectIOEvent
        ' The control delivers pData as an integer; here it is wrapped in an IntPtr, so handlers
        ' receive a pointer-sized value with the same number.
        RaiseEvent DirectIOEvent(Me, New OposDirectIOEventArgs() With {.eventNumber = e.eventNumber, .pData = New System.IntPtr(e.pData), .pString = e.pString})
    End Sub

    Public Event DataEvent(ByVal sender As Object, ByVal e As OposDataEventArgs)
    Private Sub AxCashChanger1_DataEvent(ByVal sender As Object, ByVal e As AxOposCashChanger_CCO._IOPOSCashChangerEvents_DataEventEvent) Handles AxCashChanger1.DataEvent
        ' Unlike DirectIOEvent, pData is passed on as the integer it arrives as.
        RaiseEvent DataEvent(Me, New OposDataEventArgs() With {.eventNumber = e.eventNumber, .pData = e.pData, .pString = e.pString})
    End Sub

    ''' <summary>
    ''' When AsyncMode is True, dispense calls return before they finish, and the outcome is read
    ''' later from AsyncResultCode and AsyncResultCodeExtended rather than from the return value.
    ''' </summary>
    Public Property AsyncMode As Boolean
        Get
            Return AxCashChanger1.AsyncMode
        End Get
        Set(ByVal value As Boolean)
            AxCashChanger1.AsyncMode = value
        End Set
    End Property

    Public ReadOnly Property AsyncResultCode As Integer
        Get
            Return AxCashChanger1.AsyncResultCode
        End Get
    End Property

    Public ReadOnly Property AsyncResultCodeExtended As Integer
        Get
            Return AxCashChanger1.AsyncResultCodeExtended
        End Get
    End Property

End Class
