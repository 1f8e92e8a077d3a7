' 代替: J-Mups 決済端末 (EVRW) の ActiveX ラッパー AxJMUPS_EMV_EVRWCOLib.AxEVRW (J_MupsContainer が載せる)。
' 端末はつながっていない。Open/ClaimDevice/DeviceEnabled の状態と設定値 (金額など) を覚え、有効にできないので端末と
' やりとりする操作は実機がないときと同じく OPOS_E_DISABLED を返す。取引は起きないので結果の項目は空。
' OPOS の状態の規則と共通の操作は基底の OposControl.OposDeviceControl (stubs/OposControl) にある。

Public Class AxEVRW
    Inherits OposControl.OposDeviceControl

    Public Event DataEvent(ByVal sender As Object, ByVal e As _DEVRWEvents_DataEventEvent)
    Public Event ErrorEvent(ByVal sender As Object, ByVal e As _DEVRWEvents_ErrorEventEvent)
    Public Event OutputCompleteEvent(ByVal sender As Object, ByVal e As _DEVRWEvents_OutputCompleteEventEvent)

    Public Function StartService(ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AuthorizeSales(ByVal sequenceNumber As Integer, ByVal amount As Decimal, ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AuthorizeVoid(ByVal sequenceNumber As Integer, ByVal amount As Decimal, ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AuthorizeRefund(ByVal sequenceNumber As Integer, ByVal amount As Decimal, ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function ReadValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function SubtractValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function CancelValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    Public Function AccessDailyLog(ByVal sequenceNumber As Integer, ByVal type As Integer, ByVal timeout As Integer) As Integer
        Return NoDevice()
    End Function

    ' EVRW の DirectIO は pString を ByVal で受ける
    Public Shadows Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByVal pString As String) As Integer
        Return NoDevice()
    End Function

    ' 入出力の待ち行列を空にするだけなので端末は要らない
    Public Function ClearInput() As Integer
        ' Nothing is ever queued in this stub, so only the open and claimed checks take effect. In
        ' OPOS, ClearInput discards buffered input and ClearOutput discards pending output.
        If Not Opened Then Return Done(OPOS_E_CLOSED)
        If Not Claimed Then Return Done(OPOS_E_NOTCLAIMED)
        Return Done(OPOS_SUCCESS)
    End Function

    Public Function ClearOutput() As Integer
        Return ClearInput()
    End Function

    Public Property AsyncMode As Boolean
    Public Property DataEventEnabled As Boolean
    Public Property TrainingMode As Boolean
    Public Property CurrentService As String = ""
    Public Property Amount As Decimal
    Public Property AdditionalSecurityInformation As String = ""
    Public ReadOnly Property SequenceNumber As Integer = 0
    Public ReadOnly Property TransactionType As Integer = 0
    Public ReadOnly Property PaymentCondition As Integer = 0
    Public ReadOnly Property SettledAmount As Decimal = 0
    Public ReadOnly Property AccountNumber As String = ""
    Public ReadOnly Property ApprovalCode As String = ""
    Public ReadOnly Property CardCompanyID As String = ""
    Public ReadOnly Property CenterResultCode As String = ""
    Public ReadOnly Property SlipNumber As String = ""

End Class

Public Class _DEVRWEvents_DataEventEvent
    Public status As Integer
End Class

Public Class _DEVRWEvents_ErrorEventEvent
    Public resultCode As Integer
    Public resultCodeExtended As Integer
    Public pErrorResponse As Integer
End Class

Public Class _DEVRWEvents_OutputCompleteEventEvent
    Public outputID As Integer
End Class
