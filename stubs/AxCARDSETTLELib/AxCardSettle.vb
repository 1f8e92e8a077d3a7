' 代替: NEC クレジット端末 CardSettle の ActiveX ラッパー AxCARDSETTLELib.AxCardSettle (NECCatContainer が載せる)。
' 端末はつながっていない。端末への命令は実機で端末が応答しないときと同じく送信エラー (pSendError)
' として完了イベントで返し、カードリーダへの命令はリーダのエラー (pIDCardError) として返す。
' 売上で渡された金額・税・商品コードは覚えて答える。カードは入らないので読取りのイベントは上がらない。
' OcxState と ISupportInitialize は基底の OposControl.AxControl (stubs/OposControl) にある。

Public Class AxCardSettle
    Inherits OposControl.AxControl

    Private Const NO_TERMINAL As Short = 1
    Private Const NO_READER As Short = 1

    Private _SendError As Short
    Private _IDCardError As Short
    Private _ItemCode As String = ""
    Private _Tax As Integer
    Private _Kingaku As Integer

    Public Event OnInitial(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnIDCardEnable(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnIDCardDisable(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnIDCardRead(ByVal sender As Object, ByVal e As _DCardSettleEvents_OnIDCardReadEvent)
    Public Event OnIDCardEject(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnIDCardTakeOut(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnGetCompanyData(ByVal sender As Object, ByVal e As _DCardSettleEvents_OnGetCompanyDataEvent)
    Public Event OnSaleCredit(ByVal sender As Object, ByVal e As _DCardSettleEvents_OnSaleCreditEvent)
    Public Event OnSaleStop(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnAnsyoReInputStop(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnAutoCancel(ByVal sender As Object, ByVal e As _DCardSettleEvents_OnAutoCancelEvent)
    Public Event OnPinPadEnable(ByVal sender As Object, ByVal e As _DCardSettleEvents_OnPinPadEnableEvent)
    Public Event OnPinPadDisable(ByVal sender As Object, ByVal e As _DCardSettleEvents_OnPinPadDisableEvent)
    Public Event OnPinPadChange(ByVal sender As Object, ByVal e As _DCardSettleEvents_OnPinPadChangeEvent)
    Public Event OnPinPadFix(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub mOpen()
    End Sub

    Public Sub mClose()
    End Sub

    Public Sub mInitial()
        _SendError = NO_TERMINAL
        RaiseEvent OnInitial(Me, EventArgs.Empty)
    End Sub

    Public Sub mIDCardEnable(ByVal type As Short)
        _IDCardError = NO_READER
        RaiseEvent OnIDCardEnable(Me, EventArgs.Empty)
    End Sub

    Public Sub mIDCardDisable()
        _IDCardError = NO_READER
        RaiseEvent OnIDCardDisable(Me, EventArgs.Empty)
    End Sub

    Public Sub mIDCardEject(ByVal dir As Short)
        _IDCardError = NO_READER
        RaiseEvent OnIDCardEject(Me, EventArgs.Empty)
    End Sub

    Public Sub mGetCompanyData()
        _SendError = NO_TERMINAL
        RaiseEvent OnGetCompanyData(Me, New _DCardSettleEvents_OnGetCompanyDataEvent())
    End Sub

    Public Sub mSaleCredit(ByVal ansyoReInput As String, ByVal itemCode As String, ByVal tax As Integer, ByVal price As Integer)
        _ItemCode = itemCode
        _Tax = tax
        _Kingaku = price
        _SendError = NO_TERMINAL
        RaiseEvent OnSaleCredit(Me, New _DCardSettleEvents_OnSaleCreditEvent())
    End Sub

    Public Sub mSaleStop()
        _SendError = NO_TERMINAL
        RaiseEvent OnSaleStop(Me, EventArgs.Empty)
    End Sub

    Public Sub mAnsyoReInputStop(ByVal gyomuSyubetu As String)
        _SendError = NO_TERMINAL
        RaiseEvent OnAnsyoReInputStop(Me, EventArgs.Empty)
    End Sub

    Public Sub mAutoCancel(ByVal gyomuSyubetu As String)
        _SendError = NO_TERMINAL
        RaiseEvent OnAutoCancel(Me, New _DCardSettleEvents_OnAutoCancelEvent())
    End Sub

    ' 暗証番号パッドも端末側にあるので受け付けられない
    Public Function mPinPadEnable() As Short
        Return NO_TERMINAL
    End Function

    Public Function mPinPadDisable() As Short
        Return NO_TERMINAL
    End Function

    Public ReadOnly Property pSendError As Short
        Get
            Return _SendError
        End Get
    End Property

    Public ReadOnly Property pIDCardError As Short
        Get
            Return _IDCardError
        End Get
    End Property

    Public ReadOnly Property pItemCode As String
        Get
            Return _ItemCode
        End Get
    End Property

    Public ReadOnly Property pTax As Integer
        Get
            Return _Tax
        End Get
    End Property

    Public ReadOnly Property pKingaku As Integer
        Get
            Return _Kingaku
        End Get
    End Property

    Public ReadOnly Property pTotalKingaku As Integer
        Get
            Return _Kingaku + _Tax
        End Get
    End Property

    Public ReadOnly Property pErrorCode As String = ""
    Public ReadOnly Property pInfoxErrorCode As String = ""
    Public ReadOnly Property pCardCompanyName As String = ""
    Public ReadOnly Property pCardKid As String = ""
    Public ReadOnly Property pDenpyoNo As String = ""
    Public ReadOnly Property pKaiinNo As String = ""
    Public ReadOnly Property pSyoninNo As String = ""
    Public ReadOnly Property pSyoriTsuban As String = ""
    Public ReadOnly Property pTerminalNo As String = ""
    Public ReadOnly Property pTorihikiNaiyo As String = ""
    Public ReadOnly Property pUsedDate As String = ""
    Public ReadOnly Property pYukoKigen As String = ""

End Class

Public Class _DCardSettleEvents_OnGetCompanyDataEvent
    Public ansyouYo As Short
    Public itemCodeYo As Short
    Public taxYo As Short
End Class

Public Class _DCardSettleEvents_OnSaleCreditEvent
    Public autoCancelYo As Short
    Public autoDLLYo As Short
End Class

Public Class _DCardSettleEvents_OnPinPadChangeEvent
    Public figures As Short
End Class

Public Class _DCardSettleEvents_OnAutoCancelEvent
End Class

Public Class _DCardSettleEvents_OnIDCardReadEvent
End Class

Public Class _DCardSettleEvents_OnPinPadEnableEvent
End Class

Public Class _DCardSettleEvents_OnPinPadDisableEvent
End Class
