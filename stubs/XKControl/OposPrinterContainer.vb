' 代替: ベンダーのコントロールライブラリ XKControl の OposPrinterContainer (EpsonPrinter が使う)。
' OPOS プリンタコントロールを載せ、呼び出しをそのまま渡す。載せるのは AxOPOSPRINTERLib の代替なので、
' プリンタがないことはそちらが返す。
Imports System.Windows.Forms

''' <summary>
''' Hosts one OPOS printer control on a user control and passes each method call and property to it
''' unchanged, so every return value and result code comes from that control.
''' </summary>
Public Class OposPrinterContainer
    Inherits UserControl

    Private ReadOnly _Prn As New AxOPOSPRINTERLib.AxOPOSPrinter

    Public Sub New()
        Controls.Add(_Prn)
    End Sub

    Public Function Open(ByVal deviceName As String) As Integer
        Return _Prn.Open(deviceName)
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Return _Prn.ClaimDevice(timeout)
    End Function

    Public Function Close() As Integer
        Return _Prn.Close()
    End Function

    Public Function PrintNormal(ByVal station As Integer, ByVal data As String) As Integer
        Return _Prn.PrintNormal(station, data)
    End Function

    Public Function PrintBitmap(ByVal station As Integer, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer) As Integer
        Return _Prn.PrintBitmap(station, fileName, width, alignment)
    End Function

    Public Function PrintBarcode(ByVal station As Integer, ByVal data As String, ByVal symbology As Integer, ByVal height As Integer, ByVal width As Integer, ByVal alignment As Integer, ByVal textPosition As Integer) As Integer
        Return _Prn.PrintBarCode(station, data, symbology, height, width, alignment, textPosition)
    End Function

    Public ReadOnly Property Claimed As Boolean
        Get
            Return _Prn.Claimed
        End Get
    End Property

    Public Property DeviceEnabled As Boolean
        Get
            Return _Prn.DeviceEnabled
        End Get
        Set(ByVal value As Boolean)
            _Prn.DeviceEnabled = value
        End Set
    End Property

    Public WriteOnly Property RecLetterQuality As Boolean
        Set(ByVal value As Boolean)
            _Prn.RecLetterQuality = value
        End Set
    End Property

    Public ReadOnly Property ResultCode As Integer
        Get
            Return _Prn.ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended As Integer
        Get
            Return _Prn.ResultCodeExtended
        End Get
    End Property

End Class
