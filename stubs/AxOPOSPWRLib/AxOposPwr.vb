' 代替: OPOS POSPower OCX の ActiveX ラッパー AxOPOSPWRLib.AxOposPwr (TecPosPowerContainer が載せる)。
' 電源装置はつながっていない。Open/ClaimDevice の状態を覚え、DirectIO は
' 実機がないときと同じく OPOS_E_NOHARDWARE を返す。
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class AxOposPwr
    Inherits Control
    Implements ISupportInitialize

    Private Const OPOS_SUCCESS As Integer = 0
    Private Const OPOS_E_CLOSED As Integer = 101
    Private Const OPOS_E_NOTCLAIMED As Integer = 103
    Private Const OPOS_E_ILLEGAL As Integer = 106
    Private Const OPOS_E_NOHARDWARE As Integer = 107

    Private _Opened As Boolean
    Private _Claimed As Boolean
    Private _ResultCode As Integer = OPOS_E_CLOSED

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
        Return Done(OPOS_SUCCESS)
    End Function

    Public Function Close() As Integer
        If Not _Opened Then Return Done(OPOS_E_CLOSED)
        _Opened = False
        _Claimed = False
        Return Done(OPOS_SUCCESS)
    End Function

    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return NoDevice()
    End Function

End Class
