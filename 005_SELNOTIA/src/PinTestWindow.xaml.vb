' Lets a tester exercise a card terminal from a WPF window. Loading only fetches the terminal from
' DeviceManager and hosts its control. The library and machine are not initialised until the first
' button is pressed, and closing the window terminates the library. The other buttons call card
' and PIN pad commands, and the terminal's events report back through the title bar and message
' boxes.
Imports System.Windows

Public Class PinTestWindow

  Private WithEvents _CAT As CatDevice

  Private Sub PinTestWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded


    _CAT = DeviceManager.GetCreditTerminal

    CATHost.Child = _CAT.GetControl
  End Sub

  Private Sub PinTestWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    _CAT.TerminateLibrary()
  End Sub

  Private Sub _CAT_ExecutionError(sender As Object, e As CatDevice.ErrorEventArgs) Handles _CAT.ExecutionError
    MessageBox.Show(e.Code)
  End Sub

  Private Sub _CAT_Initialized(sender As Object, e As EventArgs) Handles _CAT.Initialized
    Title = "INIT"
  End Sub

  Private Sub _CAT_PinPadInput(sender As Object, e As CatDevice.PinPadInputEventArgs) Handles _CAT.PinPadInput
    ' Shows one asterisk per unit of the event's count, e.g. a Count of 4 gives "Input: ****", so
    ' only the input's length is displayed.
    Title = "Input: " & New String("*"c, e.Count)
  End Sub

  Private Sub _CAT_PinPadInputFinished(sender As Object, e As EventArgs) Handles _CAT.PinPadInputFinished
    MessageBox.Show("FIN!")
  End Sub


  Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
    _CAT.InitLibrary()
    _CAT.InitMachine()
  End Sub

  Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
    _CAT.EnableCard()
  End Sub

  Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
    _CAT.DisableCard()
  End Sub

  Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
    _CAT.CheckCard()
  End Sub

  Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
    _CAT.SendSales(108, 8)
  End Sub

  Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
    _CAT.EnablePinPad()
  End Sub

  Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
     _CAT.DisablePinPad()
  End Sub

End Class
