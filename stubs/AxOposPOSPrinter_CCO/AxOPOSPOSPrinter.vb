' 代替: OPOS POSPrinter CCO の ActiveX ラッパー AxOposPOSPrinter_CCO.AxOPOSPOSPrinter (IMUPrinterContainer が載せる)。
' 状態の規則と印字の操作は基底の OposControl.OposPrinterControl (stubs/OposControl) にある。ここの設定値は覚え、
' CheckHealth も実機がないときと同じく (有効にできないので) OPOS_E_DISABLED を返す。センサーの能力はないものとして答える。

Public Class AxOPOSPOSPrinter
    Inherits OposControl.OposPrinterControl

    Public Event StatusUpdateEvent(ByVal sender As Object, ByVal e As _IOPOSPOSPrinterEvents_StatusUpdateEventEvent)

    Public Function CheckHealth(ByVal level As Integer) As Integer
        Return NoDevice()
    End Function

    ' サービスオブジェクトからの状態通知として StatusUpdateEvent を起こす
    Public Sub SOStatusUpdate(ByVal data As Integer)
        RaiseEvent StatusUpdateEvent(Me, New _IOPOSPOSPrinterEvents_StatusUpdateEventEvent(data))
    End Sub

    Public Property AsyncMode As Boolean
    Public Property CharacterSet As Integer
    Public Property FlagWhenIdle As Boolean
    Public Property RecLineChars As Integer
    Public Property RecLineSpacing As Integer
    ''' <summary>
    ''' RecLineCharsList and RecLineWidth stay empty and 0 whatever RecLineChars is set to, whereas
    ''' a real printer with a receipt station reports its supported line widths and the line width
    ''' once the device is opened.
    ''' </summary>
    Public ReadOnly Property RecLineCharsList As String = ""
    Public ReadOnly Property RecLineWidth As Integer = 0
    Public ReadOnly Property CapRecEmptySensor As Boolean = False
    Public ReadOnly Property CapRecNearEndSensor As Boolean = False
    Public ReadOnly Property RecEmpty As Boolean = False
    Public ReadOnly Property RecNearEnd As Boolean = False

End Class

Public Class _IOPOSPOSPrinterEvents_StatusUpdateEventEvent
    Public data As Integer

    Public Sub New(ByVal data As Integer)
        Me.data = data
    End Sub
End Class
