''' <summary>
''' Wraps the hosted control AxU3mny1 so that the rest of the program talks to one object. Each mMNY
''' method passes its arguments unchanged to the AxU3mny1 method of the same name. Most properties
''' read and write the control's property of the same name each time, so this class keeps no copy of
''' the control's state. Results come back as control events, which the handlers below catch and
''' raise again as this class's own events, with this object as sender and the same argument object.
''' Each re-raise goes through Invoke, so subscribers run on the thread that owns this object's
''' window. The wrappers add no checks, so argument ranges, index bounds and call order are whatever
''' AxU3mny1 enforces.
''' </summary>
Public Class U3mnyContainer
    Public Property pMNYVMnyPkg As String
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property pMNYTaskStatus As Short
        Get
            ' Read from the control on every access rather than cached, so two reads can differ if
            ' the control changes the value between them.
            Return AxU3mny1.pMNYTaskStatus
        End Get
        Set(value As Short)
            ' The write goes straight to the control, and any validation or rejection of the value
            ' happens there.
            AxU3mny1.pMNYTaskStatus = value
        End Set
    End Property

    ''' <summary>
    ''' This class does not track whether initialisation has run, so nothing here stops a caller
    ''' from using the other methods or properties first.
    ''' </summary>
    Sub mMNYInitial()
        AxU3mny1.mMNYInitial()
    End Sub

    ''' <summary>
    ''' Event handlers stay wired after this call, so any event the control still fires afterwards
    ''' is forwarded to subscribers as usual.
    ''' </summary>
    Sub mMNYShutdown()
        AxU3mny1.mMNYShutdown()
    End Sub

    ''' <summary>
    ''' The Short and Integer limits pass through without range checks, so an out-of-range value
    ''' reaches the control unchanged.
    ''' </summary>
    Sub mMNYEnableNP(ByVal request As String, ByVal valLmt1000 As Short, ByVal inMnyLmt As Integer)
        AxU3mny1.mMNYEnableNP(request, valLmt1000, inMnyLmt)
    End Sub

    ''' <summary>
    ''' disType is forwarded as is, and its allowed values are defined by the control, not here.
    ''' </summary>
    Sub mMNYDisable(ByVal disType As Short)
        AxU3mny1.mMNYDisable(disType)
    End Sub

    ''' <summary>
    ''' Arguments are positional, and three of them are Short and two are String, so swapping
    ''' exchangeUmu, exchangeMode and exchangePtn, or val and nendVal, still compiles but sends
    ''' different values to the control.
    ''' </summary>
    Sub mMNYChangeNP(ByVal outYMny As Integer, ByVal exchangeUmu As Short, ByVal exchangeMode As Short, ByVal exchangePtn As Short, ByVal val As String, ByVal nendVal As String)
        AxU3mny1.mMNYChangeNP(outYMny, exchangeUmu, exchangeMode, exchangePtn, val, nendVal)
    End Sub

    ''' <summary>
    ''' Only forwards the request. The outcome reaches callers through an event raised by the
    ''' control, not through a return value.
    ''' </summary>
    Sub mMNYCollectNP(ByVal val As String)
        AxU3mny1.mMNYCollectNP(val)
    End Sub

    ''' <summary>
    ''' Forwarded with no arguments, and this class keeps no flag saying whether a collect is in
    ''' progress.
    ''' </summary>
    Sub mMNYCollectStop()
        AxU3mny1.mMNYCollectStop()
    End Sub

    ''' <summary>
    ''' The nine parameters go across in this exact order. Four consecutive String parameters and
    ''' three consecutive Short parameters mean a misordered call still compiles, so match the order
    ''' in the signature when changing callers.
    ''' </summary>
    Sub mMNYResetNP(ByVal resetRequest As String, ByVal coinUnitType As String, ByVal billUnitType As String, ByVal optionUnitType As String, ByVal unitUseRequest As String, ByVal selectorAuto As Short, ByVal bcaType As Short, ByVal selEsc As Short, ByVal hopperUseRequest As String)
        AxU3mny1.mMNYResetNP(resetRequest, coinUnitType, billUnitType, optionUnitType, unitUseRequest, selectorAuto, bcaType, selEsc, hopperUseRequest)
    End Sub

    ''' <summary>
    ''' reqNEnd is passed through untouched and is not validated here.
    ''' </summary>
    Sub mMNYAutoCollectNP(ByVal reqNEnd As String)
        AxU3mny1.mMNYAutoCollectNP(reqNEnd)
    End Sub

    ''' <summary>
    ''' req and time are both Short, so swapping them at a call site would not be caught by the
    ''' compiler.
    ''' </summary>
    Sub mMNYAlmBuzz(ByVal req As Short, ByVal time As Short)
        AxU3mny1.mMNYAlmBuzz(req, time)
    End Sub

    ''' <summary>
    ''' Same argument shape as mMNYAlmBuzz. Both calls go to separate control methods, each with its
    ''' own completion event below.
    ''' </summary>
    Sub mMNYForgetBuzz(ByVal req As Short, ByVal time As Short)
        AxU3mny1.mMNYForgetBuzz(req, time)
    End Sub

    ''' <summary>
    ''' ctr is forwarded unchanged, and the finish is signalled through eMNYOtsuriLEDFin.
    ''' </summary>
    Sub mMNYOtsuriLED(ByVal ctr As Short)
        AxU3mny1.mMNYOtsuriLED(ctr)
    End Sub

    ''' <summary>
    ''' Default makes this the property used by index syntax on the object itself, so container(3)
    ''' means container.pMNYNearEnd(3). Making another property Default would silently change what
    ''' every such expression reads.
    ''' </summary>
    Default Property pMNYNearEnd(ByVal idx As Short) As Short
        Get
            ' idx is not bounds-checked here, so an out-of-range index gives whatever the control
            ' returns or throws.
            Return AxU3mny1.pMNYNearEnd(idx)
        End Get
        Set(ByVal Value As Short)
            ' The write uses the same idx, so the value lands in the control's slot for that
            ' index.
            AxU3mny1.pMNYNearEnd(idx) = Value
        End Set
    End Property

    Property pMNYFull(ByVal idx As Short) As Short
        Get
            ' A plain indexed pass-through. Like every indexed property here, it has to be called
            ' with the index explicitly, because only pMNYNearEnd is the default.
            Return AxU3mny1.pMNYFull(idx)
        End Get
        Set(ByVal Value As Short)
            ' The written value goes straight to the control for that index.
            AxU3mny1.pMNYFull(idx) = Value
        End Set
    End Property


    Property pMNYStatus(ByVal idx As Short) As Short
        Get
            ' Read live from the control at index idx each time.
            Return AxU3mny1.pMNYStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' Setting is forwarded for the same index and is not buffered here.
            AxU3mny1.pMNYStatus(idx) = Value
        End Set
    End Property


    Property pMNYSelHopType(ByVal idx As Short) As Short
        Get
            ' idx selects the control's entry, and valid indices are defined by the control.
            Return AxU3mny1.pMNYSelHopType(idx)
        End Get
        Set(ByVal Value As Short)
            ' The write goes through to the control unchanged.
            AxU3mny1.pMNYSelHopType(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' The only status-style property here that takes no index, so it is written pMNYUnitType
    ''' rather than pMNYUnitType(idx).
    ''' </summary>
    Property pMNYUnitType() As Short
        Get
            ' Read from the control on each access.
            Return AxU3mny1.pMNYUnitType
        End Get
        Set(ByVal Value As Short)
            ' The setter forwards directly, and no other property in this class is updated as a
            ' side effect.
            AxU3mny1.pMNYUnitType = Value
        End Set
    End Property

    Property pMNYOptionType(ByVal idx As Short) As Short
        Get
            ' Indexed read passed through with the same idx.
            Return AxU3mny1.pMNYOptionType(idx)
        End Get
        Set(ByVal Value As Short)
            ' Indexed write passed through with the same idx.
            AxU3mny1.pMNYOptionType(idx) = Value
        End Set
    End Property

    Property pMNYSystemStatus(ByVal idx As Short) As Short
        Get
            ' Each call goes to the control, so repeated reads in a loop call the control each
            ' time.
            Return AxU3mny1.pMNYSystemStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' The value is written to the control at idx.
            AxU3mny1.pMNYSystemStatus(idx) = Value
        End Set
    End Property

    Property pMNYSelectorStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYSelectorStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYSelectorStatus(idx) = Value
        End Set
    End Property

    Property pMNYHopperStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYHopperStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYHopperStatus(idx) = Value
        End Set
    End Property

    Property pMNYBvBcaPdStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYBvBcaPdStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYBvBcaPdStatus(idx) = Value
        End Set
    End Property

    Property pMNYLifterStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYLifterStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYLifterStatus(idx) = Value
        End Set
    End Property

    Property pMNYGateStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYGateStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYGateStatus(idx) = Value
        End Set
    End Property

    Property pMNYTounyuuStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYTounyuuStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYTounyuuStatus(idx) = Value
        End Set
    End Property

    Property pMNYHanyouIOStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYHanyouIOStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYHanyouIOStatus(idx) = Value
        End Set
    End Property

    Property pMNYUnitUseRequest(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYUnitUseRequest(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYUnitUseRequest(idx) = Value
        End Set
    End Property

    Property pMNYInMnyEnbDis(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYInMnyEnbDis(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYInMnyEnbDis(idx) = Value
        End Set
    End Property

    Property pMNYEndStatus(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYEndStatus(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYEndStatus(idx) = Value
        End Set
    End Property

    Property pMNYUnitErrCode(ByVal idx As Short) As Short
        Get
            ' A direct indexed read from the control.
            Return AxU3mny1.pMNYUnitErrCode(idx)
        End Get
        Set(ByVal Value As Short)
            ' A direct indexed write to the control.
            AxU3mny1.pMNYUnitErrCode(idx) = Value
        End Set
    End Property

    ''' <summary>
    ''' Catches the control's event and relays it. The original sender is dropped, and the argument
    ''' object e is passed on unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYInsertValNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYInsertValNPEvent) Handles AxU3mny1.eMNYInsertValNP
        ' Invoke runs the lambda on the thread that owns this object's window and blocks the
        ' firing thread until subscribers return. An exception thrown by a subscriber comes back
        ' out of Invoke into this handler.
        Invoke(New MethodInvoker(Sub()
                                     ' The lambda captures e, so subscribers receive the same
                                     ' instance the control created. With no subscribers,
                                     ' RaiseEvent does nothing.
                                     RaiseEvent eMNYInsertValNP(Me, e)
                                 End Sub))

    End Sub

    ''' <summary>
    ''' Same relay pattern as the insert handler: marshal with Invoke, then re-raise with this
    ''' object as sender.
    ''' </summary>
    Private Sub AxU3mny1_eMNYNearEndNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYNearEndNPEvent) Handles AxU3mny1.eMNYNearEndNP
        Invoke(New MethodInvoker(Sub()

                                     RaiseEvent eMNYNearEndNP(Me, e)
                                 End Sub))

    End Sub

    ''' <summary>
    ''' The control's event name ends in lowercase Np, and both the Handles clause and the re-raised
    ''' event keep that exact spelling.
    ''' </summary>
    Private Sub AxU3mny1_eMNYFullNp(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYFullNpEvent) Handles AxU3mny1.eMNYFullNp
        Invoke(New MethodInvoker(Sub()

                                     RaiseEvent eMNYFullNp(Me, e)
                                 End Sub))

    End Sub

    ''' <summary>
    ''' Relays the enable-finish event through Invoke. Because Invoke is synchronous, a subscriber
    ''' that calls back into this class runs before the control's thread continues.
    ''' </summary>
    Private Sub AxU3mny1_eMNYEnableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEnableFinNPEvent) Handles AxU3mny1.eMNYEnableFinNP
        Invoke(New MethodInvoker(Sub()


                                     RaiseEvent eMNYEnableFinNP(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the disable-finish event, with e passed through unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYDisableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYDisableFinNPEvent) Handles AxU3mny1.eMNYDisableFinNP
        Invoke(New MethodInvoker(Sub()

                                     RaiseEvent eMNYDisableFinNP(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the change-finish event on the owning thread.
    ''' </summary>
    Private Sub AxU3mny1_eMNYChangeFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYChangeFinNPEvent) Handles AxU3mny1.eMNYChangeFinNP
        Invoke(New MethodInvoker(Sub()

                                     RaiseEvent eMNYChangeFinNP(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the collect-finish event on the owning thread.
    ''' </summary>
    Private Sub AxU3mny1_eMNYCollectFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCollectFinNPEvent) Handles AxU3mny1.eMNYCollectFinNP
        Invoke(New MethodInvoker(Sub()

                                     RaiseEvent eMNYCollectFinNP(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the reset-finish event, with the same marshalling as the others.
    ''' </summary>
    Private Sub AxU3mny1_eMNYResetFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYResetFinNPEvent) Handles AxU3mny1.eMNYResetFinNP
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYResetFinNP(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the control's shuffle-finish event, with the same marshalling as the others.
    ''' </summary>
    Private Sub AxU3mny1_eMNYShuffleFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYShuffleFinEvent) Handles AxU3mny1.eMNYShuffleFin
        Invoke(New MethodInvoker(Sub()

                                     RaiseEvent eMNYShuffleFin(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays escape-lever values reported by the control.
    ''' </summary>
    Private Sub AxU3mny1_eMNYEscLeverVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEscLeverValEvent) Handles AxU3mny1.eMNYEscLeverVal
        Invoke(New MethodInvoker(Sub()

                                     RaiseEvent eMNYEscLeverVal(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays alarm events, so alarm subscribers also run on the owning thread.
    ''' </summary>
    Private Sub AxU3mny1_eMNYAlarm(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlarmEvent) Handles AxU3mny1.eMNYAlarm
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYAlarm(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays coin-stock key values, with e passed through unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCoinStockKeyValEvent) Handles AxU3mny1.eMNYCoinStockKeyVal
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYCoinStockKeyVal(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the take-out event on the owning thread.
    ''' </summary>
    Private Sub AxU3mny1_eMNYTakeOutNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYTakeOutNPEvent) Handles AxU3mny1.eMNYTakeOutNP
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYTakeOutNP(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays bill gate sensor values, with e passed through unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYBillGateSnsValEvent) Handles AxU3mny1.eMNYBillGateSnsVal
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYBillGateSnsVal(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays agent key status, with e passed through unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyAgentKeyStsEvent) Handles AxU3mny1.eMNYVmoneyAgentKeySts
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYVmoneyAgentKeySts(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays door status, with e passed through unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyDoorStsEvent) Handles AxU3mny1.eMNYVmoneyDoorSts
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYVmoneyDoorSts(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays near-sensor status, with e passed through unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyNearSensorStsEvent) Handles AxU3mny1.eMNYVmoneyNearSensorSts
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYVmoneyNearSensorSts(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the finish of the alarm buzzer started through mMNYAlmBuzz.
    ''' </summary>
    Private Sub AxU3mny1_eMNYAlmBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlmBuzzFinEvent) Handles AxU3mny1.eMNYAlmBuzzFin
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYAlmBuzzFin(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the finish of the buzzer started through mMNYForgetBuzz.
    ''' </summary>
    Private Sub AxU3mny1_eMNYForgetBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYForgetBuzzFinEvent) Handles AxU3mny1.eMNYForgetBuzzFin
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYForgetBuzzFin(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays the finish of the LED request sent through mMNYOtsuriLED.
    ''' </summary>
    Private Sub AxU3mny1_eMNYOtsuriLEDFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYOtsuriLEDFinEvent) Handles AxU3mny1.eMNYOtsuriLEDFin
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYOtsuriLEDFin(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Relays key values, with e passed through unchanged.
    ''' </summary>
    Private Sub AxU3mny1_eMNYVmoneyOtsuriKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyOtsuriKeyValEvent) Handles AxU3mny1.eMNYVmoneyOtsuriKeyVal
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYVmoneyOtsuriKeyVal(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this event carries a plain System.EventArgs, so subscribers
    ''' receive no control-specific data.
    ''' </summary>
    Private Sub AxU3mny1_eMNYTakeStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxU3mny1.eMNYTakeStart
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYTakeStart(Me, e)
                                 End Sub))
    End Sub


    ''' <summary>
    ''' Relays unit alarm information, with the same marshalling as the others.
    ''' </summary>
    Private Sub AxU3mny1_eMNYUnitAlmInf(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYUnitAlmInfEvent) Handles AxU3mny1.eMNYUnitAlmInf
        Invoke(New MethodInvoker(Sub()
                                     RaiseEvent eMNYUnitAlmInf(Me, e)
                                 End Sub))
    End Sub

    ''' <summary>
    ''' Each public event takes the control's own argument type, so subscribers read the same fields
    ''' they would get by handling AxU3mny1 directly.
    ''' </summary>
    Public Event eMNYInsertValNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYInsertValNPEvent)
    Public Event eMNYNearEndNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYNearEndNPEvent)
    Public Event eMNYFullNp(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYFullNpEvent)
    Public Event eMNYEnableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEnableFinNPEvent)
    Public Event eMNYDisableFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYDisableFinNPEvent)
    Public Event eMNYChangeFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYChangeFinNPEvent)
    Public Event eMNYCollectFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCollectFinNPEvent)
    Public Event eMNYResetFinNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYResetFinNPEvent)
    Public Event eMNYShuffleFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYShuffleFinEvent)

    ''' <summary>
    ''' The remaining events follow the same shape: sender is this object, and e is the control's
    ''' argument object.
    ''' </summary>
    Public Event eMNYEscLeverVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYEscLeverValEvent)
    Public Event eMNYAlarm(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlarmEvent)
    Public Event eMNYCoinStockKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYCoinStockKeyValEvent)
    Public Event eMNYTakeOutNP(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYTakeOutNPEvent)
    Public Event eMNYBillGateSnsVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYBillGateSnsValEvent)
    Public Event eMNYVmoneyAgentKeySts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyAgentKeyStsEvent)
    Public Event eMNYVmoneyDoorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyDoorStsEvent)
    Public Event eMNYVmoneyNearSensorSts(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyNearSensorStsEvent)
    Public Event eMNYAlmBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYAlmBuzzFinEvent)
    Public Event eMNYForgetBuzzFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYForgetBuzzFinEvent)
    Public Event eMNYOtsuriLEDFin(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYOtsuriLEDFinEvent)
    Public Event eMNYVmoneyOtsuriKeyVal(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYVmoneyOtsuriKeyValEvent)
    ''' <summary>
    ''' The only public event typed with System.EventArgs, matching the handler above.
    ''' </summary>
    Public Event eMNYTakeStart(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Declared like the others and raised only from the unit alarm handler.
    ''' </summary>
    Public Event eMNYUnitAlmInf(ByVal sender As Object, ByVal e As AxU3MNYLib._DU3mnyEvents_eMNYUnitAlmInfEvent)

End Class
