' 代替: 釣銭機 U3MnyTD の ActiveX ラッパー AxU3MNYTDLib.AxU3MnyTD (U3mnyT4Container が載せる)。
' 釣銭機はつながっていない。U3mny と共通の部分は基底の OposControl.U3MnyControl (stubs/OposControl) にあり、
' U3MnyTD だけの命令も受け取るだけで何もしない (完了イベントは来ない)。

Public Class AxU3MnyTD
    Inherits OposControl.U3MnyControl

    Public Event eMNYInsertValNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYInsertValNPEvent)
    Public Event eMNYNearEndNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYNearEndNPEvent)
    Public Event eMNYFullNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYFullNPEvent)
    Public Event eMNYEnableFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYEnableFinNPEvent)
    Public Event eMNYDisableFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYDisableFinNPEvent)
    Public Event eMNYChangeFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYChangeFinNPEvent)
    Public Event eMNYCollectFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCollectFinNPEvent)
    Public Event eMNYResetFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYResetFinNPEvent)
    Public Event eMNYEscLeverVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYEscLeverValEvent)
    Public Event eMNYAlarm(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYAlarmEvent)
    Public Event eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCoinStockKeyValEvent)
    Public Event eMNYTakeOutNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYTakeOutNPEvent)
    Public Event eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYBillGateSnsValEvent)
    Public Event eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyAgentKeyStsEvent)
    Public Event eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyDoorStsEvent)
    Public Event eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyNearSensorStsEvent)
    Public Event eMNYAlmBuzzFin(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYAlmBuzzFinEvent)
    Public Event eMNYForgetBuzzFin(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYForgetBuzzFinEvent)
    Public Event eMNYTakeStart(ByVal sender As Object, ByVal e As EventArgs)
    Public Event eMNYCoinForget(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCoinForgetEvent)
    Public Event eMNYLEDCtrlFin(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYLEDCtrlFinEvent)

    Public Sub mMNYEnableNP(ByVal request As String, ByVal inMnyBillLmt As Short, ByVal inLmtVal As String, ByVal inMnyTotalLmt As Integer, ByVal inMnyClr As Short)
    End Sub

    Public Sub mMNYChangeNP(ByVal outYMny As Integer, ByVal exchangeUmu As Short, ByVal exchangeMode As Short, ByVal exchangePtn As Short, ByVal val As String)
    End Sub

    Public Sub mMNYCollectNP(ByVal val As String, ByVal collectType As Short)
    End Sub

    Public Sub mMNYResetNP(ByVal resetRequest As String, ByVal coinUnitType As String, ByVal billUnitType As String, ByVal optionUnitType As String, ByVal bcaType As Short, ByVal hopperUseRequest As String)
    End Sub

    Public Sub mMNYLEDCtr(ByVal LEDSts As String)
    End Sub

    Public Property pMNYBvBcaStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYBvBcaStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYBvBcaStatus", idx, value)
        End Set
    End Property

    Public ReadOnly Property pMNYCoinForget As Short

End Class

Public Class _DU3MnyTDEvents_eMNYInsertValNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYNearEndNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYFullNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYEnableFinNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYDisableFinNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYChangeFinNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYCollectFinNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYResetFinNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYEscLeverValEvent
End Class

Public Class _DU3MnyTDEvents_eMNYAlarmEvent
End Class

Public Class _DU3MnyTDEvents_eMNYCoinStockKeyValEvent
End Class

Public Class _DU3MnyTDEvents_eMNYTakeOutNPEvent
End Class

Public Class _DU3MnyTDEvents_eMNYBillGateSnsValEvent
End Class

Public Class _DU3MnyTDEvents_eMNYVmoneyAgentKeyStsEvent
End Class

Public Class _DU3MnyTDEvents_eMNYVmoneyDoorStsEvent
End Class

Public Class _DU3MnyTDEvents_eMNYVmoneyNearSensorStsEvent
End Class

Public Class _DU3MnyTDEvents_eMNYAlmBuzzFinEvent
End Class

Public Class _DU3MnyTDEvents_eMNYForgetBuzzFinEvent
End Class

Public Class _DU3MnyTDEvents_eMNYCoinForgetEvent
End Class

Public Class _DU3MnyTDEvents_eMNYLEDCtrlFinEvent
End Class
