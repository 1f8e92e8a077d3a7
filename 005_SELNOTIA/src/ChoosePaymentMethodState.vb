''' <summary>
''' Shows the payment-method window and routes its buttons to the next state: cancel goes to
''' Aborted, credit to CreditInsertCard and read-value to ChooseReadValue. An idle countdown from
''' NonOperationTimeout is reset on every click. When TimerTick runs the countdown down to zero, the
''' state moves to Aborted.
''' </summary>
Public Class ChoosePaymentMethodState
    Inherits StateBase

    ''' <summary>経過時間</summary>
    Private _LastTick As TimeSpan
    ''' <summary>キャンセルカウント</summary>
    Private _CancelCount As TimeSpan

    Public Sub New()
        MyBase.New(ControlState.ChoosePaymentMethod)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        ' 「受付システム / 精算金計算」ダイアログ起動
        WinCon.ShowWindow(GetType(ChoosePaymentWindow))
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        ' 値の初期化
        _LastTick = Nothing
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

    End Sub

    Public Overrides Sub LeaveState()

        ' 「受付システム / 精算金計算」ダイアログクローズ
        WinCon.HideWindow(GetType(ChoosePaymentWindow), False)
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

    End Sub

    ''' <summary>
    ''' Unlike ChooseBusinessTypeState, every click resets the countdown here, whatever window it
    ''' came from. The setting is read again each time. ReadValue is the only choice that passes
    ''' True on, and unmatched button names leave the state unchanged.
    ''' </summary>
    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)

        ' 最終操作からTimeOut時間を元に戻す
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

        ' Back and ChangePaymentMethod both lead to PaymentSelect.
        If e.ButtonName = "Back" Then
            ' 戻る
            TransitState(ControlState.PaymentSelect, Nothing)
        ElseIf e.ButtonName = "PaymentCancel" Then
            ' キャンセル
            TransitState(ControlState.Aborted, Nothing)
        ElseIf e.ButtonName = "TypeSelect" Then
            ' クレジット
            TransitState(ControlState.CreditInsertCard, Nothing)
        ElseIf e.ButtonName = "ReadValue" Then
            ' 受付システムに問い合わせ
            TransitState(ControlState.ChooseReadValue, True)
        ElseIf e.ButtonName = "ChangePaymentMethod" Then
            TransitState(ControlState.PaymentSelect, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Idle time here leads to Aborted, unlike the check-in states, which go to CheckinAborting.
    ''' </summary>
    Public Overrides Sub TimerTick(ByVal elapsed As TimeSpan)

        ' 経過時間を算出
        Dim throughput As TimeSpan = elapsed - _LastTick
        ' _LastTick starts at zero from EnterState, so the first tick subtracts the whole elapsed
        ' value. Later ticks subtract only the gap since the previous one.
        _LastTick = elapsed

        ' キャンセルカウントチェック
        _CancelCount -= throughput
        If (_CancelCount.Ticks <= 0) Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.Aborted, Nothing)
            Exit Sub
        End If

    End Sub

End Class
