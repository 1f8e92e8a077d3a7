''' <summary>
''' Runs the member-scan screen of the check-in flow. On entry it shows the window, clears the
''' member code, plays the prompt and subscribes to button and Dataman events; on leaving it
''' unsubscribes and hides the window unless a transition asked to keep it shown. Buttons lead to
''' card input, coupon scan, payment selection or abort, while CheckCode asks Dataman to update card
''' info and gets its answer as RoomInfoUpdated or CommunicationError. While that answer is pending,
''' buttons and the idle timeout are suspended, and every handler restarts the idle countdown that
''' TimerTick runs down.
''' </summary>
Public Class ScanMemberState
    Inherits StateBase

    Private _LastTick As TimeSpan
    Private _CancelCount As TimeSpan        'キャンセルカウンター
    Private _DisableTimeout As Boolean = False  '操作を行ったときタイムアウトを無効にする
    ''' <summary>
    ''' EnterState does not reset _Enable or _DisableTimeout; only the two Dataman handlers restore
    ''' them after a CheckCode request.
    ''' </summary>
    Private _Enable As Boolean = True       'ボタン処理を受け付ける
    ''' <summary>
    ''' This is set True just before moving to payment with a zero bill, so that LeaveState leaves
    ''' the window shown.
    ''' </summary>
    Private _NotHide As Boolean = False

    Public Sub New()
        MyBase.New(ControlState.ScanMember)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)

        _NotHide = False
        WinCon.ShowWindow(GetType(ScanMemberWindow))
        Dataman.MemberCode = ""
        Dataman.ProcType = 2
        Util.PlayMedia(Util.WavPath & "scan_member_qr.wav")

        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        AddHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError

        ' TimerTick measures from zero, and the countdown starts at the configured non-operation
        ' timeout in seconds.
        _LastTick = New TimeSpan
        _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)

    End Sub

    Public Overrides Sub LeaveState()

        If _NotHide = False Then
            WinCon.HideWindow(GetType(ScanMemberWindow), False)
        End If

        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        RemoveHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError

    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)

        If e.WindowName = "ScanMemberWindow" Then
            ' Any button on this window restarts the idle countdown, even one that is ignored
            ' while input is disabled.
            _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)
            If _Enable = True Then
                If e.ButtonName = "MemberCard" Then
                    _NotHide = False
                    TransitState(ControlState.InputCardMember, Nothing)
                ElseIf e.ButtonName = "NotMember" Then
                    ' With no coupon code the flow goes to coupon scan; otherwise it goes straight
                    ' to payment selection.
                    If Dataman.SummaryRoomInfo.CouponCode = 0 Then
                        _NotHide = False
                        TransitState(ControlState.ScanCoupon, Nothing)
                    Else
                        If Dataman.SummaryRoomInfo.BilledAmount = 0 Then
                            _NotHide = True
                        Else
                            _NotHide = False
                        End If
                        TransitState(ControlState.PaymentSelect, Nothing)
                    End If
                ElseIf e.ButtonName = "PaymentCancel" Then
                    TransitState(ControlState.Aborted, Nothing)
                ElseIf e.ButtonName = "CheckCode" Then
                    _Enable = False
                    _DisableTimeout = True
                    Dataman.UpdateCardInfo() '新型RCVを指定するとconfirmedがsystemで返ってくる→せっかくカードレス会員が消える
                End If
            Else
                Logger.WriteTrace("ScanMemberState", "ButtonClick Disable")
            End If
        End If

    End Sub

    Private Sub DataMan_RoomInfoUpdated(sender As Object, e As EventArgs)

        _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)
        _DisableTimeout = False
        _Enable = True

        ' When zero payment is disabled, a bill of 0 or less ends in InquiringError before any
        ' routing happens.
        If Not My.MySettings.Default.EnableZeroPayment AndAlso Dataman.SummaryRoomInfo.BilledAmount <= 0 Then
            TransitState(ControlState.InquiringError, {"ZEROPAYMENT", "Aborted"})
            Exit Sub
        End If

        ' This is the same routing as the NotMember button, applied to the refreshed room info.
        If Dataman.SummaryRoomInfo.CouponCode = 0 Then
            _NotHide = False
            TransitState(ControlState.ScanCoupon, Nothing)
        Else
            If Dataman.SummaryRoomInfo.BilledAmount = 0 Then
                _NotHide = True
            Else
                _NotHide = False
            End If
            TransitState(ControlState.PaymentSelect, Nothing)
        End If

    End Sub

    Private Sub DataMan_CommunicationError(sender As Object, e As DataManager.CommunicationErrorEventArgs)

        Dataman.MemberCode = "" '通信エラー時、念のため会員コードクリア
        _CancelCount = TimeSpan.FromSeconds(My.MySettings.Default.NonOperationTimeout)
        _DisableTimeout = False
        _Enable = True

        '2016.03.24 複数人の会員カードを読んでしまった場合考慮
        If e.ErrorCode = 21 Then
            ' Code 21 keeps this state and shows the not-found notice on the window; every other
            ' code leaves for the Error state with the mapped application code.
            WinCon.NotifyAction("NotFound")

        Else

            TransitState(ControlState.Error, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))

        End If

    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)

        ' elapsed is treated as a running total, and the step since the previous tick is
        ' subtracted; a 60 s timeout with ticks at 1, 2 and 3 s counts down to 57 s.
        Dim td = elapsed - _LastTick
        _LastTick = elapsed

        _CancelCount -= td

        ' While a CheckCode request is pending, the countdown can drop below zero but cannot abort
        ' until a Dataman handler clears _DisableTimeout.
        If Not _DisableTimeout AndAlso _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.Aborted, Nothing)
        End If

    End Sub

End Class
