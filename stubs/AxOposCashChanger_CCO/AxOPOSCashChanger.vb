' 代替: OPOS CashChanger CCO の ActiveX ラッパー AxOposCashChanger_CCO.AxOPOSCashChanger (GloryMoneyUnitContainer が載せる)。
' 釣銭機はつながっていない。Open/ClaimDevice の状態と設定値を覚え、DeviceEnabled = True は OPOS_E_NOHARDWARE で
' 失敗するので、機械を動かす操作は実機がないときと同じく OPOS_E_DISABLED を返す。入金はないので入金額・枚数は 0 のまま。
' OPOS の状態の規則と共通の操作は基底の OposControl.OposDeviceControl (stubs/OposControl) にある。

Public Class AxOPOSCashChanger
    Inherits OposControl.OposDeviceControl

    Public Event StatusUpdateEvent(ByVal sender As Object, ByVal e As _IOPOSCashChangerEvents_StatusUpdateEventEvent)
    Public Event DirectIOEvent(ByVal sender As Object, ByVal e As _IOPOSCashChangerEvents_DirectIOEventEvent)
    ' 入金がないので上がらない
    Public Event DataEvent(ByVal sender As Object, ByVal e As _IOPOSCashChangerEvents_DataEventEvent)

    Public Function BeginDeposit() As Integer
        Return NoDevice()
    End Function

    Public Function FixDeposit() As Integer
        Return NoDevice()
    End Function

    Public Function EndDeposit(ByVal success As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function DispenseChange(ByVal amount As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function DispenseCash(ByVal cashCounts As String) As Integer
        Return NoDevice()
    End Function

    Public Function ReadCashCounts(ByRef pCashCounts As String, ByRef pDiscrepancy As Boolean) As Integer
        Return NoDevice()
    End Function

    Public ReadOnly Property DepositAmount As Integer = 0
    Public ReadOnly Property DepositCounts As String = ""
    Public ReadOnly Property DepositStatus As Integer = 0
    Public Property CurrentExit As Integer = 1
    Public Property AsyncMode As Boolean
    Public ReadOnly Property AsyncResultCode As Integer = 0
    Public ReadOnly Property AsyncResultCodeExtended As Integer = 0

End Class

Public Class _IOPOSCashChangerEvents_StatusUpdateEventEvent
    Public data As Integer
End Class

Public Class _IOPOSCashChangerEvents_DirectIOEventEvent
    Public eventNumber As Integer
    Public pData As Integer
    Public pString As String
End Class

Public Class _IOPOSCashChangerEvents_DataEventEvent
    Public eventNumber As Integer
    Public pData As IntPtr
    Public pString As String
End Class
