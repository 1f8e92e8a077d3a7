' Builds a checkout summary list from the shared summary room info and sends this window's button
' clicks back to the WindowController as "Cancel" or "Continue". The constructor subscribes to the
' controller's WindowAction event, and the Closing handler removes that subscription. While the
' window is open, the "Early" and "Check" actions switch between the Early panel and the OrderList
' panel. The page buttons scroll the ListBox through its UI Automation scroll provider.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports SELNOTIA.PMHost

Public Class CheckWindow
    Dim _WinCon As WindowController

    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
        Dim SubTotal As RoomInfo = DataManager.GetInstance().SummaryRoomInfo
        ' Copying the items means the rows inserted and added below do not change the summary's
        ' own list.
        Dim Items As New List(Of OrderItem)(SubTotal.Items)
        ' The room row always goes first. With no room charge, its price is Integer.MinValue,
        ' which PriceConverter shows as blank text.
        If SubTotal.TotalRoomCharge > 0 Then
            ' The four guest counts are added up for the row label, so 2+1+0+0 gives "3名".
            Dim iCount As Integer = SubTotal.NumberOfGuestType1 + SubTotal.NumberOfGuestType2 + SubTotal.NumberOfGuestType3 + SubTotal.NumberOfGuestType4
            Items.Insert(0, New OrderItem() With {.Name = $"部屋料金 ({SubTotal.CheckIn:HH:mm}～{SubTotal.CheckOut:HH:mm}) {iCount}名", .Price = SubTotal.TotalRoomCharge})
        Else
            Dim iCount As Integer = SubTotal.NumberOfGuestType1 + SubTotal.NumberOfGuestType2 + SubTotal.NumberOfGuestType3 + SubTotal.NumberOfGuestType4
            Items.Insert(0, New OrderItem() With {.Name = $"利用 ({SubTotal.CheckIn:HH:mm}～{SubTotal.CheckOut:HH:mm}) {iCount}名", .Price = Integer.MinValue})
        End If
        ' The tax row is added only when the outside tax is positive.
        If SubTotal.OutsideTax > 0 Then
            Items.Add(New OrderItem() With {.Name = $"消費税", .Price = SubTotal.OutsideTax})
        End If
        ' The billed total is always the last row.
        Items.Add(New OrderItem() With {.Name = $"合計金額", .Price = SubTotal.BilledAmount})
        ListBox.DataContext = Items
        ' This subscription lasts until the Closing handler removes it.
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    Private Sub CheckWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub ContinueButton_Click(sender As Object, e As RoutedEventArgs) Handles ContinueButton.Click
        _WinCon.NotifyClick(Me, "Continue")
    End Sub

    ''' <summary>
    ''' Proceed sends the same "Continue" action as ContinueButton, and Back sends the same "Cancel"
    ''' action as CancelButton.
    ''' </summary>
    Private Sub ProceedButton_Click(sender As Object, e As RoutedEventArgs) Handles ProceedButton.Click
        _WinCon.NotifyClick(Me, "Continue")
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        ' Any other action name leaves both panels unchanged.
        If e.ActionName = "Early" Then
            Early.Visibility = Visibility.Visible
            OrderList.Visibility = Visibility.Hidden
        ElseIf e.ActionName = "Check" Then
            Early.Visibility = Visibility.Hidden
            OrderList.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub PageDownButton_Click(sender As Object, e As RoutedEventArgs) Handles PageDownButton.Click
        ' A large vertical increment moves the list down one page and leaves the horizontal
        ' position unchanged. If the scroll call throws, the exception is swallowed and the list
        ' stays where it is.
        Dim sp = DirectCast(UIElementAutomationPeer.CreatePeerForElement(ListBox).GetPattern(PatternInterface.Scroll), IScrollProvider)
        Try
            sp.Scroll(ScrollAmount.NoAmount, ScrollAmount.LargeIncrement)
        Catch ex As Exception
            'nop
        End Try
    End Sub

    Private Sub PageUpButton_Click(sender As Object, e As RoutedEventArgs) Handles PageUpButton.Click
        ' This mirrors the page-down handler, using a large decrement to move up one page.
        Dim sp = DirectCast(UIElementAutomationPeer.CreatePeerForElement(ListBox).GetPattern(PatternInterface.Scroll), IScrollProvider)
        Try
            sp.Scroll(ScrollAmount.NoAmount, ScrollAmount.LargeDecrement)
        Catch ex As Exception
            'nop
        End Try
    End Sub
End Class
