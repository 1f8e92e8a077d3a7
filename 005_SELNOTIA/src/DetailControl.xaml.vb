' Shows the billing summary held by the DataManager singleton. UpdateView builds an anonymous
' object of display values as the DataContext and hides the coupon, point and order sections when
' they have nothing to show. Loading gives the order list to the template selector before the
' first UpdateView, and the close button only collapses the control.
Imports SELNOTIA.PMHost
Imports System.Windows.Threading

Public Class DetailControl
    Private Sub DetailControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Wired before UpdateView sets the items, so the selector already has its list view when
        ' they are bound.
        CType(Resources("OrderItemTemplateSelector"), OrderItemTemplateSelector).ParentListView = OrderList
        UpdateView()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseButton.ButtonClick
        Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' ãƒ¬ã‚¤ã‚¢ã‚¦ãƒˆå¤‰æ›´ç”¨
    ''' </summary>
    Public Sub UpdateView()
        Dim summary As RoomInfo = DataManager.GetInstance().SummaryRoomInfo

        DataContext = New With {
            .TotalAmount = summary.BilledAmount,
            .CouponAmount = -summary.TotalDiscount,
            .PointAmount = -summary.PointUse,
            .RoomPrice = summary.TotalRoomCharge,
            .FoodPrice = summary.TotalFoodCharge + summary.TotalOtherCharge,
            .RoomNumber = Right(summary.RoomNumber, 4),
            .People = summary.NumberOfGuestType1 + summary.NumberOfGuestType2 + summary.NumberOfGuestType3 + summary.NumberOfGuestType4,
            .CheckinHour = summary.CheckIn.Hour,
            .CheckinMinute = summary.CheckIn.Minute,
            .StayedHour = CInt(Math.Floor(summary.TimeStayed.TotalHours)),
            .StayedMinute = summary.TimeStayed.Minutes,
            .Items = summary.Items}

        If summary.TotalDiscount <> 0 Then
            CouponGrid.Visibility = Windows.Visibility.Visible
        Else
            CouponGrid.Visibility = Windows.Visibility.Collapsed
        End If

        If summary.PointUse <> 0 Then
            PointGrid.Visibility = Windows.Visibility.Visible
        Else
            PointGrid.Visibility = Windows.Visibility.Collapsed
        End If

        If summary.Items.Length > 0 Then
            OrderList.Visibility = Windows.Visibility.Visible
        Else
            OrderList.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub ScrollViewer_ManipulationBoundaryFeedback(sender As Object, e As Input.ManipulationBoundaryFeedbackEventArgs)
        ' Marking the feedback handled stops the window from shifting when a touch scroll hits the
        ' end.
        e.Handled = True
    End Sub
End Class
