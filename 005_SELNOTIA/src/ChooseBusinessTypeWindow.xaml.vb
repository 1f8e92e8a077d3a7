' Shows one button for each configured business type number and lays them out in the grid
' according to how many types there are. Clicking a button stores that type in the shared check-in
' info, applies its configuration, and reports "Next" to the window controller. Back clears the
' type to 0 and reports "Cancel".
Imports System.Windows
Imports System.Windows.Controls

Public Class ChooseBusinessTypeWindow
    Private _Dataman As DataManager
    Private _WinCon As WindowController

    Private _Buttons As New List(Of BusinessTypeButton)

    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()
        _Dataman = DataManager.GetInstance
        _WinCon = wincon

        Dim TypeNums() As Integer = CheckinConfigEx.GetTypeNumAll()
        For Each tn In TypeNums
            Dim btn As New BusinessTypeButton(tn)
            AddHandler btn.Click, AddressOf RoomButtons_Click
            ' Placement is keyed by the total count and by the type number, so it assumes the
            ' numbers are 1 to N. For example, with 3 types, types 1 and 2 sit in columns 1 and 5
            ' and type 3 sits in column 3 of row 3, each spanning 3 by 3. With 2 types, type 1
            ' keeps column 0 and type 2 moves to column 5, each spanning 4 columns by 5 rows. Any
            ' other count leaves every button at the Grid defaults.
            Select Case TypeNums.Length
                Case 2
                    Grid.SetColumnSpan(btn, 4)
                    Grid.SetRowSpan(btn, 5)
                    If tn = 2 Then
                        Grid.SetColumn(btn, 5)
                    End If
                Case 3
                    Grid.SetColumnSpan(btn, 3)
                    Grid.SetRowSpan(btn, 3)
                    Select Case tn
                        Case 1
                            Grid.SetColumn(btn, 1)
                        Case 2
                            Grid.SetColumn(btn, 5)
                        Case 3
                            Grid.SetColumn(btn, 3)
                            Grid.SetRow(btn, 3)
                    End Select
                Case 4
                    Grid.SetColumnSpan(btn, 3)
                    Grid.SetRowSpan(btn, 3)
                    Select Case tn
                        Case 1
                            Grid.SetColumn(btn, 1)
                            Exit Select
                        Case 2
                            Grid.SetColumn(btn, 5)
                            Exit Select
                        Case 3
                            Grid.SetColumn(btn, 1)
                            Grid.SetRow(btn, 3)
                            Exit Select
                        Case 4
                            Grid.SetColumn(btn, 5)
                            Grid.SetRow(btn, 3)
                            Exit Select
                    End Select
            End Select
            Me.TypeButton.Children.Add(btn)
        Next
    End Sub

    Private Sub ChooseBusinessTypeWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub
    Private Sub ChooseBusinessTypeWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    End Sub


    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        Dim data = DataManager.GetInstance
        ' Resetting to 0 means a check-in that backs out here carries no business type forward.
        data.CheckinInfo.CheckInType = 0
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub


    Private Sub RoomButtons_Click(sender As Object, e As RoutedEventArgs)
        Dim type = DirectCast(sender, BusinessTypeButton).GetBusinessTypeNumber()
        Dim data = DataManager.GetInstance()
        data.CheckinInfo.CheckInType = type
        ' The type is stored and its configuration applied before the controller is notified, so
        ' whatever opens next already sees the chosen setup.
        CheckinConfigEx.SetConfig(type)
        _WinCon.NotifyClick(Me, "Next")
    End Sub
End Class
