' 代替: 釣銭機 U3MnyTD の ActiveX ラッパー AxU3MNYTDLib.AxU3MnyTD (U3mnyT4Container が載せる)。
' 釣銭機はつながっていない。プロパティに書かれた値を覚えて答え、命令は受け取るだけで何もしない
' (電源の入っていない機械と同じく、完了イベントは来ない)。
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class AxU3MnyTD
    Inherits Control
    Implements ISupportInitialize

    Private ReadOnly _Values As New Dictionary(Of String, Short)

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

    ' フォームデザイナが設定する (中身は使わない)
    Public Property OcxState As AxHost.State

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

    Public Sub mMNYShutdown()
    End Sub

    Public Sub mMNYEnableNP(ByVal request As String, ByVal inMnyBillLmt As Short, ByVal inLmtVal As String, ByVal inMnyTotalLmt As Integer, ByVal inMnyClr As Short)
    End Sub

    Public Sub mMNYDisable(ByVal disType As Short)
    End Sub

    Public Sub mMNYChangeNP(ByVal outYMny As Integer, ByVal exchangeUmu As Short, ByVal exchangeMode As Short, ByVal exchangePtn As Short, ByVal val As String)
    End Sub

    Public Sub mMNYCollectNP(ByVal val As String, ByVal collectType As Short)
    End Sub

    Public Sub mMNYCollectStop()
    End Sub

    Public Sub mMNYResetNP(ByVal resetRequest As String, ByVal coinUnitType As String, ByVal billUnitType As String, ByVal optionUnitType As String, ByVal bcaType As Short, ByVal hopperUseRequest As String)
    End Sub

    Public Sub mMNYAutoCollectNP(ByVal reqNEnd As String)
    End Sub

    Public Sub mMNYAlmBuzz(ByVal req As Short, ByVal time As Short)
    End Sub

    Public Sub mMNYForgetBuzz(ByVal req As Short, ByVal time As Short)
    End Sub

    Public Sub mMNYLEDCtr(ByVal LEDSts As String)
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

    Public Property pMNYBvBcaStatus(ByVal idx As Short) As Short
        Get
            Dim value As Short
            _Values.TryGetValue("pMNYBvBcaStatus" & idx, value)
            Return value
        End Get
        Set(ByVal value As Short)
            _Values("pMNYBvBcaStatus" & idx) = value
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
