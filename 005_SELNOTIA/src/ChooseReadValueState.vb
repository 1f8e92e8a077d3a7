''' <summary>
''' Shows the balance check window and waits for a button. Back returns to payment method choice,
''' PaymentCancel aborts and TypeSelect goes to ReadValue. Any click resets an idle countdown of
''' NonOperationTimeout seconds, and TimerTick subtracts the time since its previous call, aborting
''' once the countdown reaches zero.
''' </summary>
Public Class ChooseReadValueState
    Inherits StateBase

    ''' <summary>経過時間</summary>
    Private _LastTick As TimeSpan
    ''' <summary>キャンセルカウント</summary>
    Private _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.ChooseReadValue)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)

        ' 「受付システム / 残高確認」ダイアログ起動
        WinCon.ShowWindow(GetType(ChooseReadValueWindow), New String(,) {{"CheckBalanceMode", "True"}})
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        ' 値の初期化
        _LastTick = Nothing
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

    End Sub

    Public Overrides Sub LeaveState()

        ' 「受付システム / 残高確認」ダイアログクローズ
        WinCon.HideWindow(GetType(ChooseReadValueWindow), False)
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)

        ' 最終操作からTimeOut時間を元に戻す
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

        If e.ButtonName = "Back" Then
            ' 戻る
            TransitState(ControlState.ChoosePaymentMethod, Nothing)
        ElseIf e.ButtonName = "PaymentCancel" Then
            ' キャンセル
            TransitState(ControlState.Aborted, Nothing)
        ElseIf e.ButtonName = "TypeSelect" Then
            ' 読取確認
            TransitState(ControlState.ReadValue, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' elapsed is treated as a running total, and only the difference from the previous tick is
    ''' subtracted. Example: with a 60-second timeout and ticks at 1, 2 and 3 seconds, the count
    ''' falls to 59, 58 and 57, and the state aborts at the first tick that brings it to 0 or below.
    ''' </summary>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)

        ' 経過時間を算出
        Dim throughput As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed

        ' キャンセルカウントチェック
        _CancelCount -= throughput
        ' Testing Ticks <= 0 also catches overshoot, such as 0.5 seconds left minus a 1-second
        ' step.
        If (_CancelCount.Ticks <= 0) Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.Aborted, Nothing)
            Exit Sub
        End If

    End Sub

End Class
