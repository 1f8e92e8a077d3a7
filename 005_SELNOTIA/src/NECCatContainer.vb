' Wraps the CardSettle ActiveX control so that the View and Model layers work with this one class
' instead of the control. Each command method passes its arguments unchanged to the control method
' of the same name. Each control event is caught by a Handles procedure and raised again as this
' class's own event of the same name. The read-only properties read result fields straight from
' the control. Nothing is stored here apart from the control, and no call order or state is
' checked, so order and validity depend entirely on the control.
Imports CARDSETTLELib
''' <summary>
''' Each Public Event below uses the same argument type as the control event it mirrors, so
''' subscribers can read event-specific fields without any conversion.
''' </summary>
Public Class NECCatContainer

    '' 続行と連動項目初期化処理の結果をOnInitialでViewに伝えるためのイベント
    Public Event OnInitial(ByVal sender As Object, ByVal e As System.EventArgs)

    '' IDカード有効化処理の結果をOnIDCardEnableでViewに伝えるためのイベント
    Public Event OnIDCardEnable(ByVal sender As Object, ByVal e As System.EventArgs)

    '' IDカード無効化処理の結果をOnIDCardDisableでViewに伝えるためのイベント
    Public Event OnIDCardDisable(ByVal sender As Object, ByVal e As System.EventArgs)

    '' IDカード読込完了の結果をOnIDCardReadでViewに伝えるためのイベント
    Public Event OnIDCardRead(ByVal sender As Object, ByVal e As AxCARDSETTLELib._DCardSettleEvents_OnIDCardReadEvent)

    '' IDカード排出完了の結果をOnIDCardEjectでViewに伝えるためのイベント
    Public Event OnIDCardEject(ByVal sender As Object, ByVal e As System.EventArgs)

    '' IDカード引き抜き完了の結果をOnIDCardTakeOutでViewに伝えるためのイベント
    Public Event OnIDCardTakeOut(ByVal sender As Object, ByVal e As System.EventArgs)

    '' 自社データ取得の結果をOnGetCompanyDataでViewに伝えるためのイベント
    Public Event OnGetCompanyData(ByVal sender As Object, ByVal e As AxCARDSETTLELib._DCardSettleEvents_OnGetCompanyDataEvent)

    '' 売上, クレジット取消, 払戻処理の結果をOnSaleCreditでViewに伝えるためのイベント
    Public Event OnSaleCredit(ByVal sender As Object, ByVal e As AxCARDSETTLELib._DCardSettleEvents_OnSaleCreditEvent)

    '' 売上停止処理の結果をOnSaleStopでViewに伝えるためのイベント
    Public Event OnSaleStop(ByVal sender As Object, ByVal e As System.EventArgs)

    '' 暗証番号再入力停止処理の結果をOnAnsyoReInputStopでViewに伝えるためのイベント
    Public Event OnAnsyoReInputStop(ByVal sender As Object, ByVal e As System.EventArgs)

    '' 自動取消開始の結果をOnAutoCancelでViewに伝えるためのイベント
    Public Event OnAutoCancel(ByVal sender As Object, ByVal e As AxCARDSETTLELib._DCardSettleEvents_OnAutoCancelEvent)

    '' 暗証番号入力有効化の結果をOnPinPadEnableでViewに伝えるためのイベント
    Public Event OnPinPadEnable(ByVal sender As Object, ByVal e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadEnableEvent)

    '' 暗証番号入力無効化の結果をOnPinPadDisableでViewに伝えるためのイベント
    Public Event OnPinPadDisable(ByVal sender As Object, ByVal e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadDisableEvent)

    '' 暗証番号入力終了の結果をOnPinPadChangeをViewに伝えるためのイベント
    Public Event OnPinPadChange(ByVal sender As Object, ByVal e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadChangeEvent)

    '' 暗証番号入力検証の結果をOnPinPadFixをViewに伝えるためのイベント
    Public Event OnPinPadFix(ByVal sender As Object, ByVal e As System.EventArgs)

    '' CAT初期化
    Public Sub mOpen()
        ' The call goes straight through, with no guard against calling it twice or calling it out
        ' of order.
        Me.AxCardSettle1.mOpen()
    End Sub

    ''' <summary>
    ''' Closes the control opened by mOpen and does nothing else; subscriptions to this class's
    ''' events stay attached after closing.
    ''' </summary>
    Public Sub mClose()
        Me.AxCardSettle1.mClose()
    End Sub

    '' 続行と連動項目初期化処理
    Public Sub mInitial()
        ' As a Sub it returns nothing; its outcome can only be seen through the OnInitial event
        ' raised by the handler further down.
        Me.AxCardSettle1.mInitial()
    End Sub

    '' IDカード有効化処理
    Public Sub mIDCardEnable(type As Short)
        ' type is passed on without checks, so any range limits come from the control, not from
        ' this method.
        Me.AxCardSettle1.mIDCardEnable(type)
    End Sub

    '' IDカード無効化処理
    Public Sub mIDCardDisable()
        Me.AxCardSettle1.mIDCardDisable()
    End Sub

    '' IDカード排出処理
    Public Sub mIDCardEject(dir As Short)
        ' dir is passed on unchanged; OnIDCardEject is raised again when the control signals it,
        ' and OnIDCardTakeOut arrives separately without any command in this class starting it.
        Me.AxCardSettle1.mIDCardEject(dir)
    End Sub

    '' 自社データ取得
    Public Sub mGetCompanyData()
        ' Nothing is returned here; subscribers take the retrieved data from the OnGetCompanyData
        ' event arguments.
        Me.AxCardSettle1.mGetCompanyData()
    End Sub

    '' 売上処理, クレジット取消, 払戻
    Public Sub mSaleCredit(ansyoReInput As String, itemCode As String, tax As Integer, price As Integer)
        ' One entry point covers sale, credit cancel and refund, and the arguments reach the
        ' control in exactly this order; tax and price are both Integer, so swapping them would
        ' compile but send the wrong amounts.
        Me.AxCardSettle1.mSaleCredit(ansyoReInput, itemCode, tax, price)
    End Sub

    '' 売上停止
    Public Sub mSaleStop()
        Me.AxCardSettle1.mSaleStop()
    End Sub

    '' 暗証番号再入力停止
    Public Sub mAnsyoReInputStop(gyomuSyubetu As String)
        ' gyomuSyubetu is passed through as a string with no validation here.
        Me.AxCardSettle1.mAnsyoReInputStop(gyomuSyubetu)
    End Sub
    
    '' 暗証番号入力有効化
    Public Function mPinPadEnable() As Short
        ' Unlike most commands, this returns the control's Short result right away, in addition to
        ' the OnPinPadEnable event this class defines, so callers may need to handle both.
        Return Me.AxCardSettle1.mPinPadEnable()
    End Function

    '' 暗証番号入力無効化
    Public Function mPinPadDisable() As Short
        ' Same pattern as mPinPadEnable: a Short result comes back directly, separate from the
        ' OnPinPadDisable event.
        Return Me.AxCardSettle1.mPinPadDisable()
    End Function

    '' 自動取消
    Public Sub mAutoCancel(gyomuSyubetu As String)
        ' Takes the same gyomuSyubetu string parameter as mAnsyoReInputStop and forwards it
        ' unchanged.
        Me.AxCardSettle1.mAutoCancel(gyomuSyubetu)
    End Sub

    '' ActiveX CardSettle OnAnsyoReInputStopイベントの実体
    Private Sub AxCardSettle1_OnAnsyoReInputStop(sender As Object, e As EventArgs) Handles AxCardSettle1.OnAnsyoReInputStop
        ' Raises the event again with Me as sender, so View handlers see this container rather
        ' than the control; e is the control's own argument object, passed on by reference.
        RaiseEvent OnAnsyoReInputStop(Me, e)
    End Sub

    '' ActiveX CardSettle OnAutoCancelイベントの実体
    Private Sub AxCardSettle1_OnAutoCancel(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnAutoCancelEvent) Handles AxCardSettle1.OnAutoCancel
        RaiseEvent OnAutoCancel(Me, e)
    End Sub

    '' ActiveX CardSettle OnIDCardEjectイベントの実体
    Private Sub AxCardSettle1_OnIDCardEject(sender As Object, e As EventArgs) Handles AxCardSettle1.OnIDCardEject
        RaiseEvent OnIDCardEject(Me, e)
    End Sub

    '' ActiveX CardSettle OnIDCardTakeOutイベントの実体
    Private Sub AxCardSettle1_OnIDCardTakeOut(sender As Object, e As EventArgs) Handles AxCardSettle1.OnIDCardTakeOut
        ' No method in this class triggers this event; it is raised only when the control itself
        ' reports it.
        RaiseEvent OnIDCardTakeOut(Me, e)
    End Sub

    '' ActiveX CardSettle OnInitialイベントの実体
    Private Sub AxCardSettle1_OnInitial(sender As Object, e As EventArgs) Handles AxCardSettle1.OnInitial
        RaiseEvent OnInitial(Me, e)
    End Sub

    '' ActiveX CardSettle OnIDCardEnableイベントの実体
    Private Sub AxCardSettle1_OnIDCardEnable(sender As Object, e As EventArgs) Handles AxCardSettle1.OnIDCardEnable
        RaiseEvent OnIDCardEnable(Me, e)
    End Sub

    '' ActiveX CardSettle OnIDCardDisableイベントの実体
    Private Sub AxCardSettle1_OnIDCardDisable(sender As Object, e As EventArgs) Handles AxCardSettle1.OnIDCardDisable
        RaiseEvent OnIDCardDisable(Me, e)
    End Sub

    '' ActiveX CardSettle OnIDCardReadイベントの実体
    Private Sub AxCardSettle1_OnIDCardRead(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnIDCardReadEvent) Handles AxCardSettle1.OnIDCardRead
        ' The typed read-event arguments go on unchanged, so the View reads the card data from the
        ' same object the control created.
        RaiseEvent OnIDCardRead(Me, e)
    End Sub

    '' ActiveX CardSettle OnPinPadEnableイベントの実体
    Private Sub AxCardSettle1_OnPinPadEnable(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadEnableEvent) Handles AxCardSettle1.OnPinPadEnable
        RaiseEvent OnPinPadEnable(Me, e)
    End Sub

    '' ActiveX CardSettle OnPinPadDisableイベントの実体
    Private Sub AxCardSettle1_OnPinPadDisable(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadDisableEvent) Handles AxCardSettle1.OnPinPadDisable
        RaiseEvent OnPinPadDisable(Me, e)
    End Sub

    '' ActiveX CardSettle OnPinPadChangeイベントの実体
    Private Sub AxCardSettle1_OnPinPadChange(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadChangeEvent) Handles AxCardSettle1.OnPinPadChange
        ' Like OnPinPadFix below, this comes only from the control's own notifications; no command
        ' here starts it.
        RaiseEvent OnPinPadChange(Me, e)
    End Sub

    '' ActiveX CardSettle OnPinPadFixイベントの実体
    Private Sub AxCardSettle1_OnPinPadFix(sender As Object, e As EventArgs) Handles AxCardSettle1.OnPinPadFix
        RaiseEvent OnPinPadFix(Me, e)
    End Sub

    '' ActiveX CardSettle OnSaleCreditイベントの実体
    Private Sub AxCardSettle1_OnSaleCredit(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnSaleCreditEvent) Handles AxCardSettle1.OnSaleCredit
        ' One event serves all three operations started by mSaleCredit, so telling them apart
        ' relies on the event arguments or on later property reads.
        RaiseEvent OnSaleCredit(Me, e)
    End Sub

    '' ActiveX CardSettle OnSaleStopイベントの実体
    Private Sub AxCardSettle1_OnSaleStop(sender As Object, e As EventArgs) Handles AxCardSettle1.OnSaleStop
        RaiseEvent OnSaleStop(Me, e)
    End Sub

    '' ActiveX CardSettle OnGetCompanyDataイベントの実体
    Private Sub AxCardSettle1_OnGetCompanyData(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnGetCompanyDataEvent) Handles AxCardSettle1.OnGetCompanyData
        RaiseEvent OnGetCompanyData(Me, e)
    End Sub

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pSendError As Short
        Get
            ' Every property getter reads the control on each access and caches nothing, so a
            ' value reflects the control's current state, which may differ from its state when the
            ' last event fired.
            Return Me.AxCardSettle1.pSendError
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pInfoxErrorCode As String
        Get
            Return Me.AxCardSettle1.pInfoxErrorCode
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pErrorCode As String
        Get
            Return Me.AxCardSettle1.pErrorCode
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pIDCardError As Short
        Get
            Return Me.AxCardSettle1.pIDCardError
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pSyoriTsuban As String
        Get
            Return Me.AxCardSettle1.pSyoriTsuban
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pUsedDate As String
        Get
            Return Me.AxCardSettle1.pUsedDate
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pTerminalNo As String
        Get
            Return Me.AxCardSettle1.pTerminalNo
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pTorihikiNaiyo As String
        Get
            Return Me.AxCardSettle1.pTorihikiNaiyo
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pDenpyoNo As String
        Get
            Return Me.AxCardSettle1.pDenpyoNo
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pKingaku As Integer
        Get
            ' Integer amount read live from the control, the same type used for the price passed
            ' to mSaleCredit.
            Return Me.AxCardSettle1.pKingaku
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pTotalKingaku As Integer
        Get
            ' Read separately from pKingaku and pTax; this class does no arithmetic between them.
            Return Me.AxCardSettle1.pTotalKingaku
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pTax As Integer
        Get
            ' Integer, matching the tax argument type of mSaleCredit.
            Return Me.AxCardSettle1.pTax
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pCardCompanyName As String
        Get
            Return Me.AxCardSettle1.pCardCompanyName
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pKaiinNo As String
        Get
            Return Me.AxCardSettle1.pKaiinNo
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pYukoKigen As String
        Get
            Return Me.AxCardSettle1.pYukoKigen
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pSyoninNo As String
        Get
            Return Me.AxCardSettle1.pSyoninNo
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pCardKid As String
        Get
            Return Me.AxCardSettle1.pCardKid
        End Get
    End Property

    '' Modelに幅広く渡すべきデータを移譲するためのプロパティ
    Public ReadOnly Property pItemCode As String
        Get
            ' Like every getter above, it reads the control afresh on each call; a new result
            ' field is exposed by adding another getter of this same shape.
            Return Me.AxCardSettle1.pItemCode
        End Get
    End Property
End Class
