''' <summary>
''' Point-use step. Enter asks UpdateCardInfo, and the reply always goes to PaymentSelect. ProcType
''' is set to 1 here, while the member scan sets 2.
''' </summary>
Public Class UsePointState
    Inherits StateBase

    ''' <summary>
    ''' TimerTick treats elapsed as a running total and subtracts this previous value to get the
    ''' time since the last tick.
    ''' </summary>
    Private _LastTick As TimeSpan
    Private _CancelCount As TimeSpan        'キャンセルカウンター
    Private _DisableTimeout As Boolean = False  '操作を行ったときタイムアウトを無効にする
    Private _Enable As Boolean = True       'ボタン処理を受け付ける
    ''' <summary>
    ''' When True, LeaveState leaves UsePointWindow shown; only DataMan_RoomInfoUpdated sets it.
    ''' </summary>
    Private _NotHide As Boolean = False

    Public Sub New()
        MyBase.New(ControlState.UsePoint)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)

        WinCon.ShowWindow(GetType(UsePointWindow))
        Dataman.ProcType = 1

        ' LeaveState removes these same three handlers, so each entry must be paired with one
        ' leave.
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        AddHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError

        ' All per-visit fields are reset here so nothing carries over from an earlier visit; the
        ' countdown starts at NonOperationTimeout seconds.
        _LastTick = New TimeSpan
        _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)
        _DisableTimeout = False
        _Enable = True
        _NotHide = False

    End Sub

    Public Overrides Sub LeaveState()

        ' Cancel, error and timeout paths leave _NotHide False, so the window hides on those.
        If _NotHide = False Then
            WinCon.HideWindow(GetType(UsePointWindow), False)
        End If
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        RemoveHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError

    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        ' Any click in this window restarts the countdown, even while buttons are disabled.
        If e.WindowName = "UsePointWindow" Then
            _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)

            ' _Enable stays False while an UpdateCardInfo request is outstanding, so repeated
            ' Enter presses send nothing and are only logged.
            If _Enable = True Then
                If e.ButtonName = "PaymentCancel" Then
                    TransitState(ControlState.Aborted, Nothing)
                ElseIf e.ButtonName = "Enter" Then
                    ' The idle timeout is held until a reply or a communication error arrives.
                    _DisableTimeout = True
                    _Enable = False
                    Dataman.UpdateCardInfo()
                End If
            Else
                Logger.WriteTrace("UsePointState", "ButtonClick Disable")
            End If

        End If
    End Sub

    Private Sub DataMan_RoomInfoUpdated(sender As Object, e As EventArgs)
        ' Countdown and buttons are restored before the transition, as in the error handler.
        _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)
        _Enable = True
        _DisableTimeout = False
        ' A billed amount of 0 keeps this window shown when LeaveState runs.
        If Dataman.SummaryRoomInfo.BilledAmount = 0 Then
            _NotHide = True
        Else
            _NotHide = False
        End If
        TransitState(ControlState.PaymentSelect, Nothing)
    End Sub

    Private Sub DataMan_CommunicationError(sender As Object, e As DataManager.CommunicationErrorEventArgs)
        _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)
        _Enable = True
        _DisableTimeout = False
        ' Every error code goes to the Error state. No code is handled in place here.
        TransitState(ControlState.Error, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)

        Dim td = elapsed - _LastTick
        _LastTick = elapsed

        ' With _LastTick at 10 s and a tick at 10.5 s, 0.5 s is subtracted; the count keeps
        ' falling while a request is outstanding, but a reply or error restores it to the full
        ' timeout.
        _CancelCount -= td

        ' A count at or below zero while requests are not pending aborts the payment.
        If Not _DisableTimeout AndAlso _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.Aborted, Nothing)
        End If

    End Sub

End Class
