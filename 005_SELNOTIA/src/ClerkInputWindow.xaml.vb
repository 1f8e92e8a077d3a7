' Runs a keypad dialog that identifies a clerk by code and, when that clerk has a passcode, by
' PIN, then returns the clerk's ID, or 0 if nothing was accepted. Each Mode bundles a prompt, a
' length limit, a masking flag and the handlers for the Finish and Cancel buttons. CodeFinish
' either accepts the clerk, rejects an expired passcode, or switches to PIN mode. _Value collects
' digits across clicks, and _Clerk carries the found clerk into PinFinish.
Imports System.Windows
Imports System.Windows.Controls

Public Class ClerkInputWindow
    Private _CurrentMode As Mode, _Clerk As Clerk, _Value As String = ""

    ''' <summary>
    ''' Up to 8 digits, so Integer.Parse in CodeFinish cannot overflow, since 99999999 is below
    ''' Integer.MaxValue.
    ''' </summary>
    Private Shared ReadOnly IDMode As Mode = New Mode With {
        .Message = "担当者CDを入力してください",
        .MaxLength = 8,
        .Mask = False,
        .FinishHandler = AddressOf CodeFinish,
        .CancelHandler = AddressOf CodeCancel
    }
    ''' <summary>
    ''' The PIN is compared as a string, so leading zeros count.
    ''' </summary>
    Private Shared ReadOnly PinMode As Mode = New Mode With {
        .Message = "暗証番号を入力してください",
        .MaxLength = 10,
        .Mask = True,
        .FinishHandler = AddressOf PinFinish,
        .CancelHandler = AddressOf PinCancel
    }

    ' 担当者CD・パスワード入力
    Public Shared Function ShowInput() As Integer

        Dim cw As New ClerkInputWindow
        cw.SetMode(ClerkInputWindow.IDMode)

        ' Only True, which a finish handler sets, reaches _Clerk.ID; cancelling or closing the
        ' window returns 0.
        If cw.ShowDialog Then
            Return cw._Clerk.ID
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Clearing _Value here keeps the typed clerk code from carrying over into the PIN.
    ''' </summary>
    Private Sub SetMode(newmode As Mode)
        Message.Content = newmode.Message
        PinValue.Content = ""
        _Value = ""
        _CurrentMode = newmode
    End Sub

    Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num1Button.Click,
        Num2Button.Click, Num3Button.Click, Num4Button.Click, Num5Button.Click,
        Num6Button.Click, Num7Button.Click, Num8Button.Click, Num9Button.Click, Num0Button.Click

        ' Presses beyond MaxLength are ignored; for example, a ninth digit in code mode adds
        ' nothing.
        If _Value = "" OrElse _Value.Length < _CurrentMode.MaxLength Then
            Dim v As String = CStr(CType(sender, Button).Content)
            _Value &= v
            If _CurrentMode.Mask Then
                PinValue.Content = New String("●"c, _Value.Length)
            Else
                PinValue.Content = _Value
            End If
        End If

    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        _Value = ""
        PinValue.Content = ""
    End Sub

    Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
        _CurrentMode.CancelHandler?.Invoke(Me)
    End Sub

    Private Sub NumFinishButton_Click(sender As Object, e As RoutedEventArgs) Handles NumFinishButton.Click
        _CurrentMode.FinishHandler?.Invoke(Me)
    End Sub

    Private Shared Sub CodeFinish(cw As ClerkInputWindow)
        ' An empty entry closes the dialog as cancelled before Integer.Parse, which would throw on
        ' "".
        If cw._Value = "" Then
            cw.DialogResult = False
            cw.Close()
            Exit Sub
        End If
        Dim clerk_id As Integer = Integer.Parse(cw._Value)
        cw._Clerk = Clerk.FindCode(clerk_id)
        ' For an unknown code the dialog stays in code mode, and the typed digits are not cleared.
        If cw._Clerk Is Nothing Then
            DataManager.GetInstance.CheckClerkUpdate()
            MessageWindow.ShowMessage("担当者が登録されていません")
            Clerk.Reload()
        Else
            If cw._Clerk.Passcode = "" Then
                cw.DialogResult = True
                cw.Close()
            ElseIf cw._Clerk.Expiry <> #00:00:00# AndAlso cw._Clerk.Expiry < Date.Today Then
                DataManager.GetInstance.CheckClerkUpdate()
                MessageWindow.ShowMessage("暗証番号の有効期限が切れています")
                Clerk.Reload()
                cw.DialogResult = False
                cw.Close()
            Else
                cw.SetMode(ClerkInputWindow.PinMode)
            End If
        End If
    End Sub
    Private Shared Sub CodeCancel(cw As ClerkInputWindow)
        cw.DialogResult = False
        cw.Close()
    End Sub

    Private Shared Sub PinFinish(cw As ClerkInputWindow)
        If cw._Clerk.Passcode = cw._Value Then
            cw.DialogResult = True
            cw.Close()
        Else
            ' A wrong PIN clears the entry but stays in PIN mode, with no limit on attempts.
            DataManager.GetInstance.CheckClerkUpdate()
            MessageWindow.ShowMessage("暗証番号が違います")
            Clerk.Reload()
            cw._Value = ""
            cw.PinValue.Content = ""
        End If
    End Sub
    Private Shared Sub PinCancel(cw As ClerkInputWindow)
        cw.DialogResult = False
        cw.Close()
    End Sub

    Private Structure Mode
        Public Message As String, Mask As Boolean, MaxLength As Integer, CancelHandler As Action(Of ClerkInputWindow), FinishHandler As Action(Of ClerkInputWindow)
    End Structure
End Class
