' Runs the kiosk step where further guests are added to the current bill, by IC card read or typed
' code, and shows their combined total. The first code is added straight from the room info
' already loaded; each later code sets _Wait, asks DataManager to look it up, and waits for a
' WindowController action event (CardOK or an error) to finish. AddCode then updates the
' accepted-code list, the wristband list, the item list of the current room and the summary
' labels. The card reader is stopped whenever a read is handled and restarted by AddCode, by the
' delayed popup close, or after a wristband switch. A one-second timer sends Cancel once no
' operation has occurred for the configured timeout.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input

Public Class AddGuestsWindow
    Private _WinCon As WindowController
    Private _ICReader As ICReader
    ''' <summary>
    ''' _Wait is True while a lookup is outstanding or a wristband switch is running; card reads,
    ''' CheckCode and the Cancel/Next buttons do nothing during that time.
    ''' </summary>
    Private _CurrentCardID As String, _Wait As Boolean
    ''' <summary>
    ''' Holds the tick count of the most recent DelayClose call, so only the newest popup timer may
    ''' hide the popup.
    ''' </summary>
    Private _CloseToken As Long
    ''' <summary>
    ''' Codes already accepted in order; its count drives both the first-code shortcut and the
    ''' 30-code limit in CheckCode.
    ''' </summary>
    Private _UsedCodes As New List(Of String)
    Private _AddedNumbers As New List(Of String)
    Private _Items As IList(Of PMHost.OrderItem)
    Private _ListViewPage As Integer, _ListViewMaxPage As Integer
    Private Const LISTVIEW_ITEMS_PER_PAGE = 8
    ''' <summary>
    ''' Rooms listed in the wristband list; the entry with RoomCourseID 1 is the one whose items are
    ''' shown.
    ''' </summary>
    Private _UsedCodesRoomInfo As New List(Of PMHost.RoomInfo)
    ''' <summary>
    ''' Array copy of _UsedCodesRoomInfo that the wristband page slices are taken from.
    ''' </summary>
    Private _RoomInfoIList As IList(Of PMHost.RoomInfo)
    Private _WristbandListViewPage As Integer, _WristbandListViewMaxPage As Integer
    Private Const WRISTBAND_LISTVIEW_ITEMS_PER_PAGE = 5

    'operation timeout
    Private _Timer As Threading.DispatcherTimer
    Private _LastOperated As DateTime

    Public Sub New(wincon As WindowController)
        InitializeComponent()

        '入力受付開始
        _WinCon = WindowController.GetInstance()
        ' Only the references are taken here; the event handlers are attached in Loaded and
        ' detached in Closing.
        _ICReader = DeviceManager.GetICReader()
    End Sub

    Private Sub AddGuestsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _CurrentCardID = Nothing
        AddHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
        AddHandler _ICReader.CardRead, AddressOf ICReader_CardRead

        'operation timeout
        _LastOperated = Date.Now
        _Timer = New Threading.DispatcherTimer()
        _Timer.Interval = New TimeSpan(0, 0, 1)
        AddHandler _Timer.Tick, AddressOf Timer_Tick
        _Timer.Start()

        'when manual booking mode, read bookingcode immediately.
        CheckCode(DataManager.GetInstance().CardCode)

        Select Case WindowController.GetUILanguage()
            Case "ko"
                NextButtonGif.Source = WindowController.GetAbsoluteUri(New Uri("pack://application:,,,/res/ko/obj_do_payment.gif"))
            Case "en"
                NextButtonGif.Source = WindowController.GetAbsoluteUri(New Uri("pack://application:,,,/res/en/obj_do_payment.gif"))
            Case "zh-Hans"
                NextButtonGif.Source = WindowController.GetAbsoluteUri(New Uri("pack://application:,,,/res/zh-Hans/obj_do_payment.gif"))
            Case Else
                ' Other languages keep the source set in XAML, only passed through GetAbsoluteUri.
                NextButtonGif.Source = WindowController.GetAbsoluteUri(NextButtonGif.Source)
        End Select
    End Sub

    Private Sub AddGuestsWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        RemoveHandler _ICReader.CardRead, AddressOf ICReader_CardRead
        RemoveHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
        _ICReader.Stop()

        ' The timer is created in Loaded, so it can still be Nothing if the window closes before
        ' loading.
        If Not _Timer Is Nothing Then
            _Timer.Stop()
            RemoveHandler _Timer.Tick, AddressOf Timer_Tick
        End If
    End Sub

    Private Sub AddGuestsWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        'NOP
    End Sub

    Private Sub AddGuestsWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        'NOP
    End Sub

    Private Sub AddGuestsWindow_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Keeps keyboard input going to the code box wherever focus was.
        If Not CodeArea.IsFocused Then
            CodeArea.Focus()
        End If
        If e.Key = Key.T Then
            TestICReader.DoTest()
        End If
    End Sub

    Public Sub ICReader_CardRead(sender As Object, e As ICReader.CardReadEventArgs)
        Dim code As String = ""
        'UIDの場合はCardIDを表示する
        If _Wait Then
            Return
        End If
        ' The reader stays stopped until AddCode, a popup auto-close, or a repeat of the current
        ' card starts it again.
        _ICReader.Stop()
        If My.Settings.ICKey = "UID" Then
            code = e.CardID
        Else
            ' Picks the data of the first card type that equals the ICKey setting; with no match,
            ' code stays empty.
            For i As Integer = 0 To e.CardTypes.Length - 1
                If My.Settings.ICKey = e.CardTypes(i) Then
                    code = e.CardData(i)
                    Exit For
                End If
            Next
        End If
        'コードが正しくない場合
        If code = "" Then
            ' This popup closes itself after three seconds, and that close restarts the reader.
            Popup(Util.TranslateString("AddGuest_ReadNG"))
            Return
        End If

        CheckCode(code)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        If Not _Wait Then
            _WinCon.NotifyClick(Me, "Cancel")
        End If
    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        If Not _Wait Then
            _WinCon.NotifyClick(Me, "Next")
        End If
    End Sub

    Private Sub WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        ' Each branch clears _Wait before calling Popup, because the DelayClose tick only hides
        ' the popup and restarts the reader while _Wait is False.
        If e.ActionName = "CommError" Then
            _Wait = False
            Popup(Util.TranslateString("AddGuest_TryAgain"))
        ElseIf e.ActionName = "NoData" Then
            _Wait = False
            Popup(Util.TranslateString("AddGuest_Invalid"))
        ElseIf e.ActionName = "CodeMismatch" Then
            _Wait = False
            Popup(Util.TranslateString("AddGuest_Invalid"))
        ElseIf e.ActionName = "UsedSerial" Then
            _Wait = False
            Popup(Util.TranslateString("Coupon_AlreadyUsed"))
        ElseIf e.ActionName = "LockedByAnother" Then
            _Wait = False
            Popup(Util.TranslateString("AddGuest_Locked"))
        ElseIf e.ActionName = "GoToDesk" Then
            _Wait = False
            Popup("このリストバンドは" + vbCrLf + "フロントにてご精算ください", True) 'GoToDeskは後付けなのでMsgを追加せず定数でだす
        ElseIf e.ActionName = "CardOK" Then
            _Wait = False
            PopupBox.Visibility = Visibility.Hidden
            ' Uses _CurrentCardID, which CheckCode set before the lookup, along with the room
            ' number DataManager now holds for that card.
            AddCode(_CurrentCardID, DataManager.GetInstance.LatestRoomInfo.RoomNumber)
        End If
    End Sub

    Private Sub CheckCode(code As String)
        'operation timeout
        _LastOperated = Date.Now

        If _Wait Then
            Return
        End If
        ' A repeat of the card handled last just restarts the reader silently; any other known
        ' code gets the already-added message.
        If _UsedCodes.Contains(code) Then
            If _CurrentCardID = code Then
                _ICReader.Start()
            Else
                Popup(Util.TranslateString("AddGuest_AlreadyAdded"))
            End If
            Return
        End If

        ' Set before the limit check, so a rejected 31st code still becomes the current card ID.
        _CurrentCardID = code

        ' The first code needs no lookup because LatestRoomInfo already belongs to it.
        If _UsedCodes.Count = 0 Then
            AddCode(_CurrentCardID, DataManager.GetInstance().LatestRoomInfo.RoomNumber)
        Else
            'PM問い合わせ
            If _UsedCodes.Count = 30 Then
                Popup(Util.TranslateString("AddGuest_ReachedLimit"))
            Else
                ' The result arrives later through WinCon_WindowAction; the inquiring popup is
                ' shown with dontclose so it stays up until then.
                _Wait = True
                With DataManager.GetInstance()
                    .CardCode = code
                    ' Resets the discount code to 0 before each lookup.
                    .DiscountCode = 0
                    .UpdateCardInfo()
                End With


                Popup(Util.TranslateString("AddGuest_Inquiring"), True)
            End If
        End If

    End Sub

    Private Sub AddCode(card As String, room As String)
        With DataManager.GetInstance
            ' Starts the reader whether or not the card turns out to be new.
            _ICReader.Start()
            If Not _UsedCodes.Contains(card) Then
                _UsedCodes.Add(card)
                'When switched to group view, append already added guests.
                If .LatestRoomInfo.RoomInfoList IsNot Nothing Then
                    'As AddGuestsWindow's already added guests add already shown guests' codes of room group information screen.
                    'Remove self from previous guest information.
                    Dim otherRooms As New List(Of PMHost.RoomInfo)
                    For Each ri As PMHost.RoomInfo In .LatestRoomInfo.RoomInfoList
                        If ri.RoomNumber <> .LatestRoomInfo.RoomNumber Then
                            otherRooms.Add(ri)
                        End If
                    Next
                    _UsedCodesRoomInfo = otherRooms
                End If
                AddWristband(.LatestRoomInfo)
            End If
            ' Room numbers are kept once each, in the order they were first added.
            If Not _AddedNumbers.Contains(room) Then
                Logger.WriteTrace("Debug", "AddGuestsWindow: add {0}/{1}", card, room)
                _AddedNumbers.Add(room)
            End If

            UpdateListView(room, .LatestRoomInfo)
            ' The guest count is the sum of the four guest types in SummaryRoomInfo, not the
            ' number of codes added.
            GuestCount.Content = .SummaryRoomInfo.NumberOfGuestType1 + .SummaryRoomInfo.NumberOfGuestType2 +
                       .SummaryRoomInfo.NumberOfGuestType3 + .SummaryRoomInfo.NumberOfGuestType4
            If WindowController.GetUILanguage = "en" Then
                If GuestCount.Content.ToString.Trim() = "1" Then
                    en_person.Visibility = Windows.Visibility.Visible
                    en_people.Visibility = Windows.Visibility.Collapsed
                Else
                    en_person.Visibility = Windows.Visibility.Collapsed
                    en_people.Visibility = Windows.Visibility.Visible
                End If
            End If
            TotalBilled.Content = .SummaryRoomInfo.BilledAmount.ToString("#,0")
            ' Shows only the last five numbers, e.g. with 7 numbers Skip(2) leaves the 3rd to the
            ' 7th.
            NumberHistory.ItemsSource = _AddedNumbers.Skip(Math.Max(0, _AddedNumbers.Count() - 5))
        End With
    End Sub

    Private Sub AddWristband(ri As PMHost.RoomInfo)
        ' Only the newly added room keeps RoomCourseID 1, so it becomes the marked entry.
        For Each rin As PMHost.RoomInfo In _UsedCodesRoomInfo
            rin.RoomCourseID = 0
        Next
        ri.RoomCourseID = 1
        _UsedCodesRoomInfo.Add(ri)
        _RoomInfoIList = _UsedCodesRoomInfo.ToArray

        ' Jumps to the last page so the new entry is visible, e.g. 6 entries give (6-1)\5 = 1, the
        ' second page.
        _WristbandListViewMaxPage = (_UsedCodesRoomInfo.Count() - 1) \ WRISTBAND_LISTVIEW_ITEMS_PER_PAGE
        _WristbandListViewPage = _WristbandListViewMaxPage

        ' Clearing the selection raises SelectionChanged, which returns at once on a null item.
        WristbandListBox.SelectedItem = Nothing
        UpdateWristbandView()
    End Sub

    Private Sub UpdateListView(room As String, ri As PMHost.RoomInfo)
        'ページ番号 0からはじめる
        _ListViewPage = 0
        ' The tax row added below counts as one more entry, e.g. 8 items with no tax give 7\8 = 0
        ' (one page), while 8 items with outside tax give 9 entries and 8\8 = 1 (two pages).
        _ListViewMaxPage = (ri.Items.Count() - If(ri.OutsideTax = 0, 1, 0)) \ LISTVIEW_ITEMS_PER_PAGE
        CurPageLabel.Content = "1"
        MaxPageLabel.Content = (_ListViewMaxPage + 1).ToString()
        If ri.OutsideTax = 0 Then
            _Items = ri.Items
        Else
            Dim itemsWithTax As New List(Of PMHost.OrderItem)(ri.Items)
            itemsWithTax.Add(New PMHost.OrderItem With {.Name = "外税", .Price = ri.OutsideTax})
            _Items = itemsWithTax.ToArray()
        End If
        ' Always starts on the first page of up to eight entries.
        ListBox.DataContext = _Items.Where(Function(oi, idx) idx < LISTVIEW_ITEMS_PER_PAGE)
        GuestNumber.Content = room.Trim
        BilledAmount.Content = ri.BilledAmount.ToString("#,0")
    End Sub

    Private Sub UpdateWristbandView()
        ' The page button enable flags are exposed through an anonymous object set as the window's
        ' DataContext.
        DataContext = New With {
            .EnabledWristbandNextButton = (_WristbandListViewPage < _WristbandListViewMaxPage),
            .EnabledWristbandPrevButton = (_WristbandListViewPage > 0)
        }
        ' Takes the entries of the current page, e.g. page 1 shows indices 5 to 9.
        WristbandListBox.DataContext = _RoomInfoIList.Where(Function(ri, idx) idx >= WRISTBAND_LISTVIEW_ITEMS_PER_PAGE * _WristbandListViewPage AndAlso idx < WRISTBAND_LISTVIEW_ITEMS_PER_PAGE * _WristbandListViewPage + WRISTBAND_LISTVIEW_ITEMS_PER_PAGE)
    End Sub

    Private Sub Popup(msg As String, Optional dontclose As Boolean = False)
        'operation timeout
        _LastOperated = Date.Now

        PopupText.Text = msg
        PopupBox.Visibility = Visibility.Visible
        ' Popups shown with dontclose stay visible until another action hides them.
        If dontclose = False Then
            DelayClose()
        End If
    End Sub

    Private Sub DelayClose()
        Dim timer As New Threading.DispatcherTimer()
        ' A later popup replaces the token, so an older timer that fires afterwards leaves the
        ' newer popup alone.
        Dim token As Long = DateTime.Now.Ticks
        _CloseToken = token
        timer.Interval = New TimeSpan(0, 0, 3)
        AddHandler timer.Tick, Sub()
                                   ' While a lookup is pending the popup is left up; the reader is
                                   ' not restarted once the window is hidden.
                                   If Not _Wait AndAlso _CloseToken = token Then
                                       PopupBox.Visibility = Visibility.Hidden
                                       If Me.IsVisible Then _ICReader.Start()
                                   End If
                                   ' Each timer fires once only, whether or not it hid the popup.
                                   timer.Stop()
                               End Sub
        timer.Start()
    End Sub

    Private Sub PageDownButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PageDownButton.Click
        'operation timeout
        _LastOperated = Date.Now

        ' Pages are 0-based internally and shown 1-based in CurPageLabel.
        If _ListViewPage < _ListViewMaxPage Then
            _ListViewPage += 1
            CurPageLabel.Content = (_ListViewPage + 1).ToString()
            ListBox.DataContext = _Items.Where(Function(oi, idx) idx >= LISTVIEW_ITEMS_PER_PAGE * _ListViewPage AndAlso idx < LISTVIEW_ITEMS_PER_PAGE * _ListViewPage + LISTVIEW_ITEMS_PER_PAGE)
        End If
    End Sub

    Private Sub PageUpButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PageUpButton.Click
        'operation timeout
        _LastOperated = Date.Now

        If _ListViewPage > 0 Then
            _ListViewPage -= 1
            CurPageLabel.Content = (_ListViewPage + 1).ToString()
            ListBox.DataContext = _Items.Where(Function(oi, idx) idx >= LISTVIEW_ITEMS_PER_PAGE * _ListViewPage AndAlso idx < LISTVIEW_ITEMS_PER_PAGE * _ListViewPage + LISTVIEW_ITEMS_PER_PAGE)
        End If
    End Sub

    Private Sub CodeArea_KeyDown(sender As Object, e As KeyEventArgs) Handles CodeArea.KeyDown
        If e.Key = Key.Enter Then
            'operation timeout
            _LastOperated = Date.Now

            ' Only Enter submits; the box is cleared after every submission, even if CheckCode
            ' rejects the code.
            If CodeArea.Text <> "" Then
                CheckCode(CodeArea.Text.Trim())
                CodeArea.Text = ""
            End If
        End If
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        ' NonOperationTimeout is compared in seconds; each handled touch or read resets
        ' _LastOperated.
        If (Date.Now - _LastOperated).TotalSeconds >= My.Settings.NonOperationTimeout Then
            _WinCon.NotifyClick(Me, "Cancel")
        End If
    End Sub

    Private Sub NextButtonGif_MediaEnded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Restarts the animation at one second instead of zero, so the opening part plays only
        ' once.
        NextButtonGif.Position = New TimeSpan(0, 0, 1)
        NextButtonGif.Play()
    End Sub

    Private Sub WristbandNextButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles WristbandNextButton.Click
        'operation timeout
        _LastOperated = Date.Now

        If _WristbandListViewPage < _WristbandListViewMaxPage Then
            _WristbandListViewPage += 1
            UpdateWristbandView()
        End If
    End Sub

    Private Sub WristbandPrevButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles WristbandPrevButton.Click
        'operation timeout
        _LastOperated = Date.Now

        If _WristbandListViewPage > 0 Then
            _WristbandListViewPage -= 1
            UpdateWristbandView()
        End If
    End Sub

    Private Sub WristbandListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles WristbandListBox.SelectionChanged
        If WristbandListBox.SelectedItem Is Nothing Then Return
        ' The reader is paused and _Wait set while the displayed room is switched, so card reads
        ' and CheckCode are ignored during the switch.
        _Wait = True
        _ICReader.Stop()
        'operation timeout
        _LastOperated = Date.Now

        ' Moves the RoomCourseID 1 mark to the chosen room and shows its items, without changing
        ' the summary totals.
        For Each rin As PMHost.RoomInfo In _UsedCodesRoomInfo
            rin.RoomCourseID = 0
        Next
        Dim selectedRoomInfo As PMHost.RoomInfo = WristbandListBox.SelectedItem
        selectedRoomInfo.RoomCourseID = 1
        UpdateListView(selectedRoomInfo.RoomNumber, selectedRoomInfo)
        _Wait = False
        _ICReader.Start()
    End Sub
End Class
