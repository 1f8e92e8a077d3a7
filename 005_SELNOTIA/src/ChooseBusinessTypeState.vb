''' <summary>
''' Lets the user pick a business type when the setting allows it and more than one type exists;
''' otherwise it moves straight on. On entry it reloads the room, coupon, check-in, course and type
''' data, shows the window and starts an idle countdown. Clicks from that window reset the countdown
''' and move to Init or InputMemberNet. TimerTick subtracts the time since the previous tick and
''' moves to CheckinAborting once the countdown runs out.
''' </summary>
Public Class ChooseBusinessTypeState
    Inherits StateBase

    ''' <summary>キャンセルまでの制限時間</summary>
    Private _CancelTimeout As TimeSpan
    ''' <summary>経過時間</summary>
    Private _LastTick As TimeSpan
    ''' <summary>キャンセルカウント</summary>
    Private _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.ChooseBusinessType)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)

        ' コンフィグに設定してあり、区分が2つ以上ならば画面遷移する
        If My.Settings.SelectBusinessType AndAlso CheckinConfigEx.GetTypeNumAll().Length > 1 Then
            '区分ごとの設定や料金一覧を読み込み
            Try
                ' If one reload throws, the reloads after it in this list are skipped and the
                ' failure is only logged, so the window still opens.
                RoomConfig.Reload()
                DiscountCoupon.Reload()
                CheckinConfig.Reload()
                RoomCourse.Reload()
                RoomType.Reload()
            Catch ex As Exception
                Logger.WriteTrace("ERROR", "Settings reload failed: {0}", ex.ToString())
            End Try

            WinCon.ShowWindow(GetType(ChooseBusinessTypeWindow))
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        Else
            ' stateobj IsNot Nothing のとき「戻るボタン」を無効にする
            If CType(stateobj, Boolean) Then
                ' 商品選択状態へ遷移する
                TransitState(ControlState.Init, True)
            Else
                ' 業態選択していない場合、業態１にする
                If My.Settings.SelectBusinessType Then
                    ' 区分１
                    DataManager.GetInstance().CheckinInfo.CheckInType = 1
                    ' チェックイン業態情報の取得
                    CheckinConfigEx.SetConfig(1)
                End If

                ' 会員入力状態へ遷移する
                TransitState(ControlState.InputMemberNet, Nothing)
            End If
        End If

        ' 値の初期化
        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        ' Assigning Nothing to a TimeSpan sets it to zero, so the first TimerTick measures from an
        ' elapsed value of zero.
        _LastTick = Nothing
        _CancelCount = _CancelTimeout
    End Sub

    Public Overrides Sub LeaveState()

        ' 業態選択ダイアログクローズ
        If My.Settings.SelectBusinessType Then
            WinCon.HideWindow(GetType(ChooseBusinessTypeWindow), False)
            RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        End If

    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)

        ' Only clicks from ChooseBusinessTypeWindow reset the countdown.
        If e.WindowName = "ChooseBusinessTypeWindow" Then

            ' 最終操作からTimeOut時間を元に戻す
            _CancelCount = _CancelTimeout

            If e.ButtonName = "Cancel" Then
                ' キャンセル
                TransitState(ControlState.Init, Nothing)
            ElseIf e.ButtonName = "Next" Then
                ' 会員入力状態へ遷移する
                TransitState(ControlState.InputMemberNet, Nothing)
            End If
        End If

    End Sub

    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)

        ' 経過時間を算出
        Dim throughput As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed

        ' キャンセルカウントチェック
        _CancelCount -= throughput
        ' Example: with a 60 second timeout and ticks 1 second apart, the count reaches zero on
        ' the 60th tick. A click from the window in between sets it back to 60.
        If (_CancelCount.Ticks <= 0) Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
            Exit Sub
        End If

    End Sub

End Class
