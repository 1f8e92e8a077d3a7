' Drives a money unit by hand from a WPF window and writes each step to a timestamped log list. On
' load it fetches the unit from DeviceManager, hosts its control, and initialises the library
' before the machine. Each button logs an angle-bracket marker after issuing its command. The
' completion callbacks and the unit's events log plain words, so commands and results appear as
' separate lines.
Imports System.Windows

Public Class MoneyUnitTestWindow

  Private WithEvents MoneyUnit As MoneyUnit

  Private Sub MoneyUnitTestWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

    MoneyUnit = DeviceManager.GetMoneyUnit()
    Host.Child = MoneyUnit.GetControl()
    ' The library is initialised only here on load; InitButton repeats just InitMachine.
    MoneyUnit.InitLibrary()
    MoneyUnit.InitMachine()
  End Sub

  Private Sub InitButton_Click(sender As Object, e As RoutedEventArgs) Handles InitButton.Click
    MoneyUnit.InitMachine()
    Log("<INIT>")
  End Sub

  Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs) Handles StartButton.Click
    MoneyUnit.AllowDeposit(
      Sub()
        Log("Started")
      End Sub)
    ' Logged after AllowDeposit returns, so if the callback runs synchronously "Started" appears
    ' above "<START>".
    Log("<START>")
  End Sub

  Private Sub StopButton_Click(sender As Object, e As RoutedEventArgs) Handles StopButton.Click
    MoneyUnit.DisallowDeposit(
      Sub()
        Log("Stopped")
      End Sub)
    Log("<STOP>")
  End Sub


  Private Sub RepayButton_Click(sender As Object, e As RoutedEventArgs) Handles RepayButton.Click
    MoneyUnit.RepayDeposit(
      Sub()
        Log("Repaid")
      End Sub)
    Log("<REPAY>")
  End Sub


  Private Sub FinishButton_Click(sender As Object, e As RoutedEventArgs) Handles FinishButton.Click
    MoneyUnit.FinishDeposit(0,
      Sub()
        Log("Finished")
      End Sub)
    Log("<FINISH>")
  End Sub


  Private Sub StatButton_Click(sender As Object, e As RoutedEventArgs) Handles StatButton.Click
    Log("Count:" & MoneyUnit.GetCounts)
  End Sub

  ''' <summary>
  ''' The message is a String.Format pattern filled from args, e.g. Log("Amount ={0}", 500) adds
  ''' "[14:05:09] Amount =500".
  ''' </summary>
  Private Sub Log(message As String, ParamArray args As Object())
    LogList.Items.Add("[" & DateTime.Now.ToString("HH:mm:ss") & "] " & String.Format(message, args))
    LogList.ScrollIntoView(LogList.Items(LogList.Items.Count - 1))
  End Sub

  Private Sub MoneyUnit_ChangeCompleted(sender As Object, e As EventArgs) Handles MoneyUnit.ChangeCompleted
    Log("Changed")
  End Sub

  Private Sub MoneyUnit_CollectCompleted(sender As Object, e As MoneyUnit.MoneyEventArgs) Handles MoneyUnit.CollectCompleted
    Log("Collected ={0}", e.Amount)
  End Sub

  Private Sub MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs) Handles MoneyUnit.DepositAmountChanged
    Log("Amount ={0}", e.Amount)
  End Sub

  Private Sub MoneyUnit_InitializeCompleted(sender As Object, e As EventArgs) Handles MoneyUnit.InitializeCompleted
    Log("Initialized")
  End Sub

  Private Sub MoneyUnit_MoneyRemoved(sender As Object, e As EventArgs) Handles MoneyUnit.MoneyRemoved
    Log("Removed")
  End Sub

  Private Sub MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs) Handles MoneyUnit.OnError
    Log("Error ({0}) {1}", e.Code, e.AdditionalInformation)
  End Sub
End Class
