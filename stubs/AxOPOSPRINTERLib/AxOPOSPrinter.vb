' 代替: OPOS プリンタ OCX の ActiveX ラッパー AxOPOSPRINTERLib.AxOPOSPrinter (TecPrinterContainer, PrinterContainer が載せる)。
' プリンタはつながっていない。状態の規則と印字の操作は基底の OposControl.OposPrinterControl (stubs/OposControl) にあり、有効にできない (OPOS_E_NOHARDWARE) ので印字は OPOS_E_DISABLED で終わる。

Public Class AxOPOSPrinter
    Inherits OposControl.OposPrinterControl

    Public Event StatusUpdateEvent(ByVal sender As Object, ByVal e As _DOPOSPrinterEvents_StatusUpdateEventEvent)
    Public Event DirectIOEvent(ByVal sender As Object, ByVal e As _DOPOSPrinterEvents_DirectIOEventEvent)

    Public Function SetBitmap(ByVal bitmapNumber As Integer, ByVal station As Integer, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer) As Integer
        Return NoDevice()
    End Function

End Class

Public Class _DOPOSPrinterEvents_StatusUpdateEventEvent
    Public data As Integer
End Class

Public Class _DOPOSPrinterEvents_DirectIOEventEvent
    Public eventNumber As Integer
    Public pData As Integer
    Public pString As String
End Class
