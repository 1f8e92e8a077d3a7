' Wraps the U3mny ActiveX control hosted on this Windows Forms control, AxU3mny1, behind its own
' methods, indexed properties and events. Calls go down: each m-method and each property accessor
' passes its arguments unchanged to the same-named member of AxU3mny1. The wrapper adds no checks,
' ordering or state of its own. Notifications come back up: each handler on AxU3mny1 moves onto
' the thread that owns this control's handle with a synchronous Invoke. It then re-raises the
' matching event with this container as sender, so subscribers run on the UI thread and never
' touch the inner control.
Imports AxU3MNYLib
''' <summary>
''' Subscribers attach to the events below rather than to AxU3mny1. The e argument each event
''' carries is still an AxU3MNYLib interop object, so callers depend on that library's
''' event-argument types.
''' </summary>
Public Class U3mnyAllContainer

    'AxU3MNYLib' 参照が追加されていること。【プロジェクト】→【参照の追加】→【COM】→【U3mny 1.0 タイプライブラリ】にチェックを入れ、[OK]ボタンを押す。


    Event eMNYInsertValNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYInsertValNPEvent)

    Event eMNYNearEndNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYNearEndNPEvent)

    ''' <summary>
    ''' Event names keep the control's exact casing, such as the lower-case p in eMNYFullNp. Handler
    ''' code must use the same spelling.
    ''' </summary>
    Event eMNYFullNp(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYFullNpEvent)

    Event eMNYEnableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEnableFinNPEvent)

    Event eMNYDisableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYDisableFinNPEvent)

    Event eMNYChangeFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYChangeFinNPEvent)

    Event eMNYCollectFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCollectFinNPEvent)

    Event eMNYResetFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYResetFinNPEvent)

    Event eMNYShuffleFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYShuffleFinEvent)

    Event eMNYEscLeverVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEscLeverValEvent)

    Event eMNYAlarm(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlarmEvent)

    Event eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCoinStockKeyValEvent)

    Event eMNYTakeOutNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYTakeOutNPEvent)

    Event eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYBillGateSnsValEvent)

    Event eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyAgentKeyStsEvent)

    Event eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyDoorStsEvent)

    Event eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyNearSensorStsEvent)

    Event eMNYAlmBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlmBuzzFinEvent)

    Event eMNYForgetBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYForgetBuzzFinEvent)

    Event eMNYOtsuriLEDFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYOtsuriLEDFinEvent)

    Event eMNYVmoneyOtsuriKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyOtsuriKeyValEvent)

    ''' <summary>
    ''' Declared with plain EventArgs to match the control's eMNYTakeStart, which carries no
    ''' specific argument class. Handlers must use this base signature rather than an AxU3MNYLib
    ''' event type.
    ''' </summary>
    Event eMNYTakeStart(ByVal sender As Object, ByVal e As EventArgs)

    Event eMNYUnitAlmInf(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYUnitAlmInfEvent)

    Event eMNYBoxNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYBoxNPEvent)

    ''' <summary>
    ''' The Handles clauses below only connect once the AxU3mny1 field has been assigned. Every
    ''' member of this class dereferences that field, so none of them should be used before
    ''' construction finishes.
    ''' </summary>
    Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

#Region " メソッド "

    Sub mMNYInitial()
        ' Runs on the caller's thread. Unlike the event path, outgoing calls are not marshalled,
        ' so the control is called from whichever thread invokes this method.
        Call AxU3mny1.mMNYInitial()

    End Sub

    Sub mMNYShutdown()
        ' Forwarded with no state change here. The container keeps no flag of whether the control
        ' was initialised or shut down.
        Call AxU3mny1.mMNYShutdown()

    End Sub

    Sub mMNYEnableNP(ByVal request As String, ByVal valLmt1000 As Short, ByVal inMnyLmt As Integer)
        ' request, valLmt1000 and inMnyLmt pass through untouched. Any range or format rule for
        ' them is left to AxU3mny1.
        Call AxU3mny1.mMNYEnableNP(request, valLmt1000, inMnyLmt)

    End Sub

    Sub mMNYDisable(ByVal disType As Short)
        ' disType is handed over as given. No value is checked or mapped here.
        Call AxU3mny1.mMNYDisable(disType)

    End Sub

    Sub mMNYChangeNP(ByVal outYMny As Integer, ByVal exchangeUmu As Short, ByVal exchangeMode As Short, ByVal exchangePtn As Short, ByVal val As String, ByVal nendVal As String)
        ' The six arguments are forwarded in the same order. val and nendVal are Strings passed
        ' verbatim, so the caller must build them in the layout the control expects.
        Call AxU3mny1.mMNYChangeNP(outYMny, exchangeUmu, exchangeMode, exchangePtn, val, nendVal)

    End Sub

    Sub mMNYCollectNP(ByVal val As String)
        ' Nothing is returned. Whatever the control reports afterwards arrives through the event
        ' handlers at the end of this class, on the UI thread.
        Call AxU3mny1.mMNYCollectNP(val)

    End Sub

    Sub mMNYCollectStop()
        ' Plain forward with no arguments. The wrapper does not check whether a collection call is
        ' in progress.
        Call AxU3mny1.mMNYCollectStop()

    End Sub

    Sub mMNYResetNP(ByVal resetRequest As String, ByVal coinUnitType As String, ByVal billUnitType As String, ByVal optionUnitType As String, ByVal unitUseRequest As String, ByVal selectorAuto As Short, ByVal bcaType As Short, ByVal selEsc As Short, ByVal hopperUseRequest As String)
        ' All nine arguments, String and Short alike, reach the control in declaration order.
        ' Reordering parameters here would silently swap values at the control.
        Call AxU3mny1.mMNYResetNP(resetRequest, coinUnitType, billUnitType, optionUnitType, unitUseRequest, selectorAuto, bcaType, selEsc, hopperUseRequest)

    End Sub

    Sub mMNYAutoCollectNP(ByVal reqNEnd As String)
        ' reqNEnd is passed through as received.
        Call AxU3mny1.mMNYAutoCollectNP(reqNEnd)

    End Sub

    Sub mMNYAlmBuzz(ByVal req As Short, ByVal time As Short)
        ' req and time go straight to the control. Neither value is checked or converted to other
        ' units here.
        Call AxU3mny1.mMNYAlmBuzz(req, time)

    End Sub

    Sub mMNYForgetBuzz(ByVal req As Short, ByVal time As Short)
        ' Same shape as mMNYAlmBuzz: two Shorts forwarded unchanged to the control's own method.
        Call AxU3mny1.mMNYForgetBuzz(req, time)

    End Sub

    Sub mMNYOtsuriLED(ByVal ctr As Short)
        ' ctr is forwarded without validation.
        Call AxU3mny1.mMNYOtsuriLED(ctr)

    End Sub

#End Region
#Region "プロパティ"

    ''' <summary>
    ''' Marked Default, so an instance can be indexed directly. For example, container(2) reads or
    ''' writes pMNYNearEnd(2) on the control. Every other indexed property must be named explicitly.
    ''' </summary>
    Default Public Property pMNYNearEnd(ByVal idx As Short) As Short
        Get
            ' Reads live from the control on each access. No value is cached in this class.
            Return AxU3mny1.pMNYNearEnd(idx)
        End Get
        Set(ByVal Value As Short)
            ' Writes go straight to the control. A read right afterwards returns whatever the
            ' control then reports, which need not equal the value written.
            AxU3mny1.pMNYNearEnd(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' As with every indexed property here, idx is handed to the control without a bounds check. An
    ''' index outside the control's range is left to AxU3mny1 to handle.
    ''' </summary>
    Public Property pMNYFull(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYFull(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYFull(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' The Get and Set pair map one-to-one onto the control's pMNYStatus. The idx value is the same
    ''' on both sides.
    ''' </summary>
    Public Property pMNYStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYStatus(idx) = Value
        End Set
    End Property

    Public Property pMNYSelHopType(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYSelHopType(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYSelHopType(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Not indexed: this property reads and writes a single Short on the control.
    ''' </summary>
    Public Property pMNYUnitType() As Short
        Get
            Return AxU3mny1.pMNYUnitType
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYUnitType = Value
        End Set
    End Property

    Public Property pMNYOptionType(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYOptionType(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYOptionType(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through accessor. Any meaning of the returned Short comes from the control, not from
    ''' this class.
    ''' </summary>
    Public Property pMNYSystemStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYSystemStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYSystemStatus(idx) = Value
        End Set
    End Property

    Public Property pMNYSelectorStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYSelectorStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYSelectorStatus(idx) = Value
        End Set
    End Property

    Public Property pMNYHopperStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYHopperStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYHopperStatus(idx) = Value
        End Set
    End Property

    Public Property pMNYBvBcaPdStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYBvBcaPdStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYBvBcaPdStatus(idx) = Value
        End Set
    End Property

    Public Property pMNYLifterStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYLifterStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYLifterStatus(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Same forwarding pattern: idx and Value reach the control untouched.
    ''' </summary>
    Public Property pMNYGateStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYGateStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYGateStatus(idx) = Value
        End Set
    End Property

    Public Property pMNYTounyuuStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYTounyuuStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYTounyuuStatus(idx) = Value
        End Set
    End Property

    Public Property pMNYHanyouIOStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYHanyouIOStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYHanyouIOStatus(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through accessor like the others. No check is made here on idx or Value.
    ''' </summary>
    Public Property pMNYUnitUseRequest(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYUnitUseRequest(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYUnitUseRequest(idx) = Value
        End Set
    End Property

    Public Property pMNYInMnyEnbDis(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYInMnyEnbDis(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYInMnyEnbDis(idx) = Value
        End Set
    End Property

    Public Property pMNYEndStatus(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYEndStatus(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYEndStatus(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads return the control's current value for idx at the moment of the call.
    ''' </summary>
    Public Property pMNYUnitErrCode(ByVal idx As Short) As Short
        Get
            Return AxU3mny1.pMNYUnitErrCode(idx)
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYUnitErrCode(idx) = Value
        End Set
    End Property

    Public Property pMNYVMnyPkg() As String
        Get
            Return ""
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    ''' <summary>
    ''' Like pMNYUnitType, this property has no index and maps directly to a single control
    ''' property.
    ''' </summary>
    Public Property pMNYTaskStatus() As Short
        Get
            Return AxU3mny1.pMNYTaskStatus
        End Get
        Set(ByVal Value As Short)
            AxU3mny1.pMNYTaskStatus = Value
        End Set
    End Property

#End Region

    '以下イベントコールバック

    Private Sub AxU3mny1_eMNYInsertValNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYInsertValNPEvent) Handles AxU3mny1.eMNYInsertValNP
        ' Invoke blocks the thread that raised the control's event until every subscriber has
        ' returned on the UI thread. If the handler already runs on that thread, Invoke calls the
        ' lambda directly. Invoke needs this control's window handle, so an event arriving before
        ' the handle exists or after it is destroyed throws InvalidOperationException here.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYInsertValNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYNearEndNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYNearEndNPEvent) Handles AxU3mny1.eMNYNearEndNP
        ' sender is replaced with Me, while e from the control is handed on as received. Handlers
        ' therefore read the fields the control supplied but see the container as the source.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYNearEndNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYFullNp(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYFullNpEvent) Handles AxU3mny1.eMNYFullNp
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYFullNp(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYEnableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEnableFinNPEvent) Handles AxU3mny1.eMNYEnableFinNP
        ' With no subscribers, RaiseEvent does nothing. The Invoke round-trip to the UI thread
        ' still happens.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYEnableFinNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYDisableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYDisableFinNPEvent) Handles AxU3mny1.eMNYDisableFinNP
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYDisableFinNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYChangeFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYChangeFinNPEvent) Handles AxU3mny1.eMNYChangeFinNP
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYChangeFinNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYCollectFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCollectFinNPEvent) Handles AxU3mny1.eMNYCollectFinNP
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYCollectFinNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYResetFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYResetFinNPEvent) Handles AxU3mny1.eMNYResetFinNP
        ' The lambda captures e. Because Invoke waits for completion, e is consumed before this
        ' handler returns to the control.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYResetFinNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYShuffleFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYShuffleFinEvent) Handles AxU3mny1.eMNYShuffleFin
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYShuffleFin(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYEscLeverVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEscLeverValEvent) Handles AxU3mny1.eMNYEscLeverVal
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYEscLeverVal(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYAlarm(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlarmEvent) Handles AxU3mny1.eMNYAlarm
        ' A subscriber that blocks, or opens a modal dialog, keeps the raising thread waiting
        ' inside Invoke until it returns.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYAlarm(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCoinStockKeyValEvent) Handles AxU3mny1.eMNYCoinStockKeyVal
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYCoinStockKeyVal(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYTakeOutNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYTakeOutNPEvent) Handles AxU3mny1.eMNYTakeOutNP
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYTakeOutNP(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYBillGateSnsValEvent) Handles AxU3mny1.eMNYBillGateSnsVal
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYBillGateSnsVal(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyAgentKeyStsEvent) Handles AxU3mny1.eMNYVmoneyAgentKeySts
        ' Same marshal-and-re-raise pattern as the other handlers, with this event's own argument
        ' class.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYVmoneyAgentKeySts(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyDoorStsEvent) Handles AxU3mny1.eMNYVmoneyDoorSts
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYVmoneyDoorSts(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyNearSensorStsEvent) Handles AxU3mny1.eMNYVmoneyNearSensorSts
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYVmoneyNearSensorSts(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYAlmBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlmBuzzFinEvent) Handles AxU3mny1.eMNYAlmBuzzFin
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYAlmBuzzFin(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYForgetBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYForgetBuzzFinEvent) Handles AxU3mny1.eMNYForgetBuzzFin
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYForgetBuzzFin(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYOtsuriLEDFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYOtsuriLEDFinEvent) Handles AxU3mny1.eMNYOtsuriLEDFin
        ' The control's event name and the re-raised name are identical, so callers can switch
        ' between the two without renaming handlers.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYOtsuriLEDFin(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYVmoneyOtsuriKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyOtsuriKeyValEvent) Handles AxU3mny1.eMNYVmoneyOtsuriKeyVal
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYVmoneyOtsuriKeyVal(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYTakeStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxU3mny1.eMNYTakeStart
        ' e is forwarded as System.EventArgs, matching the container's eMNYTakeStart declaration.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYTakeStart(Me, e)))
    End Sub

    Private Sub AxU3mny1_eMNYUnitAlmInf(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYUnitAlmInfEvent) Handles AxU3mny1.eMNYUnitAlmInf
        ' Last handler. It follows the same synchronous Invoke, so the caveats on the handle and
        ' on blocking subscribers apply here too.
        Me.Invoke(New MethodInvoker(Sub() RaiseEvent eMNYUnitAlmInf(Me, e)))
    End Sub

End Class
