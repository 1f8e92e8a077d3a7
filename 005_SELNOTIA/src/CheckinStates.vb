
' Runs a check-in flow as a set of StateBase states, each built with its own ControlState.
' EnterState shows a window or the progress display and attaches WinCon and Dataman handlers;
' LeaveState hides it and removes the same handlers, so a handler left attached would keep
' reacting after the state is gone. Button clicks, Dataman results and TimerTick, which receives
' the time since entry, call TransitState to move on. In several states a True stateobj marks a
' backward move, so a state whose screen is switched off by configuration passes the move on in
' the same direction; Nothing converts to False, meaning forward. Most input states also run an
' idle countdown that aborts the check-in.
#Region "Check-in Completing State"
''' <summary>
''' Finishes the check-in in two phases. Entry shows the progress display and arms _Waiting. The
''' first timer tick at or after one second calls Dataman.FinishCheckin exactly once. The outcome
''' then arrives as an event: CheckinCompleted moves on to CheckinCompleted, and CommunicationError
''' moves to Error with the mapped code.
''' </summary>
Public Class CheckinCompletingState
    Inherits StateBase
    ''' <summary>
    ''' チェックイン終了処理待機中か否かを示す状態変数
    ''' </summary>
    Dim _Waiting As Boolean

    ''' <summary>
    ''' チェックイン中状態に遷移します。
    ''' </summary>
    Public Sub New()
        ' Hands StateBase the ControlState value that this class stands for; every state class in
        ' this file starts the same way.
        MyBase.New(ControlState.CheckinCompleting)
    End Sub

    ''' <summary>
    ''' チェックイン終了処理中に移行します。
    ''' </summary>
    ''' <param name="stateobj">未使用</param>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        WinCon.ShowProgressWindow()
        ' Both handlers are attached here, before FinishCheckin can be called from TimerTick, so
        ' neither result event can be raised while nobody is listening.
        AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        AddHandler Dataman.CheckinCompleted, AddressOf Dataman_CheckinCompleted
        ' Arms the one-shot call in TimerTick. Only this line sets it True, so each new entry into
        ' the state allows one more FinishCheckin.
        _Waiting = True
    End Sub

    ''' <summary>
    ''' チェックイン終了処理中状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        ' Removes the handlers in reverse order of EnterState. After this, a late CheckinCompleted
        ' or CommunicationError no longer causes a transition from this object.
        WinCon.HideProgressWindow()
        RemoveHandler Dataman.CheckinCompleted, AddressOf Dataman_CheckinCompleted
        RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
    End Sub

    ''' <summary>
    ''' 通信エラーが発生した後のシーケンスを定義します。
    ''' </summary>
    ''' <param name="sender">DataManagerオブジェクト</param>
    ''' <param name="e">DataManager.CommunicationErrorEventArgsオブジェクト</param>
    Private Sub Dataman_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        ' 通信エラー発生したのでエラー状態へ遷移
        TransitState(ControlState.Error, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
    End Sub

    ''' <summary>
    ''' チェックイン終了処理が完了した後のシーケンスを定義します。
    ''' </summary>
    ''' <param name="sender">DataManagerオブジェクト</param>
    ''' <param name="e">EventArgsオブジェクト</param>
    Private Sub Dataman_CheckinCompleted(ByVal sender As Object, ByVal e As EventArgs)
        ' チェックイン処理完了
        ' チェックイン完了ページ表示状態に移行
        TransitState(ControlState.CheckinCompleted, Nothing)
    End Sub

    ''' <summary>
    ''' 定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">状態遷移時刻からの経過時間</param>
    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        ' チェックイン終了待機がまだの場合
        If (elapsed.TotalSeconds >= 1) AndAlso _Waiting Then
            ' チェックイン終了処理を行う前に1秒待機する。
            ' （録画時のボタンが行き過ぎないように）
            Dataman.FinishCheckin()
            ' Clearing the flag makes the call one-shot. With half-second ticks, the tick at 1.0 s
            ' calls FinishCheckin, and the ticks at 1.5 s and 2.0 s fail the AndAlso test while
            ' the state waits for the result event.
            _Waiting = False
        End If
    End Sub
End Class
#End Region

#Region "Check-in Room Error State"
''' <summary>
''' Reached from ClaimRoomState when BeginCheckin reports error code 2. Shows CheckinRoomErrorWindow
''' with no buttons handled, and leaves on its own through TimerTick.
''' </summary>
Public Class CheckinRoomErrorState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.CheckinRoomError)
    End Sub

    ''' <summary>
    ''' チェックインルームエラー状態に移行します。
    ''' </summary>
    ''' <param name="stateobj">未使用</param>
    Public Overrides Sub EnterState(stateobj As Object)
        WinCon.ShowWindow(GetType(CheckinRoomErrorWindow))
    End Sub

    ''' <summary>
    ''' チェックインルームエラー状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        WinCon.HideWindow(GetType(CheckinRoomErrorWindow), False)
    End Sub

    ''' <summary>
    ''' チェックインルームエラー状態の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">状態経過時間</param>
    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        ' The test is strictly greater, so a tick at exactly 5.0 s does not leave yet. The True
        ' argument is the back flag that ChooseRoomState reads, which only matters there when
        ' SkipRoomSelect is on; in that case it steps further back to InputNumberOfGuest.
        If (elapsed.TotalSeconds > 5) Then
            ' 全てのエラーはタイムアウトにより部屋選択（Room Selection）に戻る。
            ' 移行するときはタイムアウト後のアクションのため前部屋に戻る可能性がある。
            TransitState(ControlState.ChooseRoom, True)
        End If
    End Sub
