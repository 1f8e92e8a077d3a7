' Exposes the hosted money-handling ActiveX control AxU3MnyTD1 to the rest of the program through
' a facade that keeps no state of its own. Most mMNY* command methods and pMNY* properties forward
' their arguments unchanged, in the same order, to the control member of the same name, and most
' properties take a Short index. Events flow the other way: each private handler catches a control
' event, moves it onto this container's UI thread with Me.Invoke, and re-raises it as a public
' event of the same name. The re-raised event carries Me as sender and the control's own argument
' object, so callers subscribe here rather than to AxU3MnyTD1.
Imports AxU3MNYTDLib

Public Class U3mnyT4Container

    ''' <summary>
    ''' A straight pass-through: the container adds no checks and catches nothing, so any exception
    ''' from the control reaches the caller unchanged.
    ''' </summary>
    Public Sub mMNYShutdown()
        AxU3MnyTD1.mMNYShutdown()
    End Sub
    'カード精算用(毎回出力)
    Public Sub mMNYEnableNP(ByVal request As String,
                            ByVal inMnyBillLmt As Short,
                            ByVal inLmtVal As String,
                            ByVal inMnyTotalLmt As Integer,
                            ByVal inMnyClr As Short)

        ' The five arguments reach the control in declared order with no validation or conversion,
        ' so limits and flags must already be in the form the control expects.
        AxU3MnyTD1.mMNYEnableNP(request,
                                inMnyBillLmt,
                                inLmtVal,
                                inMnyTotalLmt,
                                inMnyClr)

    End Sub
    Public Sub mMNYDisable(ByVal disType As Short)
        ' disType is forwarded as given; this method does no checking of which disable kinds are
        ' valid.
        AxU3MnyTD1.mMNYDisable(disType)
    End Sub
    Public Sub mMNYChangeNP(
                            ByVal outYMny As Integer,
                            ByVal exchangeUmu As Short,
                            ByVal exchangeMode As Short,
                            ByVal exchangePtn As Short,
                            ByVal val As String)

        ' The argument order matches the control's method exactly: outYMny first, then
        ' exchangeUmu, exchangeMode and exchangePtn, and the request string val last. Reordering
        ' parameters here would silently swap values of the same type.
        AxU3MnyTD1.mMNYChangeNP(
                                outYMny,
                                exchangeUmu,
                                exchangeMode,
                                exchangePtn,
                                val
            )
    End Sub

    Public Sub mMNYCollectNP(ByVal val As String,
                             ByVal collectType As Short
                             )

        ' val and collectType go through untouched; pairing a collect start here with
        ' mMNYCollectStop below is left entirely to the caller.
        AxU3MnyTD1.mMNYCollectNP(val, collectType)

    End Sub

    Public Sub mMNYCollectStop()
        ' Takes no arguments and returns nothing, so the caller learns nothing here about whether
        ' a collect was running.
        AxU3MnyTD1.mMNYCollectStop()
    End Sub

    Public Sub mMNYResetNP(ByVal resetRequest As String,
                           ByVal coinUnitType As String,
                           ByVal billUnitType As String,
                           ByVal optionUnitType As String,
                           ByVal bcaType As Short,
                           ByVal hopperUseRequest As String)

        ' The four string arguments and the Short bcaType keep their positions; because three of
        ' the strings are adjacent, swapping coinUnitType, billUnitType or optionUnitType at a
        ' call site would compile without error.
        AxU3MnyTD1.mMNYResetNP(resetRequest,
                               coinUnitType,
                               billUnitType,
                               optionUnitType,
                               bcaType,
                               hopperUseRequest)
    End Sub

    Public Sub mMNYAutoCollectNP(ByVal reqNEnd As String)

        ' reqNEnd is forwarded as the control's only argument.
        AxU3MnyTD1.mMNYAutoCollectNP(reqNEnd)

    End Sub

    Public Sub mMNYAlmBuzz(req As Short, time As Short)
        ' req and time pass through unchanged; this class does not convert or range-check the time
        ' value.
        AxU3MnyTD1.mMNYAlmBuzz(req, time)
    End Sub

    Public Sub mMNYForgetBuzz(req As Short, time As Short)
        ' Same shape as mMNYAlmBuzz, but forwards to the control's forget-buzz method instead.
        AxU3MnyTD1.mMNYForgetBuzz(req, time)
    End Sub

    ''' <summary>
    ''' Declared Default, so an instance can be indexed directly: container(idx) reads or writes
    ''' pMNYNearEnd(idx). Only one property in a class can be Default, so no other indexed property
    ''' here supports that shorthand.
    ''' </summary>
    Default Public Property pMNYNearEnd(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYNearEnd(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYNearEnd(idx) = value
        End Set
    End Property

    ''' <summary>
    ''' Read and write both go to the control on every access; nothing is cached, so two reads can
    ''' differ if the control changes the value in between.
    ''' </summary>
    Public Property pMNYFull(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYFull(idx)
        End Get
        Set(value As Short)
            AxU3MnyTD1.pMNYFull(idx) = value
        End Set
    End Property

    ''' <summary>
    ''' As with the other indexed status properties, idx goes through as-is; any range checking of
    ''' the index happens inside the control.
    ''' </summary>
    Public Property pMNYStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYStatus(idx) = value
        End Set
    End Property

    ''' <summary>
    ''' One of the few properties here without an index; it reads and writes a single value on the
    ''' control.
    ''' </summary>
    Public Property pMNYUnitType As Short
        Get
            Return AxU3MnyTD1.pMNYUnitType
        End Get
        Set(value As Short)
            AxU3MnyTD1.pMNYUnitType = value
        End Set
    End Property

    Public Property pMNYSystemStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYSystemStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYSystemStatus(idx) = value
        End Set
    End Property

    Public Property pMNYSelectorStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYSelectorStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYSelectorStatus(idx) = value
        End Set
    End Property

    Public Property pMNYHopperStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYHopperStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYHopperStatus(idx) = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours, this property does not share its name with the control member: both
    ''' get and set go to the control's pMNYBvBcaStatus.
    ''' </summary>
    Public Property pMNYBvBcaPdStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYBvBcaStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYBvBcaStatus(idx) = value
        End Set
    End Property

    Public Property pMNYLifterStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYLifterStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYLifterStatus(idx) = value
        End Set
    End Property

    Public Property pMNYGateStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYGateStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYGateStatus(idx) = value
        End Set
    End Property

    Public Property pMNYTounyuuStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYTounyuuStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYTounyuuStatus(idx) = value
        End Set
    End Property

    Public Property pMNYHanyouIOStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYHanyouIOStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYHanyouIOStatus(idx) = value
        End Set
    End Property

    Public Property pMNYEndStatus(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYEndStatus(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYEndStatus(idx) = value
        End Set
    End Property

    Public Property pMNYUnitErrCode(ByVal idx As Short) As Short
        Get
            Return AxU3MnyTD1.pMNYUnitErrCode(idx)
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYUnitErrCode(idx) = value
        End Set
    End Property

    ''' <summary>
    ''' This property never reaches the control: every read returns an empty string and every write
    ''' is discarded.
    ''' </summary>
    Public Property pMNYVMnyPkg() As String
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Not indexed; get and set go straight to the control's pMNYTaskStatus.
    ''' </summary>
    Public Property pMNYTaskStatus() As Short
        Get
            Return AxU3MnyTD1.pMNYTaskStatus
        End Get
        Set(ByVal value As Short)
            AxU3MnyTD1.pMNYTaskStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Subscribers receive Me as sender, not AxU3MnyTD1, and the same argument object that the
    ''' control supplied.
    ''' </summary>
    Public Event eMNYInsertValNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYInsertValNPEvent)
    Private Sub AxU3mny1_eMNYInsertValNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYInsertValNPEvent) Handles AxU3MnyTD1.eMNYInsertValNP
        ' Control.Invoke runs the delegate on the thread that owns this container's handle and
        ' blocks the firing thread until every subscriber returns, so a slow handler delays the
        ' control's next event. Invoke throws InvalidOperationException if the handle has not been
        ' created or has been destroyed.
        Me.Invoke(Sub()
                      RaiseEvent eMNYInsertValNP(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYNearEndNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYNearEndNPEvent)
    Private Sub AxU3mny1_eMNYNearEndNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYNearEndNPEvent) Handles AxU3MnyTD1.eMNYNearEndNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYNearEndNP(Me, e)
                  End Sub)
    End Sub
    ''' <summary>
    ''' The public event is spelled eMNYFullNp, but it is wired to the control's eMNYFullNP; Visual
    ''' Basic names are case-insensitive, so both refer to the same name.
    ''' </summary>
    Public Event eMNYFullNp(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYFullNPEvent)
    Private Sub AxU3mny1_eMNYFullNp(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYFullNPEvent) Handles AxU3MnyTD1.eMNYFullNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYFullNp(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYEnableFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYEnableFinNPEvent)
    ''' <summary>
    ''' Like every handler in this class, this one only marshals and re-raises; it does not read or
    ''' change the argument object.
    ''' </summary>
    Private Sub AxU3mny1_eMNYEnableFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYEnableFinNPEvent) Handles AxU3MnyTD1.eMNYEnableFinNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYEnableFinNP(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYDisableFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYDisableFinNPEvent)
    Private Sub AxU3mny1_eMNYDisableFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYDisableFinNPEvent) Handles AxU3MnyTD1.eMNYDisableFinNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYDisableFinNP(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYChangeFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYChangeFinNPEvent)
    Private Sub AxU3mny1_eMNYChangeFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYChangeFinNPEvent) Handles AxU3MnyTD1.eMNYChangeFinNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYChangeFinNP(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYCollectFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCollectFinNPEvent)
    Private Sub AxU3mny1_eMNYCollectFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCollectFinNPEvent) Handles AxU3MnyTD1.eMNYCollectFinNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYCollectFinNP(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYResetFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYResetFinNPEvent)
    Private Sub AxU3mny1_eMNYResetFinNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYResetFinNPEvent) Handles AxU3MnyTD1.eMNYResetFinNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYResetFinNP(Me, e)
                  End Sub)
    End Sub
    ''' <summary>
    ''' Same marshal-and-re-raise pattern; the argument type is the control's eMNYEscLeverVal event
    ''' type.
    ''' </summary>
    Public Event eMNYEscLeverVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYEscLeverValEvent)
    Private Sub AxU3mny1_eMNYEscLeverVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYEscLeverValEvent) Handles AxU3MnyTD1.eMNYEscLeverVal
        Me.Invoke(Sub()
                      RaiseEvent eMNYEscLeverVal(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYAlarm(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYAlarmEvent)
    Private Sub AxU3mny1_eMNYAlarm(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYAlarmEvent) Handles AxU3MnyTD1.eMNYAlarm
        Me.Invoke(Sub()
                      RaiseEvent eMNYAlarm(Me, e)
                  End Sub)
    End Sub
    ''' <summary>
    ''' Forwarded in the same way as the other events, with Me replacing the original sender.
    ''' </summary>
    Public Event eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCoinStockKeyValEvent)
    Private Sub AxU3mny1_eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCoinStockKeyValEvent) Handles AxU3MnyTD1.eMNYCoinStockKeyVal
        Me.Invoke(Sub()
                      RaiseEvent eMNYCoinStockKeyVal(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYTakeOutNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYTakeOutNPEvent)
    Private Sub AxU3mny1_eMNYTakeOutNP(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYTakeOutNPEvent) Handles AxU3MnyTD1.eMNYTakeOutNP
        Me.Invoke(Sub()
                      RaiseEvent eMNYTakeOutNP(Me, e)
                  End Sub)
    End Sub
    Public Event eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYBillGateSnsValEvent)
    Private Sub AxU3mny1_eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYBillGateSnsValEvent) Handles AxU3MnyTD1.eMNYBillGateSnsVal
        Me.Invoke(Sub()
                      RaiseEvent eMNYBillGateSnsVal(Me, e)
                  End Sub)
    End Sub

    'V-Mn1003として新規追加
    Public Event eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyAgentKeyStsEvent)
    ''' <summary>
    ''' Handler names use the prefix AxU3mny1_, but the Handles clause, not the name, binds each one
    ''' to AxU3MnyTD1.
    ''' </summary>
    Private Sub AxU3mny1_eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyAgentKeyStsEvent) Handles AxU3MnyTD1.eMNYVmoneyAgentKeySts
        Me.Invoke(Sub()
                      RaiseEvent eMNYVmoneyAgentKeySts(Me, e)
                  End Sub)
    End Sub

    Public Event eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyDoorStsEvent)
    Private Sub AxU3mny1_eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyDoorStsEvent) Handles AxU3MnyTD1.eMNYVmoneyDoorSts
        Me.Invoke(Sub()
                      RaiseEvent eMNYVmoneyDoorSts(Me, e)
                  End Sub)
    End Sub

    Public Event eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyNearSensorStsEvent)
    Private Sub AxU3mny1_eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYVmoneyNearSensorStsEvent) Handles AxU3MnyTD1.eMNYVmoneyNearSensorSts
        Me.Invoke(Sub()
                      RaiseEvent eMNYVmoneyNearSensorSts(Me, e)
                  End Sub)
    End Sub

    ''' <summary>
    ''' The argument type is the control's own completion-event type for mMNYAlmBuzz, passed through
    ''' without change.
    ''' </summary>
    Public Event eMNYAlmBuzzFin(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYAlmBuzzFinEvent)
    Private Sub AxU3mny1_eMNYAlmBuzzFin(sender As Object, e As _DU3MnyTDEvents_eMNYAlmBuzzFinEvent) Handles AxU3MnyTD1.eMNYAlmBuzzFin
        Me.Invoke(Sub()
                      RaiseEvent eMNYAlmBuzzFin(Me, e)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Same pattern as eMNYAlmBuzzFin, using the control's forget-buzz completion arguments.
    ''' </summary>
    Public Event eMNYForgetBuzzFin(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYForgetBuzzFinEvent)
    Private Sub AxU3mny1_eMNYForgetBuzzFin(sender As Object, e As _DU3MnyTDEvents_eMNYForgetBuzzFinEvent) Handles AxU3MnyTD1.eMNYForgetBuzzFin
        Me.Invoke(Sub()
                      RaiseEvent eMNYForgetBuzzFin(Me, e)
                  End Sub)
    End Sub

    ''' <summary>
    ''' This is the only event here whose arguments are plain EventArgs, so subscribers get no data
    ''' beyond the event itself.
    ''' </summary>
    Public Event eMNYTakeStart(ByVal sender As Object, ByVal e As EventArgs)
    Private Sub AxU3mny1_eMNYTakeStart(sender As Object, e As EventArgs) Handles AxU3MnyTD1.eMNYTakeStart
        Me.Invoke(Sub()
                      RaiseEvent eMNYTakeStart(Me, e)
                  End Sub)
    End Sub

    'V-Mn1005として新規追加
    Public Event eMNYCoinForget(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYCoinForgetEvent)
    ''' <summary>
    ''' Like the other handlers, this one is bound through its Handles clause to
    ''' AxU3MnyTD1.eMNYCoinForget and re-raised through Me.Invoke.
    ''' </summary>
    Private Sub AxU3MnyTD1_eMNYCoinForget(sender As Object, e As _DU3MnyTDEvents_eMNYCoinForgetEvent) Handles AxU3MnyTD1.eMNYCoinForget
        Me.Invoke(Sub()
                      RaiseEvent eMNYCoinForget(Me, e)
                  End Sub)
    End Sub

    ''' <summary>
    ''' This is the only read-only property in the class; it has no setter, so callers cannot write
    ''' to the control's pMNYCoinForget through this container.
    ''' </summary>
    Public ReadOnly Property pMNYCoinForget() As Short
        Get
            Return AxU3MnyTD1.pMNYCoinForget
        End Get
    End Property

    Public Sub mMNYLEDCtr(LEDSts As String)
        ' LEDSts is handed to the control unchanged; no format check is done here.
        AxU3MnyTD1.mMNYLEDCtr(LEDSts)
    End Sub

    Public Event eMNYLEDCtrlFin(ByVal sender As Object, ByVal e As _DU3MnyTDEvents_eMNYLEDCtrlFinEvent)
    ''' <summary>
    ''' The handler name here uses the AxU3MnyTD1_ prefix, but binding and marshalling work exactly
    ''' as in the other handlers.
    ''' </summary>
    Private Sub AxU3MnyTD1_eMNYLEDCtrlFin(sender As Object, e As _DU3MnyTDEvents_eMNYLEDCtrlFinEvent) Handles AxU3MnyTD1.eMNYLEDCtrlFin
        Me.Invoke(Sub()
                      RaiseEvent eMNYLEDCtrlFin(Me, e)
                  End Sub)
    End Sub

End Class
