' The printer and scanner buttons each open their test window with ShowDialog, so this diagnostic
' window stays blocked until that test window is closed.
Imports System.Windows

Public Class DiagWindow

	Private Sub MoneyUnitButton_Click(sender As Object, e As RoutedEventArgs) Handles MoneyUnitButton.Click
	End Sub

	Private Sub PrinterButton_Click(sender As Object, e As RoutedEventArgs) Handles PrinterButton.Click
		Dim window As New PrinterTestWindow()
		window.ShowDialog()
	End Sub

	Private Sub ScannerButton_Click(sender As Object, e As RoutedEventArgs) Handles ScannerButton.Click
		Dim window As New ScannerTestWindow()
		window.ShowDialog()
	End Sub
End Class
