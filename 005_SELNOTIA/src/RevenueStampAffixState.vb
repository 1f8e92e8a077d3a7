''' <summary>
''' Replaces the completed window with the revenue stamp window and, on Continue, moves to
''' Completed, passing 2 when the state object was True and 1 otherwise.
''' </summary>
Public Class RevenueStampAffixState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.RevenueStampAffix)
    End Sub


    ''' <summary>
    ''' Holds the 1 or 2 chosen on entry, forwarded unchanged to the Completed state.
    ''' </summary>
    Dim _ReceiptOrRyoshusho As Integer
    Public Overrides Sub EnterState(stateobj As Object)
        If CBool(stateobj) Then
            _ReceiptOrRyoshusho = 2
        Else
            _ReceiptOrRyoshusho = 1
        End If
        WinCon.HideCompletedWindow()

        WinCon.ShowRevenueStampAffixWindow()
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub
    Public Overrides Sub LeaveState()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "RevenueStampAffixWindow" Then
            If e.ButtonName = "Continue" Then
                TransitState(ControlState.Completed, _ReceiptOrRyoshusho)
            End If
        End If
    End Sub
End Class