End Class
#End Region

#Region "Checkin Top State"
''' <summary>
''' A pass-through state. It opens no window and attaches no handler, which is why LeaveState is
''' empty. It only notifies KeylockMonitor and hands over to WebApp.
''' </summary>
Public Class CheckinTopState
    Inherits StateBase

    ''' <summary>
    ''' チェックインTOP状態に遷移します。
    ''' </summary>
    Public Sub New()
        MyBase.New(ControlState.CheckinTop)
    End Sub

    ''' <summary>
    ''' チェックインTOP状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">EntranceStateが設定される</param>
    Public Overrides Sub EnterState(stateobj As Object)

        '　Webアプリにチェックイン開始通知を送る
        KeylockMonitor.OperationMode()

        ' The stateobj given to WebApp is this state's own ControlState value rather than a
        ' Boolean.
        TransitState(ControlState.WebApp, ControlState.CheckinTop)
    End Sub

    ''' <summary>
    ''' チェックインTOP状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
    End Sub

End Class
#End Region

#Region "Choose Course State"
''' <summary>
''' Course selection. When CheckinConfig.InputCourse is on, it shows CourseWindow and waits for a
''' click. When it is off, it forwards at once, back or forward according to stateobj. An idle
''' countdown in TimerTick aborts the check-in if no click arrives in time.
''' </summary>
Public Class ChooseCourseState
    Inherits StateBase

    ''' <summary>
    ''' コース選択状態のアイドルタイマーのリミット
    ''' </summary>
    Dim _CancelTimeout As TimeSpan

    ''' <summary>
    ''' アイドルタイマーの最後の加算値を保持
    ''' </summary>
    Dim _LastTick As TimeSpan

    ''' <summary>
    ''' アイドルタイマーのカウンタ
    ''' </summary>
    Dim _CancelCount As TimeSpan

    ''' <summary>
    ''' コース選択状態に遷移します。
    ''' </summary>
    Public Sub New()
        MyBase.New(ControlState.ChooseCourse)
    End Sub

    ''' <summary>
    ''' コース選択状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">ControlState.InputMember状態から遷移してきた場合はFalseが設定されます。</param>
    Public Overrides Sub EnterState(stateobj As Object)
        ' 選択したコースをクリア
        Dataman.SelectedCourse = Nothing
        ' SelectedCourse has just been cleared, so when the window is skipped it stays Nothing.
        ' InputTimeState then treats time input as off. The else branch sends a True (back) move
        ' on to ChooseRoom and a False or Nothing (forward) move to InputTime.
        If CheckinConfig.InputCourse Then
            ' コース選択画面
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
            ' The click handler is attached before the window is shown, so the first click on the
            ' window is already caught.
            WinCon.ShowWindow(GetType(CourseWindow))
        Else
            ' 番号選択後の動作
            If stateobj Then
                ' 部屋選択画面
                ' コース選択が無ければ、滞在時間の動作を行う
                TransitState(ControlState.ChooseRoom, True)
            Else
                ' 利用時間選択
                TransitState(ControlState.InputTime, Nothing)
            End If
        End If

        ' The idle limit comes from CINonOperationTimeout in seconds, so a setting of 60 gives a
        ' 60 s countdown. _LastTick starts at zero, which makes the first tick's delta the whole
        ' time since entry. These three fields are set again on every entry.
        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan
        _CancelCount = _CancelTimeout
    End Sub

    ''' <summary>
    ''' コース選択状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        ' Repeats EnterState's test so that the handler is removed only when EnterState added it.
        ' This relies on InputCourse keeping the value it had at entry.
        If CheckinConfig.InputCourse Then
            WinCon.HideWindow(GetType(CourseWindow), False)
            RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        End If
    End Sub

    ''' <summary>
    ''' コース選択状態でボタンがクリックされたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">WindowControllerオブジェクト</param>
    ''' <param name="e">WindowController.ButtonClickedEventArgsオブジェクト</param>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        ' Clicks from other windows are ignored. Any click on CourseWindow, even one with an
        ' unlisted button name, restores the full idle limit.
        If e.WindowName = "CourseWindow" Then
            ' キャンセル時間を再度設定
            _CancelCount = _CancelTimeout
            ' Cancel goes back to ChooseRoom with the back flag. Selected goes forward to
            ' InputTime, which reads Dataman.SelectedCourse to decide whether to ask for a time.
            If e.ButtonName = "Cancel" Then
                'キャンセルの場合、ユーザー情報を残しておくためHOST側にはキャンセルの通知を置くらない
                ' 番号選択へ移行
                ' 前の設定項目に戻ることを指定する
                TransitState(ControlState.ChooseRoom, True)
            ElseIf e.ButtonName = "Selected" Then
                ' 選択された場合
                ' 利用時間入力に移行
                TransitState(ControlState.InputTime, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' コース選択時の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">コース選択時になってからの経過時間</param>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)
        ' Counts down by the time between ticks rather than by a fixed step, so uneven tick
        ' spacing still adds up correctly. With a 30 s limit and no clicks, the count reaches zero
        ' at elapsed 30 s. A click at 20 s resets it to 30 s, which moves the abort to elapsed 50
        ' s.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        _CancelCount -= delta
        ' Zero or below aborts. Return ends the tick here, so nothing after the abort runs in the
        ' same tick.
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Return
        End If
    End Sub
End Class
#End Region

#Region "Choose Room State"
''' <summary>
''' Room selection. With SkipRoomSelect on, it forwards immediately. Otherwise it shows a room map
''' or a room list, polls Dataman for a fresh room list, and releases any room held from an earlier
''' pass. Clicks lead to ClaimRoom or back to InputNumberOfGuest, and the idle countdown aborts the
''' check-in.
''' </summary>
Public Class ChooseRoomState
    Inherits StateBase

    ''' <summary>
    ''' 部屋選択状態のアイドルタイマーのリミット
    ''' </summary>
    Dim _CancelTimeout As TimeSpan

    ''' <summary>
    ''' アイドルタイマーの最後の加算値を保持
    ''' </summary>
    Dim _LastTick As TimeSpan

    ''' <summary>
    ''' アイドルタイマーのカウンタ
    ''' </summary>
    Dim _CancelCount As TimeSpan

    ''' <summary>
    ''' 部屋リストの最後の更新時刻
    ''' </summary>
    Dim _LastUpdate As TimeSpan

    ''' <summary>
    ''' 部屋リストの更新完了を待機している場合True
    ''' </summary>
    Dim _Wait As Boolean

    ''' <summary>
    ''' 部屋リストの更新間隔。秒単位
    ''' </summary>
    Const UPDATE_INTERVAL = 5

    ''' <summary>
    ''' 部屋選択状態に遷移します。
    ''' </summary>
    Public Sub New()
        MyBase.New(ControlState.ChooseRoom)
    End Sub

    ''' <summary>
    ''' 部屋選択状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">ControlState.InputMember状態から遷移してきた場合はFalseが設定されます。</param>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        ' The skip branch returns before the handlers, the polling fields and the idle countdown
        ' are set up, so a skipped entry neither polls nor times out. True steps back to
        ' InputNumberOfGuest; otherwise the flow goes forward to InputMember.
        If My.Settings.SkipRoomSelect Then
            ' 部屋選択操作をスキップ
            If stateobj Then
                ' 前の設定項目に戻る
                TransitState(ControlState.InputNumberOfGuest, True)
                Return
            Else
                TransitState(ControlState.InputMember, Nothing)
                Return
            End If
        Else
            ' The room map is used when SystemType is "NETCAFE" or CheckinConfig.RoomMap is on.
            ' When RoomMap is on, the config is reloaded for the current check-in type first.
            ' LeaveState uses the same test to pick the window it hides.
            If My.Settings.SystemType = "NETCAFE" OrElse CheckinConfig.RoomMap Then
                ' 新しいチェックインならCheckinConfigを再読み込みする
                If CheckinConfig.RoomMap Then
                    CheckinConfigEx.SetConfig(Dataman.CheckinInfo.CheckInType)
                End If
                ' 部屋マップを表示
                WinCon.ShowWindow(GetType(RoomMapWindow))
            Else
                ' 部屋選択画面を表示
                WinCon.ShowWindow(GetType(RoomWindow))
            End If
        End If
        ' All three handlers are attached only in the non-skip path and are removed together in
        ' LeaveState.
        AddHandler WinCon.ButtonClicked, AddressOf ButtonClicked
        AddHandler Dataman.RoomListUpdated, AddressOf Dataman_RoomListUpdated
        AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError

        ' A non-empty RoomNumber means an earlier pass already chose a room, for example before a
        ' Cancel in InputMember returned here. AbortCheckin is called and the number is cleared so
        ' that the next Room click claims a room from scratch.
        If Dataman.CheckinInfo.RoomNumber <> "" Then
            'この遷移タイミングでルーム変更を開始する
            Dataman.AbortCheckin()
            Dataman.CheckinInfo.RoomNumber = ""
        End If

        ' 部屋リストの更新を最初に行う
        _LastUpdate = TimeSpan.FromSeconds(0 - UPDATE_INTERVAL + 1)
        ' With _LastUpdate at -4 s (0 - 5 + 1), the refresh test (elapsed - _LastUpdate) > 5 first
        ' passes once elapsed exceeds 1 s. The first refresh therefore comes about a second after
        ' entry rather than after five. _Wait is cleared so that this first refresh is not
        ' blocked.
        _Wait = False

        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan
        _CancelCount = _CancelTimeout

    End Sub

    ''' <summary>
    ''' 部屋選択状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        ' Hides whichever window EnterState chose by repeating the same test. It still runs after
        ' a skipped entry, when no window was shown.
        If My.Settings.SystemType = "NETCAFE" OrElse CheckinConfig.RoomMap Then
            WinCon.HideWindow(GetType(RoomMapWindow), False)
        Else
            WinCon.HideWindow(GetType(RoomWindow), False)
        End If
        RemoveHandler Dataman.RoomListUpdated, AddressOf Dataman_RoomListUpdated
        RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        RemoveHandler WinCon.ButtonClicked, AddressOf ButtonClicked
    End Sub

    ''' <summary>
    ''' 部屋選択状態でボタンがクリックされたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">WindowControllerオブジェクト</param>
    ''' <param name="e">WindowController.ButtonClickedEventArgsオブジェクト</param>
    Private Sub ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        ' Clicks on either room window reset the idle count. Cancel goes back to
        ' InputNumberOfGuest with the back flag, and Room hands over to ClaimRoom to start the
        ' check-in.
        If e.WindowName = "RoomMapWindow" OrElse e.WindowName = "RoomWindow" Then
            ' キャンセル時間を再度設定
            _CancelCount = _CancelTimeout
            If e.ButtonName = "Cancel" Then
                TransitState(ControlState.InputNumberOfGuest, True)
            ElseIf e.ButtonName = "Room" Then
                ' 部屋を選択
                TransitState(ControlState.ClaimRoom, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 部屋選択状態の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">状態遷移時刻からの経過時間</param>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        _CancelCount -= delta
        ' On timeout, Return also skips the room-list refresh below, so no new request starts in
        ' the tick that aborts.
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Return
        End If

        ' 一定間隔ごとに部屋情報を更新
        If (elapsed - _LastUpdate).TotalSeconds > UPDATE_INTERVAL AndAlso Not _Wait Then
            ' 更新中は通信をキャンセルしない
            _Wait = True
            ' _Wait is set before the request, so no second request starts until RoomListUpdated
            ' or CommunicationError clears it. Taking _LastUpdate from elapsed spaces requests
            ' more than 5 s apart. With one-second ticks, a refresh at 2 s is followed by the next
            ' at 8 s, because 7 - 2 = 5 is not greater than 5.
            _LastUpdate = elapsed
            Dataman.UpdateRoomList()
        End If
    End Sub

    ''' <summary>
    ''' 部屋リストが更新されたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">DataManagerオブジェクト</param>
    ''' <param name="e">EventArgsオブジェクト</param>
    Private Sub Dataman_RoomListUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' ユーザーインターフェイスをアップデート
        WinCon.NotifyAction("RoomList")
        ' The RoomList action tells the window to redraw from the new list. Clearing _Wait lets
        ' the next interval start another refresh.
        _Wait = False
    End Sub

    ''' <summary>
    ''' A communication error only clears _Wait. A failed refresh is therefore retried at the next
    ''' interval instead of stopping polling; unlike the other states, no error state is entered
    ''' here.
    ''' </summary>
    Private Sub Dataman_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        _Wait = False
    End Sub

End Class
#End Region

#Region "Claim Room State"
''' <summary>
''' Claims the chosen room. It shows the progress display, calls BeginCheckin, and waits for one of
''' two events. CheckinStarted moves on to InputMember. CommunicationError moves to CheckinRoomError
''' for code 2 and to Error for any other code.
''' </summary>
Public Class ClaimRoomState
    Inherits StateBase

    ''' <summary>
    ''' 部屋を選択した
    ''' </summary>
    Public Sub New()
        MyBase.New(ControlState.ClaimRoom)
    End Sub

    ''' <summary>
    ''' チェックイン開始シーケンスを開始します。
    ''' </summary>
    ''' <param name="stateobj">未使用（Nothing）</param>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        WinCon.ShowProgressWindow()
        AddHandler Dataman.CheckinStarted, AddressOf Dataman_CheckinStarted
        AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        ' Both handlers are attached before BeginCheckin is called, so a result raised during or
        ' after the call is caught.
        Dataman.BeginCheckin()
    End Sub

    ''' <summary>
    ''' 部屋を選択した状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        WinCon.HideProgressWindow()
        RemoveHandler Dataman.CheckinStarted, AddressOf Dataman_CheckinStarted
        RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
    End Sub

    ''' <summary>
    ''' 通信エラーが発生した場合の動作を定義します。
    ''' </summary>
    ''' <param name="sender">DataManagerオブジェクト</param>
    ''' <param name="e">DataManager.CommunicationErrorEventArgsオブジェクト</param>
    Private Sub Dataman_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        ' Code 2 gets its own retry path through CheckinRoomErrorState, which returns to room
        ' selection after 5 s. Every other code is mapped through ErrorCodeManager.GetAppErrorCode
        ' and passed to the Error state.
        If e.ErrorCode = 2 Then
            ' 部屋が他で使われていた
            TransitState(ControlState.CheckinRoomError, Nothing)
        Else
            ' 通信エラー発生した場合は、エラー状態へ遷移
            TransitState(ControlState.Error, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
        End If
    End Sub

    ''' <summary>
    ''' チェックインが開始されたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">DataManagerオブジェクト</param>
    ''' <param name="e">EventArgsオブジェクト</param>
    Private Sub Dataman_CheckinStarted(ByVal sender As Object, ByVal e As EventArgs)
        ' チェックイン開始シーケンスが完了
        ' メンバー状態に移行
        TransitState(ControlState.InputMember, Nothing)
    End Sub
End Class
#End Region

#Region "Input Guest Name State"
''' <summary>
''' Guest name entry. It always shows GuestNameWindow. Where Cancel and Next lead depends on the
''' _First flag taken from stateobj at entry.
''' </summary>
Public Class InputGuestNameState
    Inherits StateBase

    ''' <summary>
    ''' 名前入力状態のアイドルタイマーのリミット
    ''' </summary>
    Dim _CancelTimeout As TimeSpan

    ''' <summary>
    ''' アイドルタイマーの最後の加算値を保持
    ''' </summary>
    Dim _LastTick As TimeSpan

    ''' <summary>
    ''' アイドルタイマーのカウンタ
    ''' </summary>
    Dim _CancelCount As TimeSpan

    ''' <summary>
    ''' 直接この状態に遷移されたか（True：InputMemberNetから、False：ChooseCourseから）
    ''' </summary>
    Dim _First As Boolean

    Public Sub New()
        MyBase.New(ControlState.InputGuestName)
    End Sub
    ''' <summary>
    ''' ゲストの名前入力状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">ControlState.InputMemberNet状態から遷移してきた場合はTrueが設定されます。Falseの時InputMointerの状態から遷移してきた</param>
    Public Overrides Sub EnterState(stateobj As Object)  '(boolean)
        ' stateobj is converted to Boolean, and Nothing gives False. InputMemberState's Next
        ' passes Nothing, so _First is False on that path. Cancel then returns to InputMember and
        ' Next goes to ChooseCourse. With True, the pair is InputMemberNet and InputNumberOfGuest.
        _First = stateobj
        WinCon.ShowWindow(GetType(GuestNameWindow))
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        ' Same idle countdown setup as the other input states, taken from CINonOperationTimeout in
        ' seconds.
        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan
        _CancelCount = _CancelTimeout
    End Sub
    ''' <summary>
    ''' ゲストの名前入力状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        WinCon.HideWindow(GetType(GuestNameWindow), False)
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub
    ''' <summary>
    ''' ゲストの名前入力状態中にボタンがクリックされたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">WindowControllerオブジェクト</param>
    ''' <param name="e">WindowController.ButtonClickedEventArgsオブジェクト</param>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        ' Both Cancel targets receive True so that they treat the move as going back.
        If e.WindowName = "GuestNameWindow" Then
            ' キャンセル時間を再度設定
            _CancelCount = _CancelTimeout
            If e.ButtonName = "Cancel" Then
                ' 番号選択へ戻る
                If _First Then
                    TransitState(ControlState.InputMemberNet, True)
                Else
                    TransitState(ControlState.InputMember, True)
                End If
            ElseIf e.ButtonName = "Next" Then
                ' 次へ
                If _First Then
                    'ゲストの数入力へ移行
                    TransitState(ControlState.InputNumberOfGuest, Nothing)
                Else
                    ' コース選択へ移行
                    TransitState(ControlState.ChooseCourse, Nothing)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' ゲストの名前入力状態の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">ゲストの名前入力状態になってからの経過時間</param>
    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        ' Same delta countdown as ChooseCourseState; a click on GuestNameWindow restores the full
        ' limit.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        _CancelCount -= delta
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Return
        End If
    End Sub
End Class
#End Region

#Region "Input Member Code State"
''' <summary>
''' Member code entry. It shows MemberWindow only when member input is on and InputMemberAtFirst is
''' off; otherwise it forwards. A Member click starts Dataman.VerifyMember, and the result event
''' decides the next message or state. Yes and No clicks answer the extension question.
''' </summary>
Public Class InputMemberState
    Inherits StateBase

    ''' <summary>
    ''' メンバーコード入力状態のアイドルタイマーのリミット
    ''' </summary>
    Dim _CancelTimeout As TimeSpan

    ''' <summary>
    ''' アイドルタイマーの最後の加算値を保持
    ''' </summary>
    Dim _LastTick As TimeSpan

    ''' <summary>
    ''' アイドルタイマーのカウンタ
    ''' </summary>
    Dim _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.InputMember)
    End Sub

    ''' <summary>
    ''' メンバーコード入力状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">ControlState.ChooseRoom状態から遷移してきた場合はFalseが設定されます。</param>
    Public Overrides Sub EnterState(ByVal stateobj As Object)

        ' メンバーコード入力へ
        If CheckinConfig.InputMember AndAlso My.Settings.InputMemberAtFirst = False Then
            'メンバーコード入力
            WinCon.ShowWindow(GetType(MemberWindow))
            ' All three handlers are attached only when the window is shown; LeaveState repeats
            ' the same test before removing them.
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
            AddHandler Dataman.MemberCheckResult, AddressOf Dataman_MemberCheckResult
            AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        Else
            ' ClaimRoomState passes Nothing, so a first pass with the window off goes to
            ' ChooseCourse. A True back move, for example from InputGuestName's Cancel, goes to
            ' ChooseBusinessType instead.
            If stateobj Then
                ' 業態選択へ
                TransitState(ControlState.ChooseBusinessType, Nothing)
            Else
                ' コース選択へ
                TransitState(ControlState.ChooseCourse, Nothing)
            End If
        End If

        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan
        _CancelCount = _CancelTimeout

    End Sub

    ''' <summary>
    ''' メンバーコード入力状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        ' Depends on CheckinConfig.InputMember and InputMemberAtFirst keeping their entry values,
        ' so that exactly the handlers that were added get removed.
        If CheckinConfig.InputMember AndAlso My.Settings.InputMemberAtFirst = False Then
            WinCon.HideWindow(GetType(MemberWindow), False)
            RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
            RemoveHandler Dataman.MemberCheckResult, AddressOf Dataman_MemberCheckResult
            RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        End If
    End Sub

    ''' <summary>
    ''' メンバーコード入力状態中にボタンがクリックされたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">WindowControllerオブジェクト</param>
    ''' <param name="e">WindowController.ButtonClickedEventArgsオブジェクト</param>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        ' Any click on MemberWindow resets the idle count. The Member click resets it once more,
        ' but a slow VerifyMember reply does not, so the countdown keeps running while the state
        ' waits.
        If e.WindowName = "MemberWindow" Then
            ' キャンセル時間を再度設定
            _CancelCount = _CancelTimeout
            If e.ButtonName = "Cancel" Then
                ' 部屋選択へ戻る
                TransitState(ControlState.ChooseRoom, True)
            ElseIf e.ButtonName = "Member" Then
                ' メンバー有
                Dataman.CheckinInfo.ExtendMembership = False
                ' No transition here: the state stays until Dataman_MemberCheckResult handles the
                ' reply. ExtendMembership is set False first, so a Yes from an earlier attempt is
                ' not carried into this check.
                Dataman.VerifyMember()
            ElseIf e.ButtonName = "Next" Then
                ' 次へ。「メンバー無」ボタンと動作は同じだが画面表示が異なる
                If Dataman.CheckinInfo.MemberCode = "" AndAlso CheckinConfig.InputGuestName Then
                    ' ゲストネームの入力
                    TransitState(ControlState.InputGuestName, Nothing)

                Else
                    ' コース選択へ移行
                    Dataman.CheckinInfo.GuestName = ""
                    ' An empty member code with guest name input on leads to InputGuestName. Every
                    ' other case clears GuestName, so a name typed on an earlier pass is not sent
                    ' with a member check-in.
                    TransitState(ControlState.ChooseCourse, Nothing)
                End If
            ElseIf e.ButtonName = "Yes" Then
                ' メンバーシップの延長を行う場合
                Dataman.CheckinInfo.ExtendMembership = True
                ' コース選択へ移行
                TransitState(ControlState.ChooseCourse, Nothing)
            ElseIf e.ButtonName = "No" Then
                ' メンバーシップの延長を行わない場合
                ' TOPへ
                TransitState(ControlState.Init, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' メンバーの検証結果が通知された場合の動作を定義します。
    ''' </summary>
    ''' <param name="sender">DataManagerオブジェクト</param>
    ''' <param name="e">DataManager.MemberCheckResultEventArgsオブジェクト</param>
    Private Sub Dataman_MemberCheckResult(ByVal sender As Object, ByVal e As DataManager.MemberCheckResultEventArgs)
        ' Only a valid member with no age time restriction and no pending extension leaves the
        ' state, through MemberOK and ChooseCourse. Every other outcome sends a NotifyAction name
        ' to the window and stays here. Invalid results are split into ERR_Used, ERR_Expired and
        ' all remaining codes.
        If e.IsValid Then
            ' メンバーが有効の場合
            Dim mi As PMHost.MemberInfo = Dataman.MemberInfo
            ' 年齢に応じた利用時間の制限があればチェックする
            If CheckinConfig.CheckTimeRestriction(mi.Age) Then
                ' 入場制限に合致するので進ませない
                WinCon.NotifyAction("MemberNGTime")
            ElseIf mi.NeedsExtension Then
                ' メンバーシップの延長が必要
                WinCon.NotifyAction("MemberNeedsExtension")
            Else
                ' メンバー有確認し問題なければ
                ' ウィンドウを閉じコース選択へ移行
                WinCon.NotifyAction("MemberOK")
                ' The window is sent MemberOK before the transition, so it reacts to the result
                ' before LeaveState hides it.
                TransitState(ControlState.ChooseCourse, Nothing)
            End If
        Else
            ' メンバーが無効の場合
            If e.Result = PMHost.ResultCode.ERR_Used Then
                ' 使用済み
                WinCon.NotifyAction("MemberUsed")
            ElseIf e.Result = PMHost.ResultCode.ERR_Expired Then
                ' 期限切れ
                WinCon.NotifyAction("MemberExpired")
            Else
                ' その他の無効なメンバーコード
                ' 入力訂正を促す
                WinCon.NotifyAction("MemberNG")
            End If
        End If
    End Sub

    ''' <summary>
    ''' 通信エラーが発生した場合の動作を定義します。
    ''' </summary>
    ''' <param name="sender">DataManagerオブジェクト</param>
    ''' <param name="e">DataManager.CommunicationErrorEventArgsオブジェクト</param>
    Private Sub Dataman_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        ' とりあえずメンバーコード入力状態にいるときの通信エラーは無視する
        ' 入力訂正を促す
        WinCon.NotifyAction("Error")
    End Sub

    ''' <summary>
    ''' メンバーコード入力状態の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">メンバーコード入力状態になってからの経過時間</param>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)
        ' Same delta countdown as the other input states; it is reached only while MemberWindow is
        ' shown or before a forwarding transition takes effect.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        _CancelCount -= delta
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Return
        End If
    End Sub
End Class
#End Region

#Region "Input Number Of Guest State"
''' <summary>
''' Guest count entry. It shows NumberOfGuestWindow when CheckinConfig.InputNumOfGuest is on.
''' Otherwise it passes a back move to InputMemberNet and a forward move to ChooseRoom.
''' </summary>
Public Class InputNumberOfGuestState
    Inherits StateBase

    ''' <summary>
    ''' ゲストの数入力状態のアイドルタイマーのリミット
    ''' </summary>
    Dim _CancelTimeout As TimeSpan

    ''' <summary>
    ''' アイドルタイマーの最後の加算値を保持
    ''' </summary>
    Dim _LastTick As TimeSpan

    ''' <summary>
    ''' アイドルタイマーのカウンタ
    ''' </summary>
    Dim _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.InputNumberOfGuest)
    End Sub

    ''' <summary>
    ''' ゲストの数を入力状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">ControlState.InputMemberNet状態から遷移してきた場合はFalseが設定されます。</param>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        If CheckinConfig.InputNumOfGuest Then
            ' ゲストの数入力画面
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
            WinCon.ShowWindow(GetType(NumberOfGuestWindow))
        Else
            ' 番号選択後の動作
            If stateobj Then
                ' 前の設定項目に戻る
                TransitState(ControlState.InputMemberNet, True)
            Else
                ' 部屋選択
                ' ゲストの数が入力できなければ1を設定
                Dataman.CheckinInfo.NumberOfGuestType1 = 1
                ' With the window off, a forward move sets NumberOfGuestType1 to 1 before room
                ' selection, so the count is never left unset on this path.
                TransitState(ControlState.ChooseRoom, Nothing)
            End If
        End If

        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan
        _CancelCount = _CancelTimeout

    End Sub

    ''' <summary>
    ''' ゲストの数入力状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        ' Repeats the InputNumOfGuest test so that only a shown window is hidden and only an added
        ' handler is removed.
        If CheckinConfig.InputNumOfGuest Then
            WinCon.HideWindow(GetType(NumberOfGuestWindow), False)
            RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        End If
    End Sub

    ''' <summary>
    ''' ゲストの数入力状態中にボタンがクリックされたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">WindowControllerオブジェクト</param>
    ''' <param name="e">WindowController.ButtonClickedEventArgsオブジェクト</param>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "NumberOfGuestWindow" Then
            ' キャンセル時間を再度設定
            _CancelCount = _CancelTimeout
            ' Cancel passes True so that InputMemberNet treats the move as going back. Next goes
            ' to ChooseRoom with Nothing, which is a forward move there.
            If e.ButtonName = "Cancel" Then
                ' ゲストの数を入力する前の状態へ移行
                TransitState(ControlState.InputMemberNet, True)
            ElseIf e.ButtonName = "Next" Then
                ' 部屋選択へ移行
                TransitState(ControlState.ChooseRoom, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' ゲストの数入力状態の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">ゲストの数入力状態になってからの経過時間</param>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)
        ' Same idle countdown; each click on NumberOfGuestWindow restores the full limit.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        _CancelCount -= delta
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Return
        End If
    End Sub
End Class
#End Region

#Region "Input Time State"
''' <summary>
''' Time entry. Whether TimeWindow is shown depends on the selected course, not on CheckinConfig.
''' With no window, a forward move fills TimeInHhmm from Dataman.GetLimitTime and goes to
''' InputOptions.
''' </summary>
Public Class InputTimeState
    Inherits StateBase

    ''' <summary>
    ''' 残り時間入力状態のアイドルタイマーのリミット
    ''' </summary>
    Dim _CancelTimeout As TimeSpan

    ''' <summary>
    ''' アイドルタイマーの最後の加算値を保持
    ''' </summary>
    Dim _LastTick As TimeSpan

    ''' <summary>
    ''' アイドルタイマーのカウンタ
    ''' </summary>
    Dim _CancelCount As TimeSpan

    ''' <summary>
    ''' 時刻入力時ならTrue
    ''' </summary>
    Dim _Input As Boolean

    Public Sub New()
        MyBase.New(ControlState.InputTime)
    End Sub

    ''' <summary>
    ''' 残り時間入力状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">使用予定時間入力状態から遷移してきた場合はFalseが設定されます。</param>
    Public Overrides Sub EnterState(ByVal stateobj As Object)

        ' 選択したコースをチェック
        _Input = Dataman.SelectedCourse IsNot Nothing AndAlso Dataman.SelectedCourse.InputTime

        ' _Input is decided once at entry and reused by LeaveState, so hiding and handler removal
        ' match what was set up even if SelectedCourse changes in between. If no course was
        ' chosen, _Input is False.
        If _Input Then
            ' 時刻を入力する場合表示
            WinCon.ShowWindow(GetType(TimeWindow))
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        Else
            If stateobj Then
                ' コース選択状態に戻る
                TransitState(ControlState.ChooseCourse, True)
            Else
                ' 時刻を入力せずに自動設定し、オプション入力へ移行する
                Dataman.CheckinInfo.TimeInHhmm = Dataman.GetLimitTime()
                ' On the no-window path the time is set automatically before InputOptions, so a
                ' time value is in place on either path.
                TransitState(ControlState.InputOptions, Nothing)
            End If
        End If

        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan
        _CancelCount = _CancelTimeout

    End Sub

    ''' <summary>
    ''' 残り時間入力状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        If _Input Then
            WinCon.HideWindow(GetType(TimeWindow), False)
            RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        End If
    End Sub

    ''' <summary>
    ''' 残り時間入力状態でボタンがクリックされたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">WindowControllerオブジェクト</param>
    ''' <param name="e">WindowController.ButtonClickedEventArgsオブジェクト</param>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "TimeWindow" Then
            ' キャンセル時間を再度設定
            _CancelCount = _CancelTimeout
            ' Cancel passes Nothing rather than True to ChooseCourse. ChooseCourseState clears
            ' SelectedCourse on entry, so the course has to be chosen again before the time window
            ' can reappear.
            If e.ButtonName = "Cancel" Then
                ' コース選択へ戻る
                TransitState(ControlState.ChooseCourse, Nothing)
            ElseIf e.ButtonName = "Next" Then
                ' オプションへ
                TransitState(ControlState.InputOptions, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 残り時間入力状態の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">残り時間入力状態になってからの経過時間</param>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)
        ' Same delta countdown as the other input states; the tick that reaches zero aborts
        ' through CheckinAborting.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        _CancelCount -= delta
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Return
        End If
    End Sub
End Class
#End Region

#Region "Use Coupon State"
''' <summary>
''' Coupon entry, the last input step before completion. It shows CouponWindow when
''' CheckinConfig.InputCoupon is on and otherwise goes straight to CheckinCompleting. stateobj is
''' never read, so unlike other states a back move arriving here is not passed further back.
''' </summary>
Public Class UseCouponState
    Inherits StateBase

    ''' <summary>
    ''' クーポン使用状態のアイドルタイマーのリミット
    ''' </summary>
    Dim _CancelTimeout As TimeSpan

    ''' <summary>
    ''' アイドルタイマーの最後の加算値を保持
    ''' </summary>
    Dim _LastTick As TimeSpan

    ''' <summary>
    ''' アイドルタイマーのカウンタ
    ''' </summary>
    Dim _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.UseCoupon)
    End Sub

    ''' <summary>
    ''' クーポンを使用する状態に遷移します。
    ''' </summary>
    ''' <param name="stateobj">未使用</param>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        ' With coupons off, the flow moves forward to CheckinCompleting no matter how this state
        ' was reached.
        If CheckinConfig.InputCoupon Then
            ' クーポン使用画面
            WinCon.ShowWindow(GetType(CouponWindow))
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        Else
            ' チェックイン終了処理状態へ移行
            TransitState(ControlState.CheckinCompleting, Nothing)
        End If

        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan
        _CancelCount = _CancelTimeout

    End Sub
    ''' <summary>
    ''' クーポン使用状態を終了します。
    ''' </summary>
    Public Overrides Sub LeaveState()
        ' Repeats the InputCoupon test, so it relies on the setting keeping its entry value.
        If CheckinConfig.InputCoupon Then
            WinCon.HideWindow(GetType(CouponWindow), False)
            RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        End If
    End Sub

    ''' <summary>
    ''' クーポン使用状態でボタンがクリックされたときの動作を定義します。
    ''' </summary>
    ''' <param name="sender">WindowControllerオブジェクト</param>
    ''' <param name="e">WindowController.ButtonClickedEventArgsオブジェクト</param>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "CouponWindow" Then
            ' キャンセル時間を再度設定
            _CancelCount = _CancelTimeout
            ' Cancel goes back to InputOptions with the back flag. Next starts the finishing
            ' sequence in CheckinCompletingState.
            If e.ButtonName = "Cancel" Then
                ' オプション選択へ移行
                TransitState(ControlState.InputOptions, True)
            ElseIf e.ButtonName = "Next" Then
                ' チェックイン終了処理状態へ移行
                TransitState(ControlState.CheckinCompleting, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' クーポン使用状態の定期処理を定義します。
    ''' </summary>
    ''' <param name="elapsed">クーポン使用状態になってからの経過時間</param>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)
        ' Same delta countdown. An abort here leads to CheckinAborting, not CheckinCompleting, so
        ' an idle user at the coupon screen does not complete the check-in.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed
        _CancelCount -= delta
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Return
        End If
    End Sub
End Class
#End Region
