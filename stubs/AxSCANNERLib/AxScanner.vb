' 代替: スキャナ OCX の ActiveX ラッパー AxSCANNERLib.AxScanner (ScannerContainer が載せる)。
' スキャナはつながっていない。状態の規則と設定値は基底の OposControl.OposScannerControl (stubs/OposControl) にあり、DataEvent は上がらない。

Public Class AxScanner
    Inherits OposControl.OposScannerControl

    Public Event DataEvent(ByVal sender As Object, ByVal e As _DScannerEvents_DataEventEvent)

End Class

Public Class _DScannerEvents_DataEventEvent
    Public status As Integer
End Class
