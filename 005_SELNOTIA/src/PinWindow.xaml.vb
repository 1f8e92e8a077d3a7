' A modal keypad dialog for entering a PIN of up to six digits. ShowPinInput builds the window,
' sets its message and blocks on ShowDialog. Digit buttons append to a private buffer and show one
' dot per digit, and the finish or cancel button decides whether the buffer or Nothing is
' returned.
Imports System.Windows
Imports System.Windows.Controls

Public Class PinWindow

    Private _Value As String = ""

    Public Shared Function ShowPinInput(message As String) As String
        Dim win As New PinWindow
        win.Message.Content = message
        ' ShowDialog returns a nullable Boolean; closing the window any way but the finish button
        ' yields False or Nothing, which makes the call return Nothing. Finishing with no digits
        ' returns an empty string.
        If win.ShowDialog Then
            Return win._Value.ToString
        Else
            Return Nothing
        End If
    End Function

    Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num7Button.Click, Num8Button.Click, Num9Button.Click, Num4Button.Click, Num5Button.Click, Num6Button.Click, Num1Button.Click, Num2Button.Click, Num3Button.Click, Num0Button.Click
        ' Digits after the sixth are ignored.
        If _Value = "" OrElse _Value.Length < 6 Then
            ' The digit appended is the text content of the pressed button.
            Dim strNum As String = CStr(CType(sender, Button).Content)
            _Value &= strNum
            PinValue.Content = New String("●"c, _Value.Length)
        End If
    End Sub

    Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
        DialogResult = False
        Close()
    End Sub

    Private Sub NumFinishButton_Click(sender As Object, e As RoutedEventArgs) Handles NumFinishButton.Click
        DialogResult = True
        Close()
    End Sub

End Class
