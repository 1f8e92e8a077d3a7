''' <summary>
''' Handles member identification at check-in. When member input is on and set to come first, it
''' shows the member window, setting one guest if guest count is not entered. It then reacts to that
''' window's buttons and to the data manager's verification result and communication error events.
''' Otherwise it forwards at once to ChooseBusinessType or InputNumberOfGuest. A verified member is
''' checked for time restriction and for extension before moving on. Clicks in the member window
''' reset an idle countdown of CINonOperationTimeout seconds, and TimerTick goes to CheckinAborting
''' when the countdown runs out.
''' </summary>
Public Class InputMemberStateNet
    Inherits StateBase

    ''' <summary>キャンセルまでの制限時間</summary>
    Private _CancelTimeout As TimeSpan
    ''' <summary>経過時間</summary>
    Private _LastTick As TimeSpan
    ''' <summary>キャンセルカウント</summary>
    Private _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.InputMemberNet)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)

        ' 会員入力ON、かつ、最初に会員入力する設定の場合は会員証読込み処理へ遷移する
        If CheckinConfig.InputMember AndAlso My.Settings.InputMemberAtFirst Then

            ' 人数入力なし
            If CheckinConfig.InputNumOfGuest = False Then
                ' 1人
                Dataman.CheckinInfo.NumberOfGuestType1 = 1
            End If

            ' メンバー入力ダイアログ起動
            WinCon.ShowWindow(GetType(MemberWindow))
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
            AddHandler Dataman.MemberCheckResult, AddressOf Dataman_MemberCheckResult
            AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        Else
            ' stateobj IsNot Nothing のとき「戻るボタン」を無効にする
            If CType(stateobj, Boolean) Then
                ' 業態選択状態へ遷移する
                TransitState(ControlState.ChooseBusinessType, True)
            Else
                ' 客数入力状態へ遷移する
                TransitState(ControlState.InputNumberOfGuest, Nothing)
            End If
        End If

        ' 値の初期化
        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = Nothing
        _CancelCount = _CancelTimeout

    End Sub

    Public Overrides Sub LeaveState()

        ' メンバー入力ダイアログクローズ
        If CheckinConfig.InputMember AndAlso My.Settings.InputMemberAtFirst Then
            WinCon.HideWindow(GetType(MemberWindow), False)
            RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
            RemoveHandler Dataman.MemberCheckResult, AddressOf Dataman_MemberCheckResult
            RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        End If

    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)

        ' MemberWindowからの返信のとき
        If e.WindowName = "MemberWindow" Then

            ' 最終操作からTimeOut時間を元に戻す
            _CancelCount = _CancelTimeout

            If e.ButtonName = "Cancel" Then
                ' 業態選択状態へ遷移する
                TransitState(ControlState.ChooseBusinessType, True)
            ElseIf e.ButtonName = "Member" Then
                ' 更新チェックボックス
                Dataman.CheckinInfo.ExtendMembership = False
                ' データマネージャーにメンバー問い合わせ
                Dataman.VerifyMember()
            ElseIf e.ButtonName = "Next" Then
                ' 会員コードなし、かつ、ゲスト名指し入力がONならば、ゲスト名指し状態へ遷移する
                If Dataman.CheckinInfo.MemberCode = "" AndAlso CheckinConfig.InputGuestName Then
                    ' ゲスト名指し入力状態へ遷移する
                    TransitState(ControlState.InputGuestName, Nothing)
                Else
                    ' 未入力の場合はブランクにする
                    Dataman.CheckinInfo.GuestName = ""
                    ' 客数入力状態へ遷移する
                    TransitState(ControlState.InputNumberOfGuest, Nothing)
                End If
            ElseIf e.ButtonName = "Yes" Then
                ' 延長
                Dataman.CheckinInfo.ExtendMembership = True
                ' コース選択状態へ遷移する
                TransitState(ControlState.ChooseCourse, Nothing)
            ElseIf e.ButtonName = "No" Then
                ' 商品選択状態へ遷移する
                TransitState(ControlState.Init, Nothing)
            End If

        End If

    End Sub

    Private Sub Dataman_MemberCheckResult(ByVal sender As Object, ByVal e As DataManager.MemberCheckResultEventArgs)

        ' A valid member passes two checks in order: the age-based time restriction first, then
        ' the need for extension. Only when both pass does the flow continue to guest count;
        ' otherwise the window is notified and the state waits here for a button such as Yes or
        ' No.
        If e.IsValid Then
            ' 時間制限チェック
            Dim info As SELNOTIA.PMHost.MemberInfo = Dataman.MemberInfo
            If CheckinConfig.CheckTimeRestriction(info.Age) Then
                WinCon.NotifyAction("MemberNGTime")
            ElseIf info.NeedsExtension Then
                WinCon.NotifyAction("MemberNeedsExtension")
            Else
                WinCon.NotifyAction("MemberOK")
                ' 客数入力状態へ遷移する
                TransitState(ControlState.InputNumberOfGuest, Nothing)
            End If
        Else
            ' 無効
            If e.Result = PMHost.ResultCode.ERR_Used Then
                '使用中
                WinCon.NotifyAction("MemberUsed")
            ElseIf e.Result = PMHost.ResultCode.ERR_Expired Then
                ' 期間外
                WinCon.NotifyAction("MemberExpired")
            Else
                ' NG
                WinCon.NotifyAction("MemberNG")
            End If
        End If

    End Sub

    Private Sub Dataman_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        WinCon.NotifyAction("Error")
    End Sub

    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)

        ' 経過時間を算出
        Dim throughput As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed

        ' キャンセルカウントチェック
        _CancelCount -= throughput
        If (_CancelCount.Ticks <= 0) Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Exit Sub
        End If

    End Sub

End Class
