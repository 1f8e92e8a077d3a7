''' <summary>
''' Drives the add-guests step: while active it shows AddGuestsWindow and listens for button clicks,
''' room-info updates and communication errors from Dataman. EnterState adds three handlers and
''' LeaveState removes the same three, so none of them runs after the state is left. A room-info
''' update records whether cash can be used and tells the window to continue. Errors either notify
''' the window or move to InquiringError. Next moves to CashStarting and Cancel moves to Aborted.
''' </summary>
Public Class AddGuestsState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.AddGuests)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)

        WinCon.ShowWindow(GetType(AddGuestsWindow))
        ' Each AddHandler here is paired with a RemoveHandler in LeaveState. Without that pairing,
        ' entering this same instance again would attach a second copy, and each event would run
        ' its handler twice.
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler Dataman.RoomInfoUpdated, AddressOf Dataman_RoomInfoUpdated
        AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError

    End Sub

    Public Overrides Sub LeaveState()

        WinCon.HideWindow(GetType(AddGuestsWindow), False)
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler Dataman.RoomInfoUpdated, AddressOf Dataman_RoomInfoUpdated
        RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError

    End Sub

#Region " Event handlers "

    ''' <summary>
    ''' 部屋情報の取得が終了した際に呼び出されます.
    ''' </summary>
    ''' <param name="sender">イベント発生元</param>
    ''' <param name="e">イベント情報</param>
    Private Sub Dataman_RoomInfoUpdated(ByVal sender As Object, ByVal e As EventArgs)
        ' クレジット可能ならOK
        Dataman.CashAvailable = (Dataman.SummaryRoomInfo.BilledAmount > 0) AndAlso _
            (Not MoneyUnit.HasReachedStopLine(Nothing))
        ' 続行して支払い方法選択ダイアログを開く
        WinCon.NotifyAction("CardOK")
    End Sub

    ''' <summary>
    ''' Only expired data and wrong-date data leave this state, going to InquiringError. Every other
    ''' code just notifies the window and stays here.
    ''' </summary>
    Private Sub Dataman_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        ' The error codes are tested in order and only the first match acts. Both "nobody" and
        ' "nothing" room data give the same NoData notice.
        If e.ErrorCode = ErrorCode.RmsDataNobody OrElse e.ErrorCode = ErrorCode.RmsDataNothing Then
            ' Clientと一致する部屋がプロパティ未設定
            WinCon.NotifyAction("NoData")
        ElseIf e.ErrorCode = ErrorCode.RmsInputCodeMismatch Then
            ' 不一致
            WinCon.NotifyAction("CodeMismatch")
        ElseIf e.ErrorCode = ErrorCode.RmsOtaUsed Then
            ' OTA番号が使用済み
            WinCon.NotifyAction("UsedSerial")
        ElseIf e.ErrorCode = ErrorCode.RmsFrontUsed Then
            ' DB内部ロック
            WinCon.NotifyAction("LockedByAnother")
        ElseIf e.ErrorCode = ErrorCode.RmsDataExpired Then
            ' OTAチェックアウト済み
            TransitState(ControlState.InquiringError, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
        ElseIf e.ErrorCode = ErrorCode.RmsDataTooOld OrElse e.ErrorCode = ErrorCode.RmsDataTooSoon Then
            ' チェックイン日付になっていない　日付が違う
            TransitState(ControlState.InquiringError, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
        Else
            ' Any code not listed above is shown as a general communication error.
            WinCon.NotifyAction("CommError")
        End If
    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)

        ' Any button name other than Next or Cancel is ignored and the state stays active. On
        ' Next, the payment window is shown before the transition is requested.
        If e.ButtonName = "Next" Then
            ' 再度精算ウィンドウを表示
            WinCon.ShowPaymentWindow()
            TransitState(ControlState.CashStarting, Nothing)
        ElseIf e.ButtonName = "Cancel" Then
            TransitState(ControlState.Aborted, Nothing)
        End If

    End Sub

#End Region

End Class
