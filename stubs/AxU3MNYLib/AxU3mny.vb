' 代替: 釣銭機 U3mny の ActiveX ラッパー AxU3MNYLib.AxU3mny (U3mnyContainer, U3mnyAllContainer が載せる)。
' 釣銭機はつながっていない。プロパティに書かれた値を覚えて答え、命令は受け取るだけで何もしない
' (電源の入っていない機械と同じく、完了イベントは来ない)。
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class AxU3mny
    Inherits Control
    Implements ISupportInitialize

    Private ReadOnly _Values As New Dictionary(Of String, Short)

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

    ' フォームデザイナが設定する (中身は使わない)
    Public Property OcxState As AxHost.State

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

    Public Sub mMNYInitial()
    End Sub

    Public Sub mMNYShutdown()
    End Sub

    Public Sub mMNYEnableNP(ByVal request As String, ByVal valLmt1000 As Short, ByVal inMnyLmt As Integer)
    End Sub

    Public Sub mMNYDisable(ByVal disType As Short)
    End Sub

    Public Sub mMNYChangeNP(ByVal outYMny As Integer, ByVal exchangeUmu As Short, ByVal exchangeMode As Short, ByVal exchangePtn As Short, ByVal val As String, ByVal nendVal As String)
    End Sub

    Public Sub mMNYCollectNP(ByVal val As String)
    End Sub

    Public Sub mMNYCollectStop()
    End Sub

    Public Sub mMNYResetNP(ByVal resetRequest As String, ByVal coinUnitType As String, ByVal billUnitType As String, ByVal optionUnitType As String, ByVal unitUseRequest As String, ByVal selectorAuto As Short, ByVal bcaType As Short, ByVal selEsc As Short, ByVal hopperUseRequest As String)
    End Sub

    Public Sub mMNYAutoCollectNP(ByVal reqNEnd As String)
    End Sub

    Public Sub mMNYAlmBuzz(ByVal req As Short, ByVal time As Short)
    End Sub

    Public Sub mMNYForgetBuzz(ByVal req As Short, ByVal time As Short)
    End Sub

    Public Sub mMNYOtsuriLED(ByVal ctr As Short)
    End Sub

    Public Property pMNYNearEnd(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYNearEnd" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYNearEnd" & idx) = value
        End Set
    End Property

    Public Property pMNYFull(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYFull" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYFull" & idx) = value
        End Set
    End Property

    Public Property pMNYStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYSelHopType(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYSelHopType" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYSelHopType" & idx) = value
        End Set
    End Property

    Public Property pMNYOptionType(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYOptionType" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYOptionType" & idx) = value
        End Set
    End Property

    Public Property pMNYSystemStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYSystemStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYSystemStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYSelectorStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYSelectorStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYSelectorStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYHopperStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYHopperStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYHopperStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYBvBcaPdStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYBvBcaPdStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYBvBcaPdStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYLifterStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYLifterStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYLifterStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYGateStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYGateStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYGateStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYTounyuuStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYTounyuuStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYTounyuuStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYHanyouIOStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYHanyouIOStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYHanyouIOStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYUnitUseRequest(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYUnitUseRequest" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYUnitUseRequest" & idx) = value
        End Set
    End Property

    Public Property pMNYInMnyEnbDis(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYInMnyEnbDis" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYInMnyEnbDis" & idx) = value
        End Set
    End Property

    Public Property pMNYEndStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYEndStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYEndStatus" & idx) = value
        End Set
    End Property

    Public Property pMNYUnitErrCode(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYUnitErrCode" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYUnitErrCode" & idx) = value
        End Set
    End Property

    Public Property pMNYUnitType As Short
    Public Property pMNYTaskStatus As Short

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
