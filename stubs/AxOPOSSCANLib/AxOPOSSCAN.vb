' 代替: OPOS スキャナ OCX の ActiveX ラッパー AxOPOSSCANLib.AxOPOSSCAN (TecScannerContainer が載せる)。
' スキャナはつながっていない。状態の規則と設定値は基底の OposControl.OposScannerControl (stubs/OposControl) にあり、DataEvent は上がらない。

Public Class AxOPOSSCAN
    Inherits OposControl.OposScannerControl

    Public Event DataEvent(ByVal sender As Object, ByVal e As _DOPOSSCANEvents_DataEventEvent)

End Class

Public Class _DOPOSSCANEvents_DataEventEvent
    Public status As Integer
End Class
