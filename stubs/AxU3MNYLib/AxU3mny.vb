' 代替: 釣銭機 U3mny の ActiveX ラッパー AxU3MNYLib.AxU3mny (U3mnyContainer, U3mnyAllContainer が載せる)。
' 両機種にあるプロパティと命令は基底の OposControl.U3MnyControl (stubs/OposControl) にある。U3mny だけの番号付き
' プロパティも書かれた値を覚えて答え、U3mny だけの命令も受け取るだけ (完了イベントは来ない)。

Public Class AxU3mny
    Inherits OposControl.U3MnyControl

    Public Event eMNYInsertValNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYInsertValNPEvent)
    Public Event eMNYNearEndNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYNearEndNPEvent)
    Public Event eMNYFullNp(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYFullNpEvent)
    Public Event eMNYEnableFinNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYEnableFinNPEvent)
    Public Event eMNYDisableFinNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYDisableFinNPEvent)
    Public Event eMNYChangeFinNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYChangeFinNPEvent)
    Public Event eMNYCollectFinNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYCollectFinNPEvent)
    Public Event eMNYResetFinNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYResetFinNPEvent)
    Public Event eMNYShuffleFin(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYShuffleFinEvent)
    Public Event eMNYEscLeverVal(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYEscLeverValEvent)
    Public Event eMNYAlarm(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYAlarmEvent)
    Public Event eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYCoinStockKeyValEvent)
    Public Event eMNYTakeOutNP(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYTakeOutNPEvent)
    Public Event eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYBillGateSnsValEvent)
    Public Event eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYVmoneyAgentKeyStsEvent)
    Public Event eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYVmoneyDoorStsEvent)
    Public Event eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYVmoneyNearSensorStsEvent)
    Public Event eMNYAlmBuzzFin(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYAlmBuzzFinEvent)
    Public Event eMNYForgetBuzzFin(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYForgetBuzzFinEvent)
    Public Event eMNYOtsuriLEDFin(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYOtsuriLEDFinEvent)
    Public Event eMNYVmoneyOtsuriKeyVal(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYVmoneyOtsuriKeyValEvent)
    Public Event eMNYTakeStart(ByVal sender As Object, ByVal e As EventArgs)
    Public Event eMNYUnitAlmInf(ByVal sender As Object, ByVal e As _DU3mnyEvents_eMNYUnitAlmInfEvent)

    Public Sub mMNYInitial()
    End Sub

    Public Sub mMNYEnableNP(ByVal request As String, ByVal valLmt1000 As Short, ByVal inMnyLmt As Integer)
    End Sub

    Public Sub mMNYChangeNP(ByVal outYMny As Integer, ByVal exchangeUmu As Short, ByVal exchangeMode As Short, ByVal exchangePtn As Short, ByVal val As String, ByVal nendVal As String)
    End Sub

    Public Sub mMNYCollectNP(ByVal val As String)
    End Sub

    Public Sub mMNYResetNP(ByVal resetRequest As String, ByVal coinUnitType As String, ByVal billUnitType As String, ByVal optionUnitType As String, ByVal unitUseRequest As String, ByVal selectorAuto As Short, ByVal bcaType As Short, ByVal selEsc As Short, ByVal hopperUseRequest As String)
    End Sub

    Public Sub mMNYOtsuriLED(ByVal ctr As Short)
    End Sub

    Public Property pMNYSelHopType(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYSelHopType", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYSelHopType", idx, value)
        End Set
    End Property

    Public Property pMNYOptionType(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYOptionType", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYOptionType", idx, value)
        End Set
    End Property

    Public Property pMNYBvBcaPdStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYBvBcaPdStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYBvBcaPdStatus", idx, value)
        End Set
    End Property

    Public Property pMNYUnitUseRequest(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYUnitUseRequest", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYUnitUseRequest", idx, value)
        End Set
    End Property

    Public Property pMNYInMnyEnbDis(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYInMnyEnbDis", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYInMnyEnbDis", idx, value)
        End Set
    End Property


End Class

Public Class _DU3mnyEvents_eMNYInsertValNPEvent
End Class

Public Class _DU3mnyEvents_eMNYNearEndNPEvent
End Class

Public Class _DU3mnyEvents_eMNYFullNpEvent
End Class

Public Class _DU3mnyEvents_eMNYEnableFinNPEvent
End Class

Public Class _DU3mnyEvents_eMNYDisableFinNPEvent
End Class

Public Class _DU3mnyEvents_eMNYChangeFinNPEvent
End Class

Public Class _DU3mnyEvents_eMNYCollectFinNPEvent
End Class

Public Class _DU3mnyEvents_eMNYResetFinNPEvent
End Class

Public Class _DU3mnyEvents_eMNYShuffleFinEvent
End Class

Public Class _DU3mnyEvents_eMNYEscLeverValEvent
End Class

Public Class _DU3mnyEvents_eMNYAlarmEvent
End Class

Public Class _DU3mnyEvents_eMNYCoinStockKeyValEvent
End Class

Public Class _DU3mnyEvents_eMNYTakeOutNPEvent
End Class

Public Class _DU3mnyEvents_eMNYBillGateSnsValEvent
End Class

Public Class _DU3mnyEvents_eMNYVmoneyAgentKeyStsEvent
End Class

Public Class _DU3mnyEvents_eMNYVmoneyDoorStsEvent
End Class

Public Class _DU3mnyEvents_eMNYVmoneyNearSensorStsEvent
End Class

Public Class _DU3mnyEvents_eMNYAlmBuzzFinEvent
End Class

Public Class _DU3mnyEvents_eMNYForgetBuzzFinEvent
End Class

Public Class _DU3mnyEvents_eMNYOtsuriLEDFinEvent
End Class

Public Class _DU3mnyEvents_eMNYVmoneyOtsuriKeyValEvent
End Class

Public Class _DU3mnyEvents_eMNYUnitAlmInfEvent
End Class

Public Class _DU3mnyEvents_eMNYBoxNPEvent
End Class
