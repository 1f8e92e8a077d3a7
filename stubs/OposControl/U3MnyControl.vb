' 代替の共通部分: 釣銭機 U3mny と U3MnyTD の ActiveX ラッパーの代替 (AxU3MNYLib, AxU3MNYTDLib) の基底。
' 釣銭機はつながっていない。両方にある番号付きの pMNY… プロパティは書かれた値を覚えて答え、
' 両方にある命令は受け取るだけで何もしない (電源の入っていない機械と同じく、完了イベントは来ない)。
Public MustInherit Class U3MnyControl
    Inherits AxControl

    Private ReadOnly _Values As New Dictionary(Of String, Short)

    ' 番号付きプロパティの値 (書かれていなければ 0)
    Protected Function GetValue(ByVal name As String, ByVal idx As Short) As Short
        Dim value As Short
        _Values.TryGetValue(name & idx, value)
        Return value
    End Function

    Protected Sub SetValue(ByVal name As String, ByVal idx As Short, ByVal value As Short)
        _Values(name & idx) = value
    End Sub

    Public Sub mMNYShutdown()
    End Sub

    Public Sub mMNYDisable(ByVal disType As Short)
    End Sub

    Public Sub mMNYCollectStop()
    End Sub

    Public Sub mMNYAutoCollectNP(ByVal reqNEnd As String)
    End Sub

    Public Sub mMNYAlmBuzz(ByVal req As Short, ByVal time As Short)
    End Sub

    Public Sub mMNYForgetBuzz(ByVal req As Short, ByVal time As Short)
    End Sub

    Public Property pMNYNearEnd(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYNearEnd", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYNearEnd", idx, value)
        End Set
    End Property

    Public Property pMNYFull(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYFull", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYFull", idx, value)
        End Set
    End Property

    Public Property pMNYStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYStatus", idx, value)
        End Set
    End Property

    Public Property pMNYSystemStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYSystemStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYSystemStatus", idx, value)
        End Set
    End Property

    Public Property pMNYSelectorStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYSelectorStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYSelectorStatus", idx, value)
        End Set
    End Property

    Public Property pMNYHopperStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYHopperStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYHopperStatus", idx, value)
        End Set
    End Property

    Public Property pMNYLifterStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYLifterStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYLifterStatus", idx, value)
        End Set
    End Property

    Public Property pMNYGateStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYGateStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYGateStatus", idx, value)
        End Set
    End Property

    Public Property pMNYTounyuuStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYTounyuuStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYTounyuuStatus", idx, value)
        End Set
    End Property

    Public Property pMNYHanyouIOStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYHanyouIOStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYHanyouIOStatus", idx, value)
        End Set
    End Property

    Public Property pMNYEndStatus(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYEndStatus", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYEndStatus", idx, value)
        End Set
    End Property

    Public Property pMNYUnitErrCode(ByVal idx As Short) As Short
        Get
            Return GetValue("pMNYUnitErrCode", idx)
        End Get
        Set(ByVal value As Short)
            SetValue("pMNYUnitErrCode", idx, value)
        End Set
    End Property

    Public Property pMNYUnitType As Short
    Public Property pMNYTaskStatus As Short

End Class
