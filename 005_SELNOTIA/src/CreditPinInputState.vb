''' <summary>
''' PIN入力状態
''' </summary>
Public Class CreditPinInputState
    Inherits StateBase

    ''' <summary>
    ''' True once the PIN pad has been disabled during this visit, so LeaveState does not disable it
    ''' a second time.
    ''' </summary>
    Private _Disabled As Boolean

    Public Sub New()
        MyBase.New(ControlState.CreditInputPIN)
    End Sub

    ''' <summary>
    ''' Wires the device and button events, tells the screen to show PIN entry and enables the pad;
    ''' _Disabled is reset on each entry.
    ''' </summary>
    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler CAT.PinPadInput, AddressOf CAT_PinPadInput
        AddHandler CAT.PinPadInputFinished, AddressOf CAT_PinPadInputFinished
        AddHandler CAT.ExecutionError, AddressOf CAT_Error
        AddHandler CAT.PinPadDisabled, AddressOf CAT_PinPadDisabled
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        WinCon.NotifyAction("InputPIN")
        CAT.EnablePinPad()
        _Disabled = False

        If stateobj IsNot Nothing Then
            Dim TYPEFLG As Integer = CInt(stateobj)
        End If
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler CAT.PinPadInput, AddressOf CAT_PinPadInput
        RemoveHandler CAT.PinPadInputFinished, AddressOf CAT_PinPadInputFinished
        RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
        RemoveHandler CAT.PinPadDisabled, AddressOf CAT_PinPadDisabled
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        If Not _Disabled Then
            CAT.DisablePinPad()
        End If
    End Sub

    Private Sub CAT_PinPadInput(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Also called for the Finish button, so pressing Finish behaves as if the pad had reported the
    ''' end of input.
    ''' </summary>
    Private Sub CAT_PinPadInputFinished(ByVal sender As Object, ByVal e As EventArgs)
        _Disabled = True
        CAT.DisablePinPad()
    End Sub

    ''' <summary>
    ''' Every device error in this state ejects the card with its code; there is no fatal check
    ''' here, unlike the other credit states.
    ''' </summary>
    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        TransitState(ControlState.CreditEjectForError, e.Code)
    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)
        Select Case e.ButtonName
            Case "Cancel"
                ' The cancelling state receives 1 when no sale has been sent yet and 2 when one
                ' has, so it can tell the two cases apart.
                If Not CAT.SalesSent Then
                    TransitState(ControlState.CreditCancelling, 1)
                Else
                    TransitState(ControlState.CreditCancelling, 2)
                End If
            Case "Finish"
                Call CAT_PinPadInputFinished(Me, EventArgs.Empty)
        End Select
        ' Checked outside the Select, so button D sends the sale without waiting for the pad to
        ' report that it is disabled.
        If e.ButtonName = "D" Then
            TransitState(ControlState.CreditSending)
        End If

    End Sub

    Private Sub CAT_PinPadDisabled(sender As Object, e As EventArgs)
        TransitState(ControlState.CreditSending)
    End Sub
End Class
