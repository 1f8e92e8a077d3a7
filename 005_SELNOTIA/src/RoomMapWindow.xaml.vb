' Shows a floor map of rooms as positioned buttons and lets the guest pick one room, optionally
' narrowed to a single room type chosen from a separate type list. The constructor builds the type
' buttons and one darkening overlay per type. Update runs each time the controller raises the
' "RoomList" action: on its first call it creates the room buttons, then it recolours and enables
' each one from the current room statuses and the guest's eligibility. Room clicks store
' _SelectedRoomNo and call Update again. NextButton then writes the choice into DataManager and
' notifies the controller.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports SELNOTIA.PMHost

Public Class RoomMapWindow

    ''' <summary>
    ''' Supplies the WindowAction events that drive Update and receives the "Cancel" and "Room"
    ''' notifications.
    ''' </summary>
    Private _WinCon As WindowController
    ''' <summary>
    ''' Makes sure the room buttons are created only on the first Update call.
    ''' </summary>
    Private _First As Boolean = True
    Private _MemberGen As String
    ''' <summary>
    ''' True for ages 0 to 19 inclusive, so age 19 gives True and a negative age gives False;
    ''' smoking rooms flagged "S" are then refused.
    ''' </summary>
    Private _MemberNoSmoke As Boolean
    Private _MapData As List(Of MapData)
    Private _MapItem As List(Of Button)
    ''' <summary>
    ''' Built from a second RoomType.GetAll call so that index i pairs with _TypeRegions(i).
    ''' </summary>
    Private _Types As List(Of RoomType)
    ''' <summary>
    ''' Has one entry per enumerated room type, holding Nothing where a type has no usable outline.
    ''' </summary>
    Private _TypeRegions As List(Of System.Windows.Shapes.Path)

    Private _SelectedRoomNo As Integer
    Private _SelectedRoomType As Integer '0=all

    Private _TypeViewMode As Boolean

    Private Const ROOMFLAG_VACANT As Integer = 0
    Private Const ROOMFLAG_CLEANING As Integer = 1
    Private Const ROOMFLAG_OCCUPIED As Integer = 2

    Private Shared ReadOnly BRUSHES_VACANT As Brush = New SolidColorBrush(Color.FromRgb(&HFFUI, &HFFUI, &HFFUI))
    Private Shared ReadOnly BRUSHES_OCCUPIED As Brush = New SolidColorBrush(Color.FromRgb(&HFFUI, &H80UI, &H80UI))
    Private Shared ReadOnly BRUSHES_SELECTED As Brush = New SolidColorBrush(Color.FromRgb(&H60UI, &HFFUI, &H40UI))
    Private Shared ReadOnly BRUSHES_GRAYED As Brush = New SolidColorBrush(Color.FromRgb(&H80UI, &H80UI, &H80UI))


    Public Sub New()
        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' When no member info is available, _MemberGen stays Nothing, which VB compares as an empty
    ''' string, so rooms flagged "F" or "M" are refused and "S" rooms are allowed.
    ''' </summary>
    Public Sub New(wincon As WindowController)
        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        _WinCon = wincon

        Dim DM = DataManager.GetInstance()

        If My.Settings.SelectBusinessType Then
            MapDataEx.SetMapData(DM.CheckinInfo.CheckInType)
        End If

        If DM.MemberInfo IsNot Nothing Then
            _MemberGen = DM.MemberInfo.Gender
            _MemberNoSmoke = DM.MemberInfo.Age >= 0 AndAlso DM.MemberInfo.Age < 20
        End If

        _TypeRegions = New List(Of Shapes.Path)

        ' Type ID 0 stands for all types, so it gets no button, but it still adds an entry to
        ' _TypeRegions to keep the indices aligned.
        For Each reg In RoomType.GetAll
            If reg.ID > 0 Then
                Dim btn As New Button()
                btn.Content = reg.Name
                btn.DataContext = reg
                AddHandler btn.Click, AddressOf TypeButtons_Click
                TypeView.Children.Add(btn)
            End If

            If reg.PathData <> "" Then
                ' An outline that Geometry.Parse cannot read becomes a Nothing placeholder, so the
                ' index alignment is kept.
                Try
                    Dim path As New Shapes.Path
                    path.Data = Geometry.Parse(reg.PathData)
                    path.Fill = Brushes.Black
                    path.Opacity = 0.6
                    RoomArea.Children.Add(path)
                    _TypeRegions.Add(path)
                Catch ex As Exception
                    _TypeRegions.Add(Nothing)
                End Try

            Else
                _TypeRegions.Add(Nothing)
            End If
        Next

        _Types = New List(Of RoomType)(RoomType.GetAll)

        If My.Settings.SelectBusinessType Then
            ' The image file name comes from the check-in type formatted to one digit, so type 2
            ' loads res/floormap_2.png next to the application.
            RoomMapImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://siteoforigin:,,,/res/floormap_" + DataManager.GetInstance.CheckinInfo.CheckInType.ToString("D1") + ".png"))
        End If
    End Sub


    Private Sub Update()
        Dim DM = DataManager.GetInstance

        Dim CheckInfo = DM.CheckinInfo

        ' The combined guest count is checked against each room's Min and Max capacity below.
        Dim Ccnt = CheckInfo.NumberOfGuestType1 + CheckInfo.NumberOfGuestType2 + CheckInfo.NumberOfGuestType3 + CheckInfo.NumberOfGuestType4

        If _First Then
            _First = False
            _MapData = New List(Of MapData)(MapData.GetAll)

            _MapItem = New List(Of Button)

            ' Each button's size and Canvas position come from the room's Region, and its
            ' DataContext carries the MapData back to Buttons_Click.
            For Each MD In _MapData
                Dim Button As New Button
                Button.Width = MD.Region.Width
                Button.Height = MD.Region.Height
                ' Wider buttons get a larger font: a width of 50 or more gives size 32, anything
                ' narrower gives 26.
                Button.FontSize = If(Button.Width >= 50, 32, 26)
                Button.SetValue(Canvas.LeftProperty, MD.Region.Left)
                Button.SetValue(Canvas.TopProperty, MD.Region.Top)
                Button.DataContext = MD
                _MapItem.Add(Button)
                RoomArea.Children.Add(Button)
                AddHandler Button.Click, AddressOf Buttons_Click
                AddHandler Button.MouseLeftButtonDown, AddressOf Buttons_MouseLeftButtonDown
            Next
        End If

        Dim RLs = DM.RoomList
        If RLs IsNot Nothing Then
            Message.Visibility = Visibility.Hidden

            ' Indexes the rooms by number; if two entries share a number, the later one wins.
            Dim RLd As New Dictionary(Of Integer, RoomStat)
            For Each RL In RLs
                RLd(RL.Number) = RL
            Next

            For idx = 0 To _MapData.Count - 1
                Dim MD = _MapData.Item(idx)

                Dim Button = _MapItem.Item(idx)

                If RLd.ContainsKey(MD.Number) Then
                    Dim RL = RLd.Item(MD.Number)
                    MD.LastStat = RL
                    MD.IsActive = False

                    ' The checks below run in order and each later check can override an earlier
                    ' one. A selected room is first painted green but can still be greyed and
                    ' disabled by a later rule.
                    If _SelectedRoomNo = MD.Number Then
                        MD.IsActive = True
                        Button.Background = BRUSHES_SELECTED
                        Button.IsEnabled = True
                    ElseIf RL.Status = ROOMFLAG_VACANT Then
                        Button.Background = BRUSHES_VACANT
                        Button.IsEnabled = True
                    Else
                        Button.Background = BRUSHES_OCCUPIED
                        Button.IsEnabled = False
                    End If

                    If MD.HasFlag("D") Then
                        Button.Background = BRUSHES_OCCUPIED
                        Button.IsEnabled = False
                    ElseIf MD.HasFlag("F") AndAlso _MemberGen <> "F" Then
                        Button.Background = BRUSHES_OCCUPIED
                        Button.IsEnabled = False
                    ElseIf MD.HasFlag("M") AndAlso _MemberGen <> "M" Then
                        Button.Background = BRUSHES_OCCUPIED
                        Button.IsEnabled = False
                    End If

                    If MD.HasFlag("S") AndAlso _MemberNoSmoke Then
                        Button.Background = BRUSHES_GRAYED
                        Button.IsEnabled = False
                    End If

                    If _SelectedRoomType <> 0 AndAlso _SelectedRoomType <> MD.RoomType Then
                        Button.Background = BRUSHES_GRAYED
                        Button.IsEnabled = False
                    End If

                    ' Capacity is checked only when both limits are nonzero. With Min 2, Max 4 and
                    ' one guest, the room is greyed.
                    If MD.Min <> 0 AndAlso MD.Max <> 0 Then
                        If MD.Min > Ccnt OrElse Ccnt > MD.Max Then
                            Button.Background = BRUSHES_GRAYED
                            Button.IsEnabled = False
                        End If
                    End If

                    If RL.Booking Then
                        ' The setting is read as HHMM, so "0130" gives a margin of 1 hour 30
                        ' minutes. Any booking starting before now plus that margin, or already
                        ' past, makes the room unavailable.
                        Dim Margin As New TimeSpan(CInt(My.Settings.BookingMargin.Substring(0, 2)), CInt(My.Settings.BookingMargin.Substring(2, 2)), 0)

                        Dim Expired As DateTime = DateTime.Now + Margin
                        If RL.BookingTime <= Expired Then
                            Button.Background = BRUSHES_GRAYED
                            Button.IsEnabled = False
                        End If
                    End If

                    ' If a later rule disabled the selected room, the selection is dropped so that
                    ' NextButton cannot proceed with it.
                    If _SelectedRoomNo = MD.Number AndAlso Not Button.IsEnabled Then
                        _SelectedRoomNo = 0
                        MD.IsActive = False
                    End If
                Else
                    ' Rooms missing from the current list are disabled, and their LastStat keeps
                    ' its previous value.
                    Button.Background = BRUSHES_GRAYED
                    Button.IsEnabled = False
                End If
            Next

            For i = 0 To _Types.Count - 1
                Dim Type As RoomType = _Types.Item(i)
                Dim Path = _TypeRegions.Item(i)

                If Path IsNot Nothing Then
                    ' When a type is selected, the outlines of every other type are shown to
                    ' darken them. With no filter, all outlines stay hidden.
                    If _SelectedRoomType <> 0 AndAlso _SelectedRoomType <> Type.ID Then
                        Path.Visibility = Visibility.Visible
                    Else
                        Path.Visibility = Visibility.Hidden
                    End If
                End If
            Next

        End If
    End Sub

    Private Sub RoomMapWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The handler is attached on load and removed on close, so a closed window no longer
        ' receives RoomList updates.
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction

        If My.Settings.TypeViewButtonDisable Then
            TypeViewButton.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub RoomMapWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        If e.ActionName = "RoomList" Then
            Update()
        End If
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click


        ' While the type list is shown, Back clears the type filter and returns to the map instead
        ' of cancelling the window.
        If _TypeViewMode Then
            _SelectedRoomType = 0
            SetTypeViewMode(False)
            Update()
        Else
            _WinCon.NotifyClick(Me, "Cancel")
        End If
    End Sub

    Private Sub Buttons_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
    End Sub


    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        If _SelectedRoomNo > 0 Then
            Dim DM = DataManager.GetInstance
            ' The room number is written before the booking warning, and it is reset to an empty
            ' string if the room is not found or the warning is declined.
            Dim RL As RoomStat = DM.RoomList.FirstOrDefault(Function(x) x.Number = _SelectedRoomNo)
            DM.CheckinInfo.RoomNumber = _SelectedRoomNo.ToString
            If RL IsNot Nothing AndAlso (Not RL.Booking OrElse BookingWarning.ShowBookingWaring()) Then
                ' Passes the selected room's type code on for the next step.
                DM.RoomTypeCode = _MapData.FirstOrDefault(Function(md) md.Number = _SelectedRoomNo).RoomType
                _WinCon.NotifyClick(Me, "Room")
            Else
                DM.CheckinInfo.RoomNumber = ""
            End If
        End If
    End Sub

    Private Sub Buttons_Click(sender As Object, e As RoutedEventArgs)
        Dim Button = DirectCast(sender, Button)
        Dim MD = DirectCast(Button.DataContext, MapData)
        Dim RL = MD.LastStat

        ' Repeats Update's status, flag and type rules using the status cached in LastStat. The
        ' capacity and booking-time rules are enforced only by the button being disabled.
        If RL IsNot Nothing AndAlso RL.Status = ROOMFLAG_VACANT AndAlso Not MD.HasFlag("D") Then
            If Not MD.HasFlag("F") OrElse _MemberGen = "F" Then
                If Not MD.HasFlag("M") OrElse _MemberGen = "M" Then
                    If Not MD.HasFlag("S") OrElse Not _MemberNoSmoke Then
                        If _SelectedRoomType = 0 OrElse _SelectedRoomType = MD.RoomType Then
                            _SelectedRoomNo = MD.Number
                            Update()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub TypeButtons_Click(sender As Object, e As RoutedEventArgs)
        Dim Button = DirectCast(sender, Button)
        Dim Type = DirectCast(Button.DataContext, RoomType)

        SetTypeViewMode(False)

        ' Picking a different type clears the room selection, while picking the same type again
        ' keeps it.
        If _SelectedRoomType <> Type.ID Then
            _SelectedRoomNo = 0
        End If

        _SelectedRoomType = Type.ID
        Update()
    End Sub

    ''' <summary>
    ''' Switches between the map and the type list; NextButton stays disabled while the type list is
    ''' visible.
    ''' </summary>
    Private Sub SetTypeViewMode(flag As Boolean)
        If flag Then
            RoomViewBG.Visibility = Visibility.Hidden
            RoomView.Visibility = Visibility.Hidden
            TypeView.Visibility = Visibility.Visible
            TypeViewBG.Visibility = Visibility.Visible
            TypeViewButton.IsEnabled = False
            NextButton.IsEnabled = False
        Else
            RoomViewBG.Visibility = Visibility.Visible
            RoomView.Visibility = Visibility.Visible
            TypeView.Visibility = Visibility.Hidden
            TypeViewBG.Visibility = Visibility.Hidden
            TypeViewButton.IsEnabled = True
            NextButton.IsEnabled = True
        End If

        _TypeViewMode = flag
    End Sub

    Private Sub TypeViewButton_Click(sender As Object, e As RoutedEventArgs) Handles TypeViewButton.Click
        SetTypeViewMode(True)
    End Sub
End Class
