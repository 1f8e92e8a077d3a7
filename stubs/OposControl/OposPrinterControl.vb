' 代替の共通部分: OPOS プリンタの ActiveX ラッパーの代替 (AxOPOSPRINTERLib, AxOposPOSPrinter_CCO) の基底。
' プリンタはつながっていない。有効にできないので、印字の操作は実機がないときと同じく OPOS_E_DISABLED を返し、設定値は覚える。
Public MustInherit Class OposPrinterControl
    Inherits OposDeviceControl

    ''' <summary>
    ''' station, data and the layout arguments are never checked or used. Only the state error comes
    ''' back.
    ''' </summary>
    Public Function PrintNormal(ByVal station As Integer, ByVal data As String) As Integer
        Return NoDevice()
    End Function

    Public Function PrintBitmap(ByVal station As Integer, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function PrintBarCode(ByVal station As Integer, ByVal data As String, ByVal symbology As Integer, ByVal height As Integer, ByVal width As Integer, ByVal alignment As Integer, ByVal textPosition As Integer) As Integer
        Return NoDevice()
    End Function

    Public Property RecLetterQuality As Boolean

End Class
