' Creates one button for each selectable course, optionally limited to the room's business type,
' and sizes the uniform grid to match. A 10-second timer keeps rechecking whether each course is
' enabled and available for the current room type. A click stores the course in the check-in info
' and reports "Selected".
Imports System.Windows
Imports System.Windows.Controls

Public Class CourseWindow
    Private _WinCon As WindowController
    Private WithEvents Timer As System.Windows.Threading.DispatcherTimer
    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()

        _WinCon = wincon
        For Each course In RoomCourse.GetAll.Where(Function(o) o.Selectable)
            ' With business-type selection on, only courses whose type number matches the room's
            ' type are listed. This relies on RoomNumber converting to an integer.
            If My.Settings.SelectBusinessType AndAlso RoomConfig.GeTypeNumber(CInt(DataManager.GetInstance.CheckinInfo.RoomNumber)) <> course.TypeNumber Then
                Continue For
            End If
            Dim btn = New Button
            btn.Content = course.Name.Trim
            ' The course goes into DataContext so the click handler and the timer can read it back
            ' from the button.
            btn.IsEnabled = course.IsEnabled AndAlso course.IsAvailableFor(DataManager.GetInstance.RoomTypeCode)
            btn.DataContext = course
            ButtonsGrid.Children.Add(btn)
            AddHandler btn.Click, AddressOf CourseButtons_Click
        Next
        ' The column count depends on the number of buttons. For example, 5 buttons give 3 columns
        ' and Rows = Ceiling(5/3) = 2. Counts of 0 or above 14 keep the Columns value set in the
        ' XAML.
        Select Case ButtonsGrid.Children.Count
            Case 1
                ButtonsGrid.Columns = 1
            Case 2, 4
                ButtonsGrid.Columns = 2
            Case 3, 5, 6, 9
                ButtonsGrid.Columns = 3
            Case 7, 8, 10, 11, 12, 13, 14
                ButtonsGrid.Columns = 4
        End Select
        ButtonsGrid.Rows = CInt(Math.Ceiling(ButtonsGrid.Children.Count / ButtonsGrid.Columns))
        Timer = New System.Windows.Threading.DispatcherTimer
        ' 100,000,000 ticks of 100 ns each make a 10-second interval.
        Timer.Interval = New TimeSpan(100000000L)
        Timer.Start()
    End Sub

    Private Sub CourseWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stopping the timer here ends the periodic rechecks once the window closes.
        Timer.Stop()
    End Sub

    Private Sub CourseButtons_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim course = DirectCast(DirectCast(sender, Button).DataContext, RoomCourse)
        Dim data = DataManager.GetInstance
        data.CheckinInfo.RoomCourseID = course.ID
        data.CheckinInfo.CourseData = course.CourseData
        data.SelectedCourse = course
        _WinCon.NotifyClick(Me, "Selected")
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        For Each btn As Button In ButtonsGrid.Children
            Dim c = DirectCast(btn.DataContext, RoomCourse)
            ' This repeats the constructor's rule, so a course that changes state while the window
            ' is open is enabled or disabled within 10 seconds.
            btn.IsEnabled = c.IsEnabled AndAlso c.IsAvailableFor(DataManager.GetInstance.RoomTypeCode)
        Next
    End Sub
End Class
