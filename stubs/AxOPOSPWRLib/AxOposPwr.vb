' 代替: OPOS POSPower OCX の ActiveX ラッパー AxOPOSPWRLib.AxOposPwr (TecPosPowerContainer が載せる)。
' 電源装置はつながっていない。Open/ClaimDevice の状態を覚え、DirectIO は
' 実機がないときと同じく OPOS_E_NOHARDWARE を返す。
' OPOS の状態の規則と共通の操作は基底の OposControl.OposDeviceControl (stubs/OposControl) にある。

Public Class AxOposPwr
    Inherits OposControl.OposDeviceControl

    ' DeviceEnabled を使わずに DirectIO を受ける
    Protected Overrides ReadOnly Property UsesDeviceEnabled As Boolean
        Get
            Return False
        End Get
    End Property

End Class
