''' <summary>
''' Handles member card input: entry sets ProcType to 3, shows the window and subscribes to button,
''' room info and error events, and LeaveState removes all three. Next or Yes requests a card info
''' update and locks input and the idle timer until RoomInfoUpdated or CommunicationError answers.
''' The room info reply then confirms in the window, stops on a zero bill, or moves on to coupon
''' scanning or payment selection.
''' </summary>
Public Class InputCardMemberState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.InputCardMember)
    End Sub
    ''' <summary>
    ''' Elapsed value at the previous tick; Nothing makes it zero, so the first delta is the whole
    ''' elapsed time.
    ''' </summary>
    Private _LastTick As TimeSpan
    ''' <summary>
    ''' Idle time left, refilled from NonOperationTimeout on entry, on each click here and on each
    ''' reply.
    ''' </summary>
    Private _CancelCount As TimeSpan
    ''' <summary>
    ''' True while a card info request is pending, so the wait does not count as idle time.
    ''' </summary>
    Private _DisableTimeout As Boolean = False
    ''' <summary>
    ''' Cleared while a request is pending, so repeated taps send only one update.
    ''' </summary>
    Private _Enable As Boolean = True
    ''' <summary>
    ''' When True, LeaveState keeps this window visible for the next state.
    ''' </summary>
    Private _NotHide As Boolean = False

    Public Overrides Sub EnterState(stateobj As Object)
        _NotHide = False
        '階層情報を取得する
        Dataman.ProcType = 3
        WinCon.ShowWindow(GetType(InputCardMemberWindow))
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        AddHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError

        _LastTick = Nothing
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

    End Sub

    Public Overrides Sub LeaveState()
        If _NotHide = False Then
            WinCon.HideWindow(GetType(InputCardMemberWindow), False)
        End If
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        RemoveHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "InputCardMemberWindow" Then
            _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
            If _Enable Then
                Select Case e.ButtonName
                    Case "Next"
                        _Enable = False
                        _DisableTimeout = True
                        Dataman.UpdateCardInfo()
                    Case "Back"
                        _NotHide = False
                        TransitState(ControlState.ScanMember, Nothing)
                    Case "PaymentCancel"
                        TransitState(ControlState.Aborted, Nothing)
                    Case "Yes"
                        _Enable = False
                        _DisableTimeout = True
                        Dataman.UpdateCardInfo()
                    Case Else
                        ' Do nothing
                End Select
            Else
                Logger.WriteTrace("InputCardMemberState", "ButtonClick Disable")
            End If
        End If
    End Sub
    '画面表示に必要な情報が取得できた場合の処理
    Private Sub DataMan_RoomInfoUpdated(sender As Object, e As EventArgs)
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        _Enable = True
        _DisableTimeout = False
        '会員なし確認時、
        If Dataman.ProcType = 3 Then
            WinCon.NotifyAction("Confirm")
            Return
        End If

        ' With zero payment disabled, a bill of 0 or less ends the payment through the inquiring
        ' error screen.
        If My.Settings.EnableZeroPayment = False Then
            If Dataman.SummaryRoomInfo.BilledAmount <= 0 Then
                '支払い金額ゼロのため、精算続行不可
                TransitState(ControlState.InquiringError, {"ZEROPAYMENT", "Aborted"})
                Return
            End If
        End If

        'クーポン未入力の場合、クーポン入力フェーズへ遷移する。
        If Dataman.SummaryRoomInfo.CouponCode = 0 Then
            _NotHide = False
            TransitState(ControlState.ScanCoupon, Nothing)
            Return
        End If

        ' A zero bill keeps this window up because PaymentSelect then shows no window of its own;
        ' BilledAmount 0 sets True, and 500 sets False.
        If Dataman.SummaryRoomInfo.BilledAmount = 0 Then
            _NotHide = True
        Else
            _NotHide = False
        End If
        TransitState(ControlState.PaymentSelect, Nothing)

    End Sub
    ' 異常を検出した場合
    Private Sub DataMan_CommunicationError(sender As Object, e As DataManager.CommunicationErrorEventArgs)
        Dataman.MemberCode = ""
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        _Enable = True
        _DisableTimeout = False
        If e.ErrorCode = 21 Then
            '会員番号が存在しません
            WinCon.NotifyAction("NotFound")
            Return
        End If
        TransitState(ControlState.[Error], ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
    End Sub
    Public Overrides Sub TimerTick(elapsed As TimeSpan)

        ' Treating elapsed as a running total, ticks at 2.0 s and then 2.5 s take 0.5 s off the
        ' countdown.
        Dim delta As TimeSpan = elapsed - _LastTick

        _LastTick = elapsed
        _CancelCount -= delta

        If Not _DisableTimeout AndAlso _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.Aborted, Nothing)
        End If
    End Sub
End Class
