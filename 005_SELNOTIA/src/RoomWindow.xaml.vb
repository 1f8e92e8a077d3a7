' Lists the rooms a guest can pick for check-in as buttons, refreshed from the DataManager
' singleton whenever the window controller raises the RoomList action. Update keeps only rooms
' whose configured guest range for the check-in type fits the party, that are vacant or already
' shown, and that are not booked too soon. It creates one button per room config ID and later only
' refreshes its status. A click stores the room number and reports Room to the controller, or
' clears the number when the room is not vacant or the booking warning is declined.
Imports System.Threading
Imports SELNOTIA.PMHost
Imports System.Windows.Threading

Public Class RoomWindow
    Private _WinCon As WindowController
    Private _Stats As RoomStat()
    Private _Buttons As New List(Of RoomButton)
    ''' <summary>
    ''' Keyed by room config ID, so each room keeps one button across updates.
    ''' </summary>
    Private _Rooms As New Dictionary(Of Integer, RoomButton)
    Private _First As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
    End Sub


    Private Sub Update()
        Dim dm As DataManager = DataManager.GetInstance()
        Dim info As CheckinInfo = dm.CheckinInfo
        ' Party size is the sum of the four guest-type counts and is checked against each room's
        ' Min and Max.
        Dim numberOfGuest = info.NumberOfGuestType1 + info.NumberOfGuestType2 + info.NumberOfGuestType3 + info.NumberOfGuestType4

        _Stats = dm.RoomList

        ' Another thread must not have been updated yet.
        If _Stats Is Nothing Then
            Return
        End If

        Message.Visibility = Windows.Visibility.Hidden

        ' Show room buttons that meet the conditions.
        For i = 0 To _Stats.Length - 1
            Dim cfg = RoomConfig.FromCode(_Stats(i).Code, info.CheckinType)
            If Not cfg Is Nothing AndAlso cfg.Min <= numberOfGuest AndAlso cfg.Max >= numberOfGuest Then
                ' Rooms already shown stay in even when no longer vacant, so their status changes
                ' instead of the button vanishing.
                If _Stats(i).Status = RoomStatus.Vacant OrElse _Rooms.ContainsKey(cfg.ID) Then

                    If _Stats(i).Booking Then     ' Booking
                        ' BookingMargin is read as HHmm, e.g. "0130" is 1 h 30 min; rooms booked
                        ' within that margin from now are skipped.
                        Dim Margin As New TimeSpan(CInt(My.Settings.BookingMargin.Substring(0, 2)), CInt(My.Settings.BookingMargin.Substring(2, 2)), 0)
                        Dim time As Date = Date.Now + Margin

                        If _Stats(i).BookingTime <= time Then
                            Continue For
                        End If
                    End If

                    Dim rb As RoomButton = Nothing
                    If Not _Rooms.TryGetValue(cfg.ID, rb) Then
                        rb = New RoomButton()
                        rb.RoomNo = _Stats(i).Number
                        rb.Padding = New Thickness(2, 2, 3, 3)
                        ' E.g. room 12 gives "room\0012.jpg" under the application path.
                        rb.ImagePath = Util.AppPath & "room\" & rb.RoomNo.ToString("D4") & ".jpg"
                        If _Stats(i).Booking Then
                            ' The booking flag, which triggers the warning on click, is set when
                            ' the check-in has no limit or its limit ends before the booking.
                            If Not DataManager.GetInstance().CheckinInfo.Limit OrElse
                                DataManager.GetInstance().CheckinInfo.Limit AndAlso
                                DataManager.GetInstance().CheckinInfo.LimitTime < _Stats(i).BookingTime Then
                                rb.Booking = True
                            End If
                        End If
                        _Buttons.Add(rb)
                        _Rooms.Add(cfg.ID, rb)
                        RoomBox.AddElement(rb)
                        AddHandler rb.Click, AddressOf RoomButtons_Click
                    End If
                    rb.RoomStatus = _Stats(i).Status
                End If
            End If
        Next

        ' Counts every button added so far, not only those matched in this pass.
        If _Rooms.Count = 0 Then
            NoMatchMessage.Visibility = Windows.Visibility.Visible
        Else
            NoMatchMessage.Visibility = Windows.Visibility.Collapsed
        End If

        _First = False
    End Sub

    Private Sub RoomWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    Private Sub RoomWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    Private Sub _WinCon_WindowAction(ByVal sender As Object, ByVal e As WindowController.WindowActionEventArgs)
        ' Other action names are ignored.
        If e.ActionName = "RoomList" Then
            Update()
        End If
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    ''' <summary>
    ''' çŸ©å½¢ã®éƒ¨å±‹ãƒœã‚¿ãƒ³ãŒã‚¯ãƒªãƒƒã‚¯ã•ã‚ŒãŸéš›ã®æ“作
    ''' </summary>
    ''' <param name="sender">éƒ¨å±‹ãƒœã‚¿ãƒ³</param>
    ''' <param name="e"></param>
    Private Sub RoomButtons_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim button As RoomButton = DirectCast(sender, RoomButton)
        ' Set before the check so the controller sees the chosen room when notified; every path
        ' that does not proceed clears it below.
        DataManager.GetInstance().CheckinInfo.RoomNumber = button.RoomNo.ToString()
        If button.RoomStatus = RoomStatus.Vacant Then ' å…¥å®¤å¯èƒ½
            If Not button.Booking OrElse
                BookingWarning.ShowBookingWaring() Then
                _WinCon.NotifyClick(Me, "Room")
                Return
            End If
        End If
        DataManager.GetInstance().CheckinInfo.RoomNumber = ""
    End Sub

    Private Sub PageUpButton_Click(sender As Object, e As RoutedEventArgs) Handles PageUpButton.Click
        ' Stays on the first page rather than going below zero.
        If RoomBox.CurrentPage > 0 Then
            RoomBox.CurrentPage -= 1
        End If
    End Sub

    Private Sub PageDownButton_Click(sender As Object, e As RoutedEventArgs) Handles PageDownButton.Click
        ' Moves only while a next page exists, e.g. with 3 pages it stops at page index 2.
        If RoomBox.CurrentPage + 1 < RoomBox.PageCount Then
            RoomBox.CurrentPage += 1
        End If
    End Sub
End Class
