''' <summary>
''' Shows the check-in completed window and prints the receipt from the check-in result. It returns
''' to Init on the window's Back button or once CompletedWindowTimeout seconds have elapsed, and
''' goes to Error if printing fails.
''' </summary>
Public Class CheckinCompletedState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.CheckinCompleted)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)

        WinCon.ShowWindow(GetType(CheckinCompletedWindow))
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        ' The handler is attached before printing starts so that errors raised during the print
        ' reach this state.
        AddHandler Printer.PrintError, AddressOf Printer_PrintError
        Printer.PrintCheckinReceipt(Dataman.CheckinResult)

    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler Printer.PrintError, AddressOf Printer_PrintError
        WinCon.HideWindow(GetType(CheckinCompletedWindow), False)
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "CheckinCompletedWindow" AndAlso e.ButtonName = "Back" Then
            TransitState(ControlState.Init, Nothing)
        End If
    End Sub

    Private Sub Printer_PrintError(sender As Object, e As ReceiptPrinter.PrintErrorEventArgs)
        TransitState(ControlState.Error, New String() {e.ErrorCode, e.ErrorDescription})
    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        ' The setting is compared in seconds against the total elapsed time passed to TimerTick.
        If elapsed.TotalSeconds >= My.Settings.CompletedWindowTimeout Then
            TransitState(ControlState.Init, Nothing)
        End If
    End Sub

End Class
