' Shows a modal dialog for choosing coin or bill and returns the choice as an integer; each button
' stores its code in Result and closes the window.
Imports System
Imports System.Windows

Public Class SelectUnitOpenWindow
  Public Shared Function ShowSelectUnitOpenWindow() As Integer
    Dim f As SelectUnitOpenWindow = New SelectUnitOpenWindow
    Call f.ShowDialog()
    ' Read only after ShowDialog returns; it stays 0 on Cancel or any other close.
    Return f.Result
  End Function

  Public Sub New()
    Call Me.InitializeComponent()
  End Sub

  Public Property Result As Integer = 0

  Private Sub ButtonCoin_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonCoin.Click
    Result = 1
    Me.Close()
  End Sub

  Private Sub ButtonBill_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonBill.Click
    Result = 2
    Me.Close()
  End Sub

  Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonCancel.Click
    Me.Close()
  End Sub
End Class
