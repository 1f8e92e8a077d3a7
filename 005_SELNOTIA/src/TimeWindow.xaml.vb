Imports System.Windows.Threading

''' <summary>
''' TimeWindow.xaml에 대한 상호 작용 논리
''' </summary>
Public Class TimeWindow

    Private _Dataman As DataManager
    Private _WinCon As WindowController

    Private _TempTime As TimeSpan = New TimeSpan(1, 0, 0)
    Private _Max As TimeSpan = New TimeSpan(9, 30, 0)
    Private _Min As TimeSpan = New TimeSpan(0, 30, 0)
    Private _Step As TimeSpan
    Private _BookingTime As TimeSpan
    Private _LimitUseTime As TimeSpan
    Private _CloseToken As Long
    Public Sub New(ByVal wincon As WindowController)

        InitializeComponent()

        ' 이 지점 아래에 초기화 코드를 추가하십시오.
        _WinCon = wincon
        _Dataman = DataManager.GetInstance()

        ' The selection starts at the course minimum.
        _Min = _Dataman.SelectedCourse.MinTime
        _TempTime = _Min
        _Step = _Dataman.SelectedCourse.TimeStep
        ' A zero step falls back to 30 minutes, since TimeRoundDown divides by it.
        If _Step.TotalMinutes = 0 Then
            _Step = New TimeSpan(0, 30, 0)
        End If

        If Not CheckinConfig.Open24hours Then
            ' Closing time minus the current business time, both given as HHMM integers.
            _Max = IntToTimespan(CheckinConfig.BusinessHoursTo) - IntToTimespan(_Dataman.GetBusinessTime())
        End If

        '지점마다다름
        If CheckinConfig.Open24hours OrElse _Max > _Dataman.SelectedCourse.MaxTime Then
            _Max = _Dataman.SelectedCourse.MaxTime
        End If

        If My.Settings.SelectBusinessType AndAlso Not CheckinConfig.Open24hours Then
            Dim limitTime = IntToTimespan(_Dataman.GetLimitTime())
            If limitTime < _Max Then
                _Max = limitTime
            End If
        End If

        _Max = TimeRoundDown(_Max, _Step)
        ' No time can be chosen, so show the notice and close after four seconds.
        If _Max = New TimeSpan(0) OrElse _Max < _Min Then
            PopupBox.Visibility = Windows.Visibility.Visible
            DelayClose()
        End If
    End Sub

    Private Sub TimeWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Clamps and shows the current value each time the window is activated.
        Update(0, 0)
    End Sub

    Private Sub HourUp_Click(sender As Object, e As RoutedEventArgs) Handles HourUp.Click
        Update(1, 0)
    End Sub

    Private Sub HourDown_Click(sender As Object, e As RoutedEventArgs) Handles HourDown.Click
        Update(-1, 0)
    End Sub

    Private Sub MinutesUp_Click(sender As Object, e As RoutedEventArgs) Handles MinutesUp.Click
        Update(0, _Step.Minutes)
    End Sub

    Private Sub MinutesDown_Click(sender As Object, e As RoutedEventArgs) Handles MinutesDown.Click
        Update(0, -_Step.Minutes)
    End Sub

    Private Sub Update(hour As Integer, minute As Integer)
        _TempTime += New TimeSpan(hour, minute, 0)
        If _TempTime > _Max Then
            _TempTime = _Max
        ElseIf _TempTime < _Min Then
            _TempTime = _Min
        End If
        TimeBox.DataContext = _TempTime
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        ' Stored as HHMM, so 1:30 becomes 130.
        DataManager.GetInstance().CheckinInfo.TimeInHhmm = _TempTime.Hours * 100 + _TempTime.Minutes
        _WinCon.NotifyClick(Me, "Next")
    End Sub

    Private Sub TimeWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Function TimeRoundDown(ByVal input As TimeSpan, ByVal interval As TimeSpan) As TimeSpan
        ' Equals floor(input / interval) * interval; 2:45 with a 0:30 step gives floor(6.5) - 1 =
        ' 5 steps, so 2:30.
        Return New TimeSpan((CLng(Math.Floor(CDbl(input.Ticks + interval.Ticks) / CDbl(interval.Ticks))) - 1) * interval.Ticks)
    End Function

    Private Function IntToTimespan(ByVal int As Integer) As TimeSpan
        ' Zero-padded HHMM, so 930 becomes "0930" and then 9:30.
        Dim str = int.ToString("D4")
        Return New TimeSpan(CInt(str.Substring(0, 2)), CInt(str.Substring(2, 2)), 0)
    End Function

    Private Sub DelayClose()
        Dim time = New Windows.Threading.DispatcherTimer()
        Dim token As Long = Date.Now.Ticks
        ' Only the latest DelayClose timer may close the window; an older timer just stops.
        _CloseToken = token
        time.Interval = New TimeSpan(0, 0, 4)
        AddHandler time.Tick, Sub()

                                        If _CloseToken = token Then
                                            _WinCon.NotifyClick(Me, "Cancel")
                                            PopupBox.Visibility = Windows.Visibility.Hidden
                                        End If


                                        ' The timer runs once and stops after its first tick
                                        ' either way.
                                        time.Stop()
                                    End Sub
        time.Start()
    End Sub
End Class
