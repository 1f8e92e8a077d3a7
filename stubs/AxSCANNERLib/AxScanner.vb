' 代替: スキャナ OCX の ActiveX ラッパー AxSCANNERLib.AxScanner (ScannerContainer が載せる)。
' スキャナはつながっていない。Open/ClaimDevice/DeviceEnabled の状態と設定値を覚え、DirectIO は
' 実機がないときと同じく OPOS_E_NOHARDWARE を返す。読み取りは起きないので DataEvent は上がらない。
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class AxScanner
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

    Public Event DataEvent(ByVal sender As Object, ByVal e As _DScannerEvents_DataEventEvent)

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

    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return NoDevice()
    End Function

    Public Property DataEventEnabled As Boolean
    Public ReadOnly Property ScanData As String = ""

End Class

Public Class _DScannerEvents_DataEventEvent
    Public status As Integer
End Class
