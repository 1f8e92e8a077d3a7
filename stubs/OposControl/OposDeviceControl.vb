' 代替の共通部分: OPOS 装置の ActiveX ラッパーの代替 (プリンタ、POSPrinter、釣銭機、スキャナ、POSPower、EVRW) の基底。
' Open/ClaimDevice/ReleaseDevice/Close/DeviceEnabled の状態を OPOS の規則どおりに覚えて ResultCode に残す
' (101 クローズ中、103 未占有、105 無効、106 不正)。機械はつながっていないので、DeviceEnabled = True は
' 107 OPOS_E_NOHARDWARE で失敗して無効のまま (操作は 105)。DeviceEnabled を使わない装置は状態が揃えば 107。
Public MustInherit Class OposDeviceControl
    Inherits AxControl

    Protected Const OPOS_SUCCESS As Integer = 0
    Protected Const OPOS_E_CLOSED As Integer = 101
    Protected Const OPOS_E_NOTCLAIMED As Integer = 103
    Protected Const OPOS_E_DISABLED As Integer = 105
    Protected Const OPOS_E_ILLEGAL As Integer = 106
    Protected Const OPOS_E_NOHARDWARE As Integer = 107

    Private _Opened As Boolean
    Private _Claimed As Boolean
    Private _Enabled As Boolean
    Private _ResultCode As Integer = OPOS_E_CLOSED

    Protected Function Done(ByVal rc As Integer) As Integer
        _ResultCode = rc
        Return rc
    End Function

    ' 状態が揃っていれば、機械がないことを返す
    Protected Function NoDevice() As Integer
        If Not _Opened Then Return Done(OPOS_E_CLOSED)
        If Not _Claimed Then Return Done(OPOS_E_NOTCLAIMED)
        If Not _Enabled AndAlso UsesDeviceEnabled Then Return Done(OPOS_E_DISABLED)
        Return Done(OPOS_E_NOHARDWARE)
    End Function

    ' DeviceEnabled を使わない装置 (POSPower) は False にする
    Protected Overridable ReadOnly Property UsesDeviceEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Protected ReadOnly Property Opened As Boolean
        Get
            Return _Opened
        End Get
    End Property

    ''' <summary>
    ''' deviceName is ignored, so any name opens. A real OPOS control fails to open a device name it
    ''' cannot find.
    ''' </summary>
    Public Function Open(ByVal deviceName As String) As Integer
        If _Opened Then Return Done(OPOS_E_ILLEGAL)
        _Opened = True
        Return Done(OPOS_SUCCESS)
    End Function

    ''' <summary>
    ''' timeout is ignored, and the claim succeeds at once whenever the control is open.
    ''' </summary>
    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        If Not _Opened Then Return Done(OPOS_E_CLOSED)
        _Claimed = True
        Return Done(OPOS_SUCCESS)
    End Function

    Public Function ReleaseDevice() As Integer
        If Not _Opened Then Return Done(OPOS_E_CLOSED)
        If Not _Claimed Then Return Done(OPOS_E_ILLEGAL)
        _Claimed = False
        _Enabled = False
        Return Done(OPOS_SUCCESS)
    End Function

    Public Function Close() As Integer
        If Not _Opened Then Return Done(OPOS_E_CLOSED)
        _Opened = False
        _Claimed = False
        _Enabled = False
        Return Done(OPOS_SUCCESS)
    End Function

    Public ReadOnly Property Claimed As Boolean
        Get
            Return _Claimed
        End Get
    End Property

    Public Property DeviceEnabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            If Not _Opened Then
                Done(OPOS_E_CLOSED)
            ElseIf Not _Claimed Then
                Done(OPOS_E_NOTCLAIMED)
            ElseIf value Then
                ' 機械がないので有効にできない
                Done(OPOS_E_NOHARDWARE)
            Else
                _Enabled = value
                Done(OPOS_SUCCESS)
            End If
        End Set
    End Property

    Public ReadOnly Property ResultCode As Integer
        Get
            Return _ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended As Integer = 0

    ''' <summary>
    ''' command, pData and pString are ignored and left as they were. A real control hands them to
    ''' its service.
    ''' </summary>
    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return NoDevice()
    End Function

End Class
