''' <summary>
''' Returns the kiosk to idle. It disables keylock monitoring, cancels any room still marked locked
''' by an earlier inquiry and clears that flag, and clears the progress data. It then hides every
''' payment, credit, check-in and error window, notifies Init and refreshes the printer status. Each
''' visit to Init resets the whole screen flow this way, and LeaveState has nothing to undo.
''' </summary>
Public Class InitialState
	Inherits StateBase

	Public Sub New()
		MyBase.New(ControlState.Init)
	End Sub

	Public Overrides Sub EnterState(ByVal stateobj As Object)
		KeylockMonitor.Disable()

		If DataMan.RoomLocked Then
			'UnLockは行わない
			DataMan.Cancel()
			DataMan.RoomLocked = False
		End If
		Dataman.ClearProgressData()
		WinCon.HideProgressWindow()
		WinCon.HidePaymentWindow()
		WinCon.HideErrorWindow()
		WinCon.HideWindow(GetType(CreditcardWindow), True)
		WinCon.HideCompletedWindow()
		WinCon.HideRoomErrorWindow()
		WinCon.HideWindow(GetType(NumberOfGuestWindow), True)
		WinCon.HideWindow(GetType(RoomWindow), True)
		WinCon.HideWindow(GetType(MemberWindow), True)
		WinCon.HideWindow(GetType(CourseWindow), True)
		WinCon.HideWindow(GetType(TimeWindow), True)
        WinCon.HideWindow(GetType(CouponWindow), True)
        WinCon.HideWindow(GetType(PaymentSelectWindow), True)
        WinCon.HideWindow(GetType(CheckinCompletedWindow), True)
        WinCon.HideWindow(GetType(MobileInputWindow), True)
        WinCon.HideWindow(GetType(PaymentSelectWindow), True)
        WinCon.HideWindow(GetType(UsePointWindow), True)
        WinCon.HideWindow(GetType(ScanCouponWindow), True)
        WinCon.HideWindow(GetType(InputCardMemberWindow), True)
        WinCon.HideWindow(GetType(ScanMemberWindow), True)
        WinCon.HideWindow(GetType(ChoosePaymentWindow), True)
        WinCon.HideWindow(GetType(ChooseReadValueWindow), True)
        WinCon.HideWindow(GetType(CashPaymentAbortingWindow), True)
        WinCon.HideExchangeWindow()
		WinCon.NotifyAction("Init")
		Printer.UpdateStatus()
	End Sub

	Public Overrides Sub LeaveState()

	End Sub
End Class
