' 代替: J-Mups 決済端末 (EVRW) の ActiveX ラッパー AxJMUPS_EMV_EVRWCOLib.AxEVRW (J_MupsContainer が載せる)。
' 端末はつながっていない。Open/ClaimDevice/DeviceEnabled の状態と設定値 (金額など) を覚え、端末と
' やりとりする操作は実機がないときと同じく OPOS_E_NOHARDWARE を返す。取引は起きないので結果の項目は空。
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class AxEVRW
    Inherits Control
    Implements ISupportInitialize

    Private Const OPOS_SUCCESS As Integer = 0
    Private Const OPOS_E_CLOSED As Integer = 101
    Private Const OPOS_E_NOTCLAIMED As Integer = 103
    Private Const OPOS_E_DISABLED As Integer = 105
    Private Const OPOS_E_ILLEGAL As Integer = 106
    Private Const OPOS_E_NOHARDWARE As Integer = 107

    Private _Opened As Boolean
    Private _Claimed As Boolean
    Private _Enabled As Boolean
    Private _ResultCode As Integer = OPOS_E_CLOSED

    Public Event DataEvent(ByVal sender As Object, ByVal e As _DEVRWEvents_DataEventEvent)
    Public Event ErrorEvent(ByVal sender As Object, ByVal e As _DEVRWEvents_ErrorEventEvent)
    Public Event OutputCompleteEvent(ByVal sender As Object, ByVal e As _DEVRWEvents_OutputCompleteEventEvent)

    ' フォームデザイナが設定する (中身は使わない)
    Public Property OcxState As AxHost.State

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

    Private Function Done(ByVal rc As Integer) As Integer
        _ResultCode = rc
        Return rc
    End Function

    ' 状態が揃っていれば、機械がないことを返す
    Private Function NoDevice() As Integer
        If Not _Opened Then Return Done(OPOS_E_CLOSED)
        If Not _Claimed Then Return Done(OPOS_E_NOTCLAIMED)
        If Not _Enabled Then Return Done(OPOS_E_DISABLED)
        Return Done(OPOS_E_NOHARDWARE)
    End Function

    Public Function Open(ByVal deviceName As String) As Integer
        If _Opened Then Return Done(OPOS_E_ILLEGAL)
        _Opened = True
        Return Done(OPOS_SUCCESS)
    End Function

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

    Public Function StartService(ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AuthorizeSales(ByVal sequenceNumber As Integer, ByVal amount As Decimal, ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AuthorizeVoid(ByVal sequenceNumber As Integer, ByVal amount As Decimal, ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AuthorizeRefund(ByVal sequenceNumber As Integer, ByVal amount As Decimal, ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function ReadValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function SubtractValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function CancelValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AccessDailyLog(ByVal sequenceNumber As Integer, ByVal type As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByVal pString As String) As Integer
        Return NoDevice()
    End Function

    ' 入出力の待ち行列を空にするだけなので端末は要らない
    Public Function ClearInput() As Integer
        If Not _Opened Then Return Done(OPOS_E_CLOSED)
        If Not _Claimed Then Return Done(OPOS_E_NOTCLAIMED)
        Return Done(OPOS_SUCCESS)
    End Function

    Public Function ClearOutput() As Integer
        Return ClearInput()
    End Function

    Public Property AsyncMode As Boolean
    Public Property DataEventEnabled As Boolean
    Public Property TrainingMode As Boolean
    Public Property CurrentService As String = ""
    Public Property Amount As Decimal
    Public Property AdditionalSecurityInformation As String = ""
    Public ReadOnly Property SequenceNumber As Integer = 0
    Public ReadOnly Property TransactionType As Integer = 0
    Public ReadOnly Property PaymentCondition As Integer = 0
    Public ReadOnly Property SettledAmount As Decimal = 0
    Public ReadOnly Property AccountNumber As String = ""
    Public ReadOnly Property ApprovalCode As String = ""
    Public ReadOnly Property CardCompanyID As String = ""
    Public ReadOnly Property CenterResultCode As String = ""
    Public ReadOnly Property SlipNumber As String = ""

End Class

Public Class _DEVRWEvents_DataEventEvent
    Public status As Integer
End Class

Public Class _DEVRWEvents_ErrorEventEvent
    Public resultCode As Integer
    Public resultCodeExtended As Integer
    Public pErrorResponse As Integer
End Class

Public Class _DEVRWEvents_OutputCompleteEventEvent
    Public outputID As Integer
End Class
