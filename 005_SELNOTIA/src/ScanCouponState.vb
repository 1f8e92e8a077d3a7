''' <summary>
''' Runs the coupon scanning screen: entry clears discount and coupon data, sets ProcType to 4,
''' plays a prompt and subscribes to button and data events, which LeaveState removes. CheckCode or
''' OK sends the data through UpdateCardInfo and locks input and the idle timer until a reply
''' arrives. A room info reply either confirms in the window or moves to payment selection. Coupon
''' rejections with codes 31 to 37 are shown in the window, while other errors go to the error
''' state. Skipping the coupon also leads to payment selection, and the idle countdown aborts.
''' </summary>
Public Class ScanCouponState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.ScanCoupon)
    End Sub
    Private _LastTick As TimeSpan
    Private _CancelCount As TimeSpan
    Private _DisableTimeout As Boolean = False

    Private _Enable As Boolean = True
    ''' <summary>
    ''' Set True for a zero bill, so the window stays while PaymentSelect goes directly to sending;
    ''' Back to member scanning also sets it.
    ''' </summary>
    Private _NotHide As Boolean = False


    Public Overrides Sub EnterState(stateobj As Object)

        _NotHide = False
        WinCon.ShowWindow(GetType(ScanCouponWindow))
        Dataman.DiscountCode = 0
        Dataman.CouponData = ""

        Dataman.CouponID = ""
        Dataman.ProcType = 4

        Util.PlayMedia(Util.WavPath + "scan_coupon_qr.wav")
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated

        AddHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError
        _LastTick = Nothing
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

    End Sub

    Public Overrides Sub LeaveState()
        If _NotHide = False Then
            WinCon.HideWindow(GetType(ScanCouponWindow), False)
        End If
        ' Scanned coupon data is cleared on every exit, whichever state comes next.
        Dataman.CouponData = ""

        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler Dataman.RoomInfoUpdated, AddressOf DataMan_RoomInfoUpdated

        RemoveHandler Dataman.CommunicationError, AddressOf DataMan_CommunicationError
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "ScanCouponWindow" Then
            _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
            If _Enable Then

                Select Case e.ButtonName
                    Case "DontUseCoupon"
                        If Dataman.SummaryRoomInfo.BilledAmount = 0 Then
                            _NotHide = True
                        Else
                            _NotHide = False
                        End If
                        TransitState(ControlState.PaymentSelect, Nothing)
                    Case "Back"
                        ' For members, Back does nothing and the screen stays; only non-members
                        ' return to member scanning.
                        If Dataman.IsMember Then

                        Else
                            _NotHide = True
                            TransitState(ControlState.ScanMember, Nothing)
                        End If
                    Case "CheckCode", "OK"
                        _Enable = False
                        _DisableTimeout = True
                        ' The reply comes back through RoomInfoUpdated or CommunicationError, and
                        ' each of these re-enables input and the timeout.
                        Dataman.UpdateCardInfo()

                    Case "PaymentCancel"
                        TransitState(ControlState.Aborted, Nothing)
                End Select
            Else
                Logger.WriteTrace("ScanCouponState", "ButtonClick Disable")
            End If
        End If
    End Sub


    Private Sub DataMan_RoomInfoUpdated(sender As Object, e As EventArgs)


        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        _DisableTimeout = False
        _Enable = True
        ' While ProcType is 4, the reply only refreshes the details: the coupon data is dropped
        ' and the window asks for confirmation.
        If Dataman.ProcType = 4 Then
            '明細取得のみの場合
            Dataman.CouponData = ""
            WinCon.NotifyAction("Confirm")
            Return
        End If
        If Dataman.SummaryRoomInfo.BilledAmount = 0 Then
            _NotHide = True
        Else
            _NotHide = False
        End If

        TransitState(ControlState.PaymentSelect, Nothing)

    End Sub
    Private Sub DataMan_CommunicationError(sender As Object, e As DataManager.CommunicationErrorEventArgs)
        ' Each rejection resets the coupon inputs and ProcType to 4, so the customer can scan
        ' again.
        Dataman.DiscountCode = 0
        Dataman.CouponData = ""
        Dataman.ProcType = 4
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        _DisableTimeout = False
        _Enable = True
        Select Case e.ErrorCode
            Case 31
                ' 非会員により、利用範囲が拡大する旨掲載
                WinCon.NotifyAction("NotMember")

            Case 32
                ' 会員であるが,非提携店での使用.
                WinCon.NotifyAction("NotParticipatingStores")
            Case 33
                ' 株主優待券等,　クーポンではなく別の入力フローを表示する旨掲載
                WinCon.NotifyAction("ShareholderBenefits")
            Case 34
                ' 利用回数制限
                WinCon.NotifyAction("UsageLimit")

            Case 35
                WinCon.NotifyAction("Invalid")
            Case 36
                WinCon.NotifyAction("NotRegister")
            Case 37
                WinCon.NotifyAction("CouponExpired")
            ' Codes outside 31 to 37 are mapped by ErrorCodeManager and end in the error state.
            Case Else
                TransitState(ControlState.[Error], ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
        End Select
    End Sub
    Public Overrides Sub TimerTick(elapsed As TimeSpan)

        Dim delta As TimeSpan = elapsed - _LastTick

        _LastTick = elapsed
        _CancelCount -= delta

        ' Idle time is not counted while a coupon check is pending.
        If Not _DisableTimeout AndAlso _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.Aborted, Nothing)
        End If
    End Sub
End Class
