''' <summary>
''' 照会中状態
''' </summary>
Public Class InquiringState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.Inquiring)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        ' Coupon reload failures are ignored so that a reload error does not stop the inquiry.
        If My.Settings.UseDiscountButton = True Then
            Try
                DiscountCoupon.Reload()
            Catch ex As Exception


            End Try
        End If

        KeylockMonitor.OperationMode()
        ' Handlers are attached before UpdateCardInfo so that the update's events reach this
        ' state.
        AddHandler DataMan.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        AddHandler DataMan.CommunicationError, AddressOf DataMan_CommunicationError
        WinCon.ShowProgressWindow()

        Dataman.ClearProgressData()
        ' stateobj is the card code for this inquiry; member, discount, coupon and point data and
        ' the card screen's cancel from an earlier guest are reset.
        Dataman.CardCode = CStr(stateobj)
        Dataman.MemberCode = ""
        DataMan.DiscountCode = 0
        Dataman.CouponData = ""
        Dataman.CouponID = ""
        Dataman.UsePoint = False
        Dataman.UsePointInput = 0
        Dataman.ProcType = 0
        Dataman.IsMember = False
        Dataman.TopBack = False

        Dataman.UpdateCardInfo()


    End Sub

    Public Overrides Sub LeaveState()
        'UnLockは行わない
        WinCon.HideProgressWindow()
        RemoveHandler DataMan.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated
        RemoveHandler DataMan.CommunicationError, AddressOf DataMan_CommunicationError
    End Sub

    Private Sub DataMan_RoomInfoUpdated(ByVal sender As Object, ByVal e As EventArgs)
        ' Marking the room locked makes the Init state cancel it when the flow later returns
        ' there.
        DataMan.RoomLocked = True
        ' Cash is offered only for a positive bill while the money unit is not at its stop line;
        ' for example, a bill of 0 gives False.
        DataMan.CashAvailable = (Dataman.SummaryRoomInfo.BilledAmount > 0) AndAlso Not MoneyUnit.HasReachedStopLine(Nothing)

        '事前通知ウィンドウ表示設定を見てウィンドウの遷移先を決定

        If Not My.Settings.EnableZeroPayment AndAlso Dataman.SummaryRoomInfo.BilledAmount <= 0 Then
            TransitState(ControlState.InquiringError, "ZEROPAYMENT")

        ElseIf Not My.Settings.EnableCheckWindow Then
            If SystemType.IsSTANDALONE Then
                'スタンドアロンの場合は予約した座席を表示させる
                TransitState(ControlState.PaymentSelect)
            Else
                ' Without the check window and outside standalone mode, the order is: add guests
                ' if enabled, otherwise member scan for non-members, otherwise coupon scan when no
                ' coupon code is set, otherwise payment selection.
                If My.Settings.EnableAddGuest Then
                    TransitState(ControlState.AddGuests)
                Else
                    Dataman.IsMember = (Dataman.SummaryRoomInfo.NonMember = False)
                    If Dataman.SummaryRoomInfo.NonMember Then
                        TransitState(ControlState.ScanMember)
                    ElseIf Dataman.SummaryRoomInfo.CouponCode = 0 Then
                        TransitState(ControlState.ScanCoupon)
                    Else
                        'クーポンかすでに登録されている場合は、直接支払い方法選択画面に行く
                        TransitState(ControlState.PaymentSelect)
                    End If
                End If
            End If
        Else
            ' With the check window enabled, every non-error case goes to EarlyNotice first.
            TransitState(ControlState.EarlyNotice)
        End If

    End Sub

    Private Sub DataMan_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        ' Removal errors also mark the room locked so that Init cancels it; every communication
        ' error is mapped to an app error code and shown in InquiringError.
        If e.ErrorCode = SELNOTIA.Communicate.CommEx.Removal OrElse e.ErrorCode = Communicate.CommEx.RemovalReserve Then
            DataMan.RoomLocked = True
        End If

        TransitState(ControlState.InquiringError, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
    End Sub
End Class
