''' <summary>
''' Confirms an early checkout before checking goes ahead. The check window is shown, and if the
''' summary room is flagged EarlyCheckout, the "Early" prompt waits for Continue (to Checking) or
''' Cancel (to Aborted) from CheckWindow. Otherwise the state goes straight on to Checking. The
''' window and button handler are removed on leave.
''' </summary>
Public Class EarlyNoticeState : Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.EarlyNotice)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        WinCon.ShowCheckWindow()
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        If Dataman.SummaryRoomInfo.EarlyCheckout Then
            WinCon.NotifyAction("Early")
        Else
            TransitState(ControlState.Checking)
        End If
    End Sub

    Public Overrides Sub LeaveState()
        WinCon.HideCheckWindow()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub

#Region "Event Handler"

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "CheckWindow" Then
            If (e.ButtonName = "Continue") Then
                TransitState(ControlState.Checking)
            ElseIf (e.ButtonName = "Cancel") Then
                TransitState(ControlState.Aborted)
            End If
        End If
    End Sub

#End Region

End Class
