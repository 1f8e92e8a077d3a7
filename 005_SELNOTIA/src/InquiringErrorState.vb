''' <summary>
''' エラー発生状態
''' </summary>
Public Class InquiringErrorState
    Inherits StateBase

    ''' <summary>
    ''' Set only for the room-level error codes; it lets TimerTick leave after 10 seconds without a
    ''' button press.
    ''' </summary>
    Private _AllowTimeout As Boolean
    ''' <summary>
    ''' Where the error screen leads: Init, unless the state object marks an abort.
    ''' </summary>
    Private _ToState As ControlState

    Public Sub New()
        MyBase.New(ControlState.InquiringError)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        DeviceManager.GetStatusDisplay.ShowPaymentError()
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler MoneyUnit.DoorOpenSensorStatus, AddressOf MoneyUnit_DoorOpenSensorStatus
        AddHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus

        KeylockMonitor.Disable()

        Dim ErrCode As String = ""
        _ToState = ControlState.Init

        ' The state object may be an array holding a code and an optional second item, a single
        ' string code, or Nothing, which leaves the code empty; a second item of Aborted sends the
        ' flow to Aborted instead of Init.
        If TypeOf stateobj Is System.Array Then
            Dim arr As System.Array = DirectCast(stateobj, System.Array)
            If arr.Length >= 1 Then ErrCode = arr.GetValue(0).ToString
            If arr.Length >= 2 Then
                If arr.GetValue(1).ToString = "Aborted" Then _ToState = ControlState.Aborted
            End If
        ElseIf stateobj IsNot Nothing Then
            ErrCode = CType(stateobj, String)
        End If

        Logger.LogErrorHistory(ErrCode, ErrorCodeManager.GetErrorMessage(ErrCode))

        ' These codes, including ZEROPAYMENT from the inquiry state, use the room error window and
        ' the timeout; any other code shows the general error window and waits for a button.
        If ErrCode = "00001" OrElse ErrCode = "00002" OrElse ErrCode = "00007" OrElse ErrCode = "00011" OrElse ErrCode = "00012" OrElse ErrCode = "00013" OrElse ErrCode = "ZEROPAYMENT" OrElse ErrCode = "00031" OrElse ErrCode = "00032" Then
            Me._AllowTimeout = True
            WinCon.ShowRoomErrorWindow(ErrCode)

        Else
            Me._AllowTimeout = False
            WinCon.ShowErrorWindow(ErrCode, Nothing)
        End If
        WinCon.HideProgressWindow()
    End Sub

    Public Overrides Sub LeaveState()
        DeviceManager.GetStatusDisplay.Clear()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler MoneyUnit.DoorOpenSensorStatus, AddressOf MoneyUnit_DoorOpenSensorStatus
        RemoveHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        WinCon.HideErrorWindow()
        WinCon.HideRoomErrorWindow()
    End Sub

    ''' <summary>
    ''' An open door or the management keylock position only tells the screen to show admin mode;
    ''' the state itself does not change.
    ''' </summary>
    Private Sub MoneyUnit_DoorOpenSensorStatus(ByVal sender As Object, ByVal e As MoneyUnit.SensorStatusEventArgs)
        If e.Detected Then
            WinCon.NotifyAction("Admin")
        End If
    End Sub

    Private Sub MoneyUnit_KeylockStatus(ByVal sender As Object, ByVal e As MoneyUnit.KeylockStatusEventArgs)
        If e.LockState = KeylockState.Management Then
            WinCon.NotifyAction("Admin")
        End If
    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)
        ' Any button on any window leaves for the chosen target state.
        TransitState(_ToState)
    End Sub

    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)
        If Me._AllowTimeout AndAlso elapsed.TotalSeconds >= 10 Then
            TransitState(_ToState)
        End If
    End Sub
End Class
