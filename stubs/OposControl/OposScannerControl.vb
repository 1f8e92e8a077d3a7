' 代替の共通部分: OPOS スキャナの ActiveX ラッパーの代替 (AxOPOSSCANLib, AxSCANNERLib) の基底。
' スキャナはつながっていない。Open/ClaimDevice/DeviceEnabled の状態と設定値を覚え、有効にできないので DirectIO は
' 実機がないときと同じく OPOS_E_DISABLED を返す。読み取りは起きないので ScanData は空のまま。
Public MustInherit Class OposScannerControl
    Inherits OposDeviceControl

    Public Property DataEventEnabled As Boolean
    Public ReadOnly Property ScanData As String = ""

End Class
