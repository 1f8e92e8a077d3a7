''' <summary>
''' Shows the signature-required window and moves to Completed when its Continue button is pressed.
''' On leaving, whatever the transition, it hides the window, drops the button handler and prints
''' the credit receipt for the current transaction through WinCon.Invoke.
''' </summary>
Public Class SignRequiredState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.SignRequired)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)

        WinCon.ShowSignRequiredWindow()
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

    End Sub

    Public Overrides Sub LeaveState()

        WinCon.HideSignRequiredWindow()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        WinCon.Invoke(Sub()
                          Printer.PrintCreditReceipt(Dataman.TransactionData.CreditTran)
                      End Sub)

    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)

        If e.WindowName = "SignRequiredWindow" Then
            If e.ButtonName = "Continue" Then
                TransitState(ControlState.Completed, Nothing)
            End If
        End If

    End Sub

End Class
