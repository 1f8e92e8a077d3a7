' Shows how much cash the money unit holds for each denomination and lets the operator deposit,
' withdraw, collect, print a report, open the log or unlock the unit. On load it reads the unit
' from DeviceManager, enables only the labels for denominations the unit reports it handles, and
' hides buttons the unit cannot support. It then calls Update, which reads the counts and rebinds
' DataContext. Each modal dialog handler calls Update after ShowDialog returns, so the figures
' reflect what the dialog changed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Public Class MoneyManagementWindow
    ''' <summary>
    ''' Assigned in the Loaded handler; every click handler relies on it being set there first.
    ''' </summary>
    Dim _MoneyUnit As MoneyUnit

    Private Sub MoneyManagementWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _MoneyUnit = DeviceManager.GetMoneyUnit

        ' These three arrays are parallel: index i of denominations names the face value behind
        ' amountLabels(i) and countLabels(i), so all three must keep the same order.
        Dim denominations() As String = {"1", "5", "10", "50", "100", "500", "1000", "2000", "5000", "10000"}
        Dim amountLabels() As Controls.Label = {P1, P5, P10, P50, P100, P500, P1000, P2000, P5000, P10000}
        Dim countLabels() As Controls.Label = {C1, C5, C10, C50, C100, C500, C1000, C2000, C5000, C10000}

        ' The match below is an exact string comparison, so a caps entry of "1000" enables only
        ' the 1000 labels, and an entry with extra spaces matches nothing.
        Dim handledMoneyStrings() As String = _MoneyUnit.HandleMoneyCaps.Split(",")

        For i = 0 To amountLabels.Length - 1
            If Array.IndexOf(handledMoneyStrings, denominations(i)) >= 0 Then
                amountLabels(i).IsEnabled = True
                countLabels(i).IsEnabled = True
            Else
                amountLabels(i).IsEnabled = False
                countLabels(i).IsEnabled = False
            End If
        Next

        ' Hidden keeps the withdraw button's layout space, while Collapsed removes the unlock
        ' button's space entirely.
        If Not _MoneyUnit.SupportsReadCounts Then
            WithdrawButton.Visibility = Visibility.Hidden
        End If
        If Not _MoneyUnit.HasElectronicLock Then
            UnlockButton.Visibility = Visibility.Collapsed
        End If

        Update()
    End Sub

    Private Sub Update()

        Dim Count1 As Integer
        Dim Count5 As Integer
        Dim Count10 As Integer
        Dim Count50 As Integer
        Dim Count100 As Integer
        Dim Count500 As Integer
        Dim Count1000 As Integer

        Dim Count2000 As Integer
        Dim Count5000 As Integer
        Dim Count10000 As Integer
        ' For the DEMO or NONE setting, compared case-insensitively, nothing is read, so
        ' DataContext and the Rejected indicator keep their previous state.
        If My.Settings.MoneyUnit.ToUpper <> "DEMO" AndAlso My.Settings.MoneyUnit.ToUpper <> "NONE" Then
            ' Entries look like "denomination:count", separated by commas or semicolons; for
            ' example, "1000:3;5000:1" sets Count1000 to 3 and Count5000 to 1. Empty entries from
            ' doubled or trailing separators are skipped, unknown denominations are ignored, and
            ' denominations that are not listed stay 0.
            For Each entry In _MoneyUnit.GetCounts.Split({","c, ";"c})
                If entry = "" Then Continue For
                Dim parts As String() = entry.Split(":")
                Select Case parts(0)
                    Case "1"
                        Count1 = Integer.Parse(parts(1))
                    Case "5"
                        Count5 = Integer.Parse(parts(1))
                    Case "10"
                        Count10 = Integer.Parse(parts(1))
                    Case "50"
                        Count50 = Integer.Parse(parts(1))
                    Case "100"
                        Count100 = Integer.Parse(parts(1))
                    Case "500"
                        Count500 = Integer.Parse(parts(1))
                    Case "1000"
                        Count1000 = Integer.Parse(parts(1))

                    Case "2000"
                        Count2000 = Integer.Parse(parts(1))
                    Case "5000"
                        Count5000 = Integer.Parse(parts(1))
                    Case "10000"
                        Count10000 = Integer.Parse(parts(1))

                End Select
            Next
            ' Each amount is the count times the face value, so 3 notes of 1000 give PTot1000 =
            ' 3000.
            Dim PTot1 = Count1 * 1
            Dim PTot5 = Count5 * 5
            Dim PTot10 = Count10 * 10
            Dim PTot50 = Count50 * 50
            Dim PTot100 = Count100 * 100
            Dim PTot500 = Count500 * 500
            Dim PTot1000 = Count1000 * 1000

            Dim PTot2000 = Count2000 * 2000
            Dim PTot5000 = Count5000 * 5000
            Dim PTot10000 = Count10000 * 10000

            ' Each refresh assigns a new anonymous object, which makes bindings re-read the C*, P*
            ' and Total values. With the counts above, Total is 3000 + 5000 = 8000.
            DataContext = New With {
                Key .C1 = Count1,
                Key .C5 = Count5,
                Key .C10 = Count10,
                Key .C50 = Count50,
                Key .C100 = Count100,
                Key .C500 = Count500,
                Key .C1000 = Count1000,
                Key .C2000 = Count2000,
                Key .C5000 = Count5000,
                Key .C10000 = Count10000,
                Key .P1 = PTot1,
                Key .P5 = PTot5,
                Key .P10 = PTot10,
                Key .P50 = PTot50,
                Key .P100 = PTot100,
                Key .P500 = PTot500,
                Key .P1000 = PTot1000,
                Key .P2000 = PTot2000,
                Key .P5000 = PTot5000,
                Key .P10000 = PTot10000,
                Key .Total = (PTot1 + PTot5 + PTot10 + PTot50 + PTot100 + PTot500 + PTot1000 + PTot2000 + PTot5000 + PTot10000)
            }

            Rejected.Visibility = If(_MoneyUnit.RejectedBillExists, Visibility.Visible, Visibility.Hidden)

        End If
    End Sub

    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs) Handles PrintButton.Click
        DeviceManager.GetPrinter.PrintMoneyReport()
    End Sub

    ''' <summary>
    ''' Units that cannot report counts get the manual input window; the others get
    ''' MoneyDepositWindow.
    ''' </summary>
    Private Sub DepositButton_Click(sender As Object, e As RoutedEventArgs) Handles DepositButton.Click
        If Not _MoneyUnit.SupportsReadCounts Then
            Dim window = New MoneyDepositInputWindow()
            window.ShowDialog()
        Else
            Dim window = New MoneyDepositWindow()
            window.ShowDialog()
        End If
        Update()
    End Sub

    Private Sub WithdrawButton_Click(sender As Object, e As RoutedEventArgs) Handles WithdrawButton.Click
        ' The Withdrawal flag switches the input window to withdrawal mode. This button is visible
        ' only when the unit supports reading counts.
        Dim window = New MoneyDepositInputWindow With {.Withdrawal = True}
        window.ShowDialog()
        Update()
    End Sub

    Private Sub CollectButton_Click(sender As Object, e As RoutedEventArgs) Handles CollectButton.Click
        Dim window = New MoneyCollectWindow()
        window.ShowDialog()
        Update()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Close()
    End Sub

    Private Sub LogButton_Click(sender As Object, e As RoutedEventArgs) Handles LogButton.Click
        ' Opened non-modally, so no Update follows.
        Dim W = New MoneyLogWindow
        W.Show()
    End Sub

    Private Sub UnlockButton_Click(sender As Object, e As RoutedEventArgs) Handles UnlockButton.Click
        _MoneyUnit.OpenUnit()
    End Sub

    Private Sub UnlockButtons_Click(sender As Object, e As RoutedEventArgs)
        ' The clicked button's Tag is passed to OpenUnit, so each button chooses what to open
        ' through its Tag.
        _MoneyUnit.OpenUnit(DirectCast(sender, Button).Tag)
    End Sub

End Class
