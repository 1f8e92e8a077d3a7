' Loads the application's settings into the controls of a configuration window and writes each
' change back into My.Settings from that control's event handler; BackButton_Click then saves and
' closes. Count settings for each denomination are typed on an on-screen ten-key panel. A click
' handler picks the setting name for the pressed button, ShowTenkey resets the shared entry state
' and stores a callback, the digit buttons build the number, and confirming passes the number to
' the callback, which clamps it, relabels the button and stores it. Other handlers show or hide
' dependent rows, change the closing PIN, start the on-screen keyboard and write residual settings
' to the money unit.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ConfigWindow

	''' <summary>
	''' Number typed on the ten-key panel so far. ShowTenkey resets it to 0 and NumButtons_Click
	''' appends digits to it.
	''' </summary>
	Private _TenkeyValue As Integer = 0
	''' <summary>
	''' Suffix shown after the ten-key number. ShowTenkey sets it; priority buttons pass an empty
	''' suffix, so the display shows only the number.
	''' </summary>
	Private _TenkeyUnit As String = "枚"
	''' <summary>
	''' Callback registered by the click handler that opened the ten-key panel;
	''' NumConfirmButton_Click passes it the final number. Only one entry can be pending, so opening
	''' the panel again replaces the callback.
	''' </summary>
	Private _TenkeyAction As System.Action(Of Integer)

	''' <summary>
	''' Receives the previous redirection state through ptr, and that value must later be passed
	''' unchanged to Wow64RevertWow64FsRedirection.
	''' </summary>
	Private Declare Function Wow64DisableWow64FsRedirection Lib "kernel32.dll" _
		(ByRef ptr As IntPtr) As Boolean

	Private Declare Function Wow64RevertWow64FsRedirection Lib "kernel32.dll" _
		(ByVal ptr As IntPtr) As Boolean


	''' <summary>
	''' 釣銭保持設定のボタンに現在の設定内容を表示する.
	''' </summary>
	Private Sub UpdateButtons()
		' buttons and values are parallel arrays: entry i of each refers to the same setting, in
		' six groups of nine denominations. A new button needs its setting inserted at the same
		' position in values.
		Dim buttons = New Button() {
			Me.NearEnd1Button, Me.NearEnd5Button, Me.NearEnd10Button, Me.NearEnd50Button, Me.NearEnd100Button, Me.NearEnd500Button, Me.NearEnd1000Button, Me.NearEnd2000Button, Me.NearEnd5000Button,
			Me.NearFull1Button, Me.NearFull5Button, Me.NearFull10Button, Me.NearFull50Button, Me.NearFull100Button, Me.NearFull500Button, Me.NearFull1000Button, Me.NearFull2000Button, Me.NearFull5000Button,
			Me.StopLine1Button, Me.StopLine5Button, Me.StopLine10Button, Me.StopLine50Button, Me.StopLine100Button, Me.StopLine500Button, Me.StopLine1000Button, Me.StopLine2000Button, Me.StopLine5000Button,
			Me.StopFullLine1Button, Me.StopFullLine5Button, Me.StopFullLine10Button, Me.StopFullLine50Button, Me.StopFullLine100Button, Me.StopFullLine500Button, Me.StopFullLine1000Button, Me.StopFullLine2000Button, Me.StopFullLine5000Button,
			Me.MoneyLinkedResidualThreshold1Button, Me.MoneyLinkedResidualThreshold5Button, Me.MoneyLinkedResidualThreshold10Button, Me.MoneyLinkedResidualThreshold50Button, Me.MoneyLinkedResidualThreshold100Button, Me.MoneyLinkedResidualThreshold500Button, Me.MoneyLinkedResidualThreshold1000Button, Me.MoneyLinkedResidualThreshold5000Button, Me.MoneyLinkedResidualThreshold10000Button,
			Me.MoneyLinkedResidualPriority1Button, Me.MoneyLinkedResidualPriority5Button, Me.MoneyLinkedResidualPriority10Button, Me.MoneyLinkedResidualPriority50Button, Me.MoneyLinkedResidualPriority100Button, Me.MoneyLinkedResidualPriority500Button, Me.MoneyLinkedResidualPriority1000Button, Me.MoneyLinkedResidualPriority5000Button, Me.MoneyLinkedResidualPriority10000Button
		}

		With My.Settings
			Dim values = New Integer() {
				.MoneyWarnNearEmpty1Threshold, .MoneyWarnNearEmpty5Threshold, .MoneyWarnNearEmpty10Threshold, .MoneyWarnNearEmpty50Threshold, .MoneyWarnNearEmpty100Threshold, .MoneyWarnNearEmpty500Threshold, .MoneyWarnNearEmpty1000Threshold, .MoneyWarnNearEmpty2000Threshold, .MoneyWarnNearEmpty5000Threshold,
				.MoneyWarnNearFull1Threshold, .MoneyWarnNearFull5Threshold, .MoneyWarnNearFull10Threshold, .MoneyWarnNearFull50Threshold, .MoneyWarnNearFull100Threshold, .MoneyWarnNearFull500Threshold, .MoneyWarnNearFull1000Threshold, .MoneyWarnNearFull2000Threshold, .MoneyWarnNearFull5000Threshold,
				.MoneyWarnStop1, .MoneyWarnStop5, .MoneyWarnStop10, .MoneyWarnStop50, .MoneyWarnStop100, .MoneyWarnStop500, .MoneyWarnStop1000, .MoneyWarnStop2000, .MoneyWarnStop5000,
				.MoneyWarnStopFull1, .MoneyWarnStopFull5, .MoneyWarnStopFull10, .MoneyWarnStopFull50, .MoneyWarnStopFull100, .MoneyWarnStopFull500, .MoneyWarnStopFull1000, .MoneyWarnStopFull2000, .MoneyWarnStopFull5000,
				.MoneyLinkedResidualThreshold1, .MoneyLinkedResidualThreshold5, .MoneyLinkedResidualThreshold10, .MoneyLinkedResidualThreshold50, .MoneyLinkedResidualThreshold100, .MoneyLinkedResidualThreshold500, .MoneyLinkedResidualThreshold1000, .MoneyLinkedResidualThreshold5000, .MoneyLinkedResidualThreshold10000,
				.MoneyLinkedResidualPriority1, .MoneyLinkedResidualPriority5, .MoneyLinkedResidualPriority10, .MoneyLinkedResidualPriority50, .MoneyLinkedResidualPriority100, .MoneyLinkedResidualPriority500, .MoneyLinkedResidualPriority1000, .MoneyLinkedResidualPriority5000, .MoneyLinkedResidualPriority10000
			}

			' Labels default to しない for the warning groups and to 0枚 for both residual groups. A
			' positive value is shown with thousands separators, plus 枚 except on priority
			' buttons: a near-empty value of 1500 shows 1,500枚, and a priority of 3 shows 3. Zero
			' or a negative value keeps the default label.
			For i = 0 To buttons.Length - 1
				Dim text As String = "しない"
				If buttons(i).Name.Contains("MoneyLinkedResidual") Then
					text = "0枚"
				End If
				If values(i) > 0 Then text = values(i).ToString("#,0") + If(buttons(i).Name.Contains("Priority"), "", "枚")
				buttons(i).Content = text
			Next
		End With
	End Sub

	''' <summary>
	''' Fills the controls from My.Settings. Assigning SelectedIndex or SelectedItem here can raise
	''' the matching SelectionChanged handler, which writes the chosen item's value back into
	''' My.Settings. Each index formula below must therefore land on the item equal to the stored
	''' value.
	''' </summary>
	Private Sub ConfigWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
		UpdateButtons()

		Me.CheckOutReceipt.Visibility = Windows.Visibility.Collapsed

		' The combo index is the number of hours: a stored 04:00 parses to 4 hours and selects
		' item 4. DateChangeTime_SelectionChanged stores the item's text, so that text must be
		' readable by TimeSpan.Parse.
		Me.DateChangeTime.SelectedIndex = CInt(TimeSpan.Parse(My.Settings.DateChangeTime).TotalHours)

		Me.PrintZeroYenReceipt.IsChecked = My.Settings.PrintZeroYenReceipt
		Me.PrintGateTicketFirst.SelectedIndex = If(My.Settings.PrintGateTicketFirst, 0, 1)
		Me.ShowReceiptCounts.IsChecked = My.Settings.ShowReceiptCounts
		' Timeouts are stored in seconds, and the formula treats item k as (k + 1) × 10 seconds:
		' 30 gives CInt(3) - 1 = index 2. A value of 0 gives -1, which Math.Max clamps to index 0.
		Me.ReceiptButtonTimeout.SelectedIndex = Math.Max(0, CInt(My.Settings.ReceiptButtonTimeout / 10) - 1)
		Me.AutoPrintReceipt.IsChecked = My.Settings.AutoPrintReceipt
		' Here the stored seconds are used directly as the index, so item n must read n秒 for the
		' selection to match what the handler stored.
		Me.CompletedWindowTimeout.SelectedIndex = My.Settings.CompletedWindowTimeout
		' Both idle timeouts use the same (k + 1) × 10 mapping as ReceiptButtonTimeout.
		Me.NonOperationTimeout.SelectedIndex = Math.Max(0, CInt(My.Settings.NonOperationTimeout / 10) - 1)
		Me.CINonOperationTimeout.SelectedIndex = Math.Max(0, CInt(My.Settings.CINonOperationTimeout / 10) - 1)
		Me.Open24Hrs.IsChecked = My.Settings.Open24Hrs

		Me.ReceiptAd1Messages.Text = My.Settings.ReceiptAd1Messages
		Me.ReceiptAd2Messages.Text = My.Settings.ReceiptAd2Messages
		Me.ReceiptAd3Messages.Text = My.Settings.ReceiptAd3Messages
		Me.ReceiptHeaderMessages.Text = My.Settings.ReceiptHeaderMessages
		Me.ReceiptFooterMessages.Text = My.Settings.ReceiptFooterMessages

		' Index 0 means the stamp-duty marking is printed and 1 means it is not;
		' DutyStamp_SelectionChanged uses the same mapping.
		Me.DutyStamp.SelectedIndex = If(My.Settings.PrintStampDutyMarking, 0, 1)
		' N0 shows the threshold with separators, so 12000 is displayed as 12,000.
		Me.DutyThreshold.Text = My.Settings.StampDutyThreshold.ToString("N0")
		Me.DutyStampFormat.Text = My.Settings.StampDutyFormat

		Me.MoneyLinkedResidualAmountTextBox.Text = My.Settings.MoneyLinkedResidualAmount.ToString("N0")

		' The booking-margin pickers appear only when SelectBusinessType is also on. The separate
		' check-in idle-timeout row and the relabeled checkout timeout appear whenever UseCheckIn
		' is on.
		If My.Settings.UseCheckIn Then
			If My.Settings.SelectBusinessType Then
				CheckInOption.Visibility = Windows.Visibility.Visible

				' The items must exist before SelectedItem can match them. Margins are stored as
				' four characters in HHMM form: 0130 selects hour 01 and minute 30, and a minute
				' outside the five-minute list leaves the minute unselected. The hour is set while
				' the minute is still unselected, so the SelectionChanged guards return instead of
				' storing half a value.
				SetTimeComboBox(BookingLeaveMarginHour, BookingLeaveMarginMin)
				SetTimeComboBox(BookingMarginHour, BookingMarginMin)
				BookingLeaveMarginHour.SelectedItem = My.Settings.BookingLeaveMargin.Substring(0, 2)
				BookingLeaveMarginMin.SelectedItem = My.Settings.BookingLeaveMargin.Substring(2, 2)
				BookingMarginHour.SelectedItem = My.Settings.BookingMargin.Substring(0, 2)
				BookingMarginMin.SelectedItem = My.Settings.BookingMargin.Substring(2, 2)
			End If

			NonOperationTimeoutLabel.Content = "無操作の待機時間（会計）"
			' A row height of 1* makes the row take space, and a height of 0* hides it, as done
			' for DutyStampFormatGrid below.
			CINonOperationTimeoutGrid.Height = New GridLength(1, GridUnitType.Star)
		End If

		If My.Settings.PrintGateTickets Then
			PrintGateTicketFirstGrid.Height = New GridLength(1, GridUnitType.Star)
		End If

		' Only the visible case is set here; AutoPrintReceipt_Click switches the row later.
		If Not My.Settings.AutoPrintReceipt Then
			ReceiptButtonTimeoutGrid.Visibility = Windows.Visibility.Visible
		End If
		If Not My.Settings.PrintStampDutyMarking Then
			DutyStampFormatGrid.Height = New GridLength(0, GridUnitType.Star)
		End If

		' The capacity table is indexed by denomination value.
		' MoneyLinkedResidualThresholdButtons_Click reads the same table for its upper bound.
		Dim limit = DeviceManager.GetMoneyUnit().GetCapacityLimit()
		Me.Limit50000.Content = limit(5000).ToString() + "枚"
		Me.Limit1000.Content = limit(1000).ToString() + "枚"
		Me.Limit500.Content = limit(500).ToString() + "枚"
		Me.Limit100.Content = limit(100).ToString() + "枚"
		Me.Limit50.Content = limit(50).ToString() + "枚"
		Me.Limit10.Content = limit(10).ToString() + "枚"
		Me.Limit5.Content = limit(5).ToString() + "枚"
		Me.Limit1.Content = limit(1).ToString() + "枚"
	End Sub

	''' <summary>
	''' The handlers change My.Settings only in memory. This is the only Save call in the class, so
	''' nothing else here persists those changes.
	''' </summary>
	Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
		My.Settings.Save()
		Me.Close()
	End Sub

	''' <summary>
	''' Opens the ten-key panel for a warning-count button. The callback labels the button, with 0
	''' shown as しない, and stores the number under the setting name at the button's position. For
	''' that reason names must stay in the same order as buttons.
	''' </summary>
	Private Sub NearEmptyButtons_Click(sender As Object, e As RoutedEventArgs) Handles NearEnd5000Button.Click, NearEnd2000Button.Click, NearEnd1000Button.Click, NearEnd500Button.Click, NearEnd100Button.Click, NearEnd50Button.Click, NearEnd10Button.Click, NearEnd5Button.Click, NearEnd1Button.Click, NearFull5000Button.Click, NearFull2000Button.Click, NearFull1000Button.Click, NearFull500Button.Click, NearFull100Button.Click, NearFull50Button.Click, NearFull10Button.Click, NearFull5Button.Click, NearFull1Button.Click, StopLine5000Button.Click, StopLine2000Button.Click, StopLine1000Button.Click, StopLine500Button.Click, StopLine100Button.Click, StopLine50Button.Click, StopLine10Button.Click, StopLine5Button.Click, StopLine1Button.Click, StopFullLine5000Button.Click, StopFullLine2000Button.Click, StopFullLine1000Button.Click, StopFullLine500Button.Click, StopFullLine100Button.Click, StopFullLine50Button.Click, StopFullLine10Button.Click, StopFullLine5Button.Click, StopFullLine1Button.Click
		Dim button = CType(sender, Button)

		Dim index = Integer.Parse(System.Text.RegularExpressions.Regex.Match(button.Name, "^\w+(\d+)").Groups(1).Value)
		Dim names = New String() {
			"MoneyWarnNearEmpty1Threshold", "MoneyWarnNearEmpty5Threshold", "MoneyWarnNearEmpty10Threshold", "MoneyWarnNearEmpty50Threshold", "MoneyWarnNearEmpty100Threshold", "MoneyWarnNearEmpty500Threshold", "MoneyWarnNearEmpty1000Threshold", "MoneyWarnNearEmpty2000Threshold", "MoneyWarnNearEmpty5000Threshold",
			"MoneyWarnNearFull1Threshold", "MoneyWarnNearFull5Threshold", "MoneyWarnNearFull10Threshold", "MoneyWarnNearFull50Threshold", "MoneyWarnNearFull100Threshold", "MoneyWarnNearFull500Threshold", "MoneyWarnNearFull1000Threshold", "MoneyWarnNearFull2000Threshold", "MoneyWarnNearFull5000Threshold",
			"MoneyWarnStop1", "MoneyWarnStop5", "MoneyWarnStop10", "MoneyWarnStop50", "MoneyWarnStop100", "MoneyWarnStop500", "MoneyWarnStop1000", "MoneyWarnStop2000", "MoneyWarnStop5000",
			"MoneyWarnStopFull1", "MoneyWarnStopFull5", "MoneyWarnStopFull10", "MoneyWarnStopFull50", "MoneyWarnStopFull100", "MoneyWarnStopFull500", "MoneyWarnStopFull1000", "MoneyWarnStopFull2000", "MoneyWarnStopFull5000"
		}
		Dim buttons = New Button() {
			Me.NearEnd1Button, Me.NearEnd5Button, Me.NearEnd10Button, Me.NearEnd50Button, Me.NearEnd100Button, Me.NearEnd500Button, Me.NearEnd1000Button, Me.NearEnd2000Button, Me.NearEnd5000Button,
			Me.NearFull1Button, Me.NearFull5Button, Me.NearFull10Button, Me.NearFull50Button, Me.NearFull100Button, Me.NearFull500Button, Me.NearFull1000Button, Me.NearFull2000Button, Me.NearFull5000Button,
			Me.StopLine1Button, Me.StopLine5Button, Me.StopLine10Button, Me.StopLine50Button, Me.StopLine100Button, Me.StopLine500Button, Me.StopLine1000Button, Me.StopLine2000Button, Me.StopLine5000Button,
			Me.StopFullLine1Button, Me.StopFullLine5Button, Me.StopFullLine10Button, Me.StopFullLine50Button, Me.StopFullLine100Button, Me.StopFullLine500Button, Me.StopFullLine1000Button, Me.StopFullLine2000Button, Me.StopFullLine5000Button
		}

		' The lambda captures button, buttons and names, so the value it stores belongs to the
		' button that opened the panel.
		ShowTenkey(
			Sub(v As Integer)
				If v > 0 Then
					button.Content = v.ToString("#,0") + "枚"
				Else
					button.Content = "しない"
				End If
				' IndexOf compares references, so the button must be one of the listed fields. For
				' example, i = 0 is NearEnd1Button and maps to MoneyWarnNearEmpty1Threshold.
				Dim i = Array.IndexOf(buttons, button)
				If i >= 0 AndAlso names(i) <> "" Then
					My.Settings(names(i)) = v
				End If
			End Sub)
	End Sub

	''' <summary>
	''' Follows the same flow as NearEmptyButtons_Click but with bounds. Priority buttons accept 1
	''' to 10 with no suffix, and threshold buttons accept 0 up to the unit's capacity for their
	''' denomination.
	''' </summary>
	Private Sub MoneyLinkedResidualThresholdButtons_Click(sender As Object, e As RoutedEventArgs) Handles MoneyLinkedResidualThreshold1Button.Click, MoneyLinkedResidualThreshold5Button.Click, MoneyLinkedResidualThreshold10Button.Click, MoneyLinkedResidualThreshold50Button.Click, MoneyLinkedResidualThreshold100Button.Click, MoneyLinkedResidualThreshold500Button.Click, MoneyLinkedResidualThreshold1000Button.Click, MoneyLinkedResidualThreshold5000Button.Click, MoneyLinkedResidualThreshold10000Button.Click, MoneyLinkedResidualPriority1Button.Click, MoneyLinkedResidualPriority5Button.Click, MoneyLinkedResidualPriority10Button.Click, MoneyLinkedResidualPriority50Button.Click, MoneyLinkedResidualPriority100Button.Click, MoneyLinkedResidualPriority500Button.Click, MoneyLinkedResidualPriority1000Button.Click, MoneyLinkedResidualPriority5000Button.Click, MoneyLinkedResidualPriority10000Button.Click
		Dim button = DirectCast(sender, Button)

		Dim index = Integer.Parse(System.Text.RegularExpressions.Regex.Match(button.Name, "^\w+(\d+)").Groups(1).Value)
		Dim names = New String() {
			"MoneyLinkedResidualThreshold1", "MoneyLinkedResidualThreshold5", "MoneyLinkedResidualThreshold10", "MoneyLinkedResidualThreshold50", "MoneyLinkedResidualThreshold100", "MoneyLinkedResidualThreshold500", "MoneyLinkedResidualThreshold1000", "MoneyLinkedResidualThreshold5000", "MoneyLinkedResidualThreshold10000",
			"MoneyLinkedResidualPriority1", "MoneyLinkedResidualPriority5", "MoneyLinkedResidualPriority10", "MoneyLinkedResidualPriority50", "MoneyLinkedResidualPriority100", "MoneyLinkedResidualPriority500", "MoneyLinkedResidualPriority1000", "MoneyLinkedResidualPriority5000", "MoneyLinkedResidualPriority10000"
		}
		Dim buttons = New Button() {
			Me.MoneyLinkedResidualThreshold1Button, Me.MoneyLinkedResidualThreshold5Button, Me.MoneyLinkedResidualThreshold10Button, Me.MoneyLinkedResidualThreshold50Button, Me.MoneyLinkedResidualThreshold100Button, Me.MoneyLinkedResidualThreshold500Button, Me.MoneyLinkedResidualThreshold1000Button, Me.MoneyLinkedResidualThreshold5000Button, Me.MoneyLinkedResidualThreshold10000Button,
			Me.MoneyLinkedResidualPriority1Button, Me.MoneyLinkedResidualPriority5Button, Me.MoneyLinkedResidualPriority10Button, Me.MoneyLinkedResidualPriority50Button, Me.MoneyLinkedResidualPriority100Button, Me.MoneyLinkedResidualPriority500Button, Me.MoneyLinkedResidualPriority1000Button, Me.MoneyLinkedResidualPriority5000Button, Me.MoneyLinkedResidualPriority10000Button
		}

		Dim max As Integer = 999
		Dim min As Integer = 0
		Dim suffix As String = "枚"

		If button.Name.Contains("MoneyLinkedResidualPriority") Then
			max = 10
			min = 1
			suffix = ""
		Else
			If button.Name.Contains("MoneyLinkedResidualThreshold") Then
				' The digits in the name give the denomination:
				' MoneyLinkedResidualThreshold500Button yields 500, which is then looked up in the
				' capacity table to get the maximum.
				Dim index2 = CInt(New String(button.Name.Where(Function(c) Char.IsDigit(c)).ToArray()))
				max = DeviceManager.GetMoneyUnit().GetCapacityLimit()(index2)
			End If
		End If

		ShowTenkey(
			Sub(v As Integer)
				' Out-of-range entries are clamped rather than rejected. A priority of 0 becomes 1
				' and 15 becomes 10; a threshold of 250 against a capacity of 100 becomes 100. The
				' clamped value is both displayed and stored.
				If v >= min Then
					If v > max Then
						v = max
					End If
					button.Content = v.ToString("#,0") + suffix
				ElseIf v < min Then
					v = min
					button.Content = v.ToString("#,0") + suffix
				End If

				Dim i = Array.IndexOf(buttons, button)
				If i >= 0 AndAlso names(i) <> "" Then
					My.Settings(names(i)) = v
				End If
			End Sub, min, suffix)
	End Sub

	''' <summary>
	''' Prepares the shared ten-key state for a new entry: it resets the number to 0, sets the
	''' suffix shown after it, and registers the callback that NumConfirmButton_Click will invoke.
	''' </summary>
	Private Sub ShowTenkey(finish As System.Action(Of Integer), Optional MinNum As Integer = 0, Optional Unit As String = "枚")
		_TenkeyUnit = Unit
		TenkeyText.Text = "0" + Unit
		_TenkeyValue = 0

		Tenkey.Visibility = Windows.Visibility.Visible

		_TenkeyAction = finish

	End Sub
	''' <summary>
	''' Hides the panel but keeps its layout space. It does not touch _TenkeyAction or the entered
	''' value; the next ShowTenkey resets them.
	''' </summary>
	Private Sub EndTenkey()
		Tenkey.Visibility = Windows.Visibility.Hidden
	End Sub

	Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num1Button.Click, Num2Button.Click, Num3Button.Click, Num4Button.Click, Num5Button.Click, Num6Button.Click, Num7Button.Click, Num8Button.Click, Num9Button.Click, Num0Button.Click
		' Each digit button carries its digit as its content text.
		Dim num = Integer.Parse(CStr(CType(sender, Button).Content))
		' Digits are appended only while the value is below 1000, so entry stops at four digits.
		' Pressing 1, 2, 3, 4, 5 gives 1, 12, 123 and 1234, and the 5 is ignored; the largest
		' reachable value is 9999.
		If _TenkeyValue < 1000 Then _TenkeyValue = _TenkeyValue * 10 + num
		TenkeyText.Text = _TenkeyValue.ToString() + _TenkeyUnit
	End Sub

	''' <summary>
	''' Cancelling skips the callback, so the setting and the button label stay as they were.
	''' </summary>
	Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
		EndTenkey()
	End Sub

	Private Sub NumConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles NumConfirmButton.Click
		' ShowTenkey must have run first so that _TenkeyAction is set. Any clamping happens inside
		' the callback, not here.
		_TenkeyAction.Invoke(_TenkeyValue)
		EndTenkey()
	End Sub

	Private Sub AutoPrintReceipt_Click(sender As Object, e As RoutedEventArgs) Handles AutoPrintReceipt.Click
		' GetValueOrDefault turns an indeterminate check state into False.
		My.Settings.AutoPrintReceipt = AutoPrintReceipt.IsChecked.GetValueOrDefault()
		If My.Settings.AutoPrintReceipt Then
			Me.ReceiptButtonTimeoutGrid.Visibility = Windows.Visibility.Hidden
		Else
			Me.ReceiptButtonTimeoutGrid.Visibility = Windows.Visibility.Visible
		End If
	End Sub

	Private Sub DutyStamp_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles DutyStamp.SelectionChanged
		' The format row is shown or hidden by setting its height to 1* or 0*, not through
		' Visibility.
		My.Settings.PrintStampDutyMarking = Me.DutyStamp.SelectedIndex = 0
		If Me.DutyStamp.SelectedIndex = 0 Then
			Me.DutyStampFormatGrid.Height = New GridLength(1, GridUnitType.Star)
		Else
			Me.DutyStampFormatGrid.Height = New GridLength(0, GridUnitType.Star)
		End If
	End Sub
	Private Sub DutyThreshold_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles DutyThreshold.PreviewKeyDown, MoneyLinkedResidualAmountTextBox.PreviewKeyDown
		' Accepts the top-row and numeric-pad digit keys plus Back, Left, Right, Delete and Tab.
		' Marking any other key Handled stops the TextBox from receiving it. The range checks rely
		' on D0 to D9 and NumPad0 to NumPad9 being consecutive values in the Key enumeration.
		If e.Key < Key.D0 OrElse Key.D9 < e.Key Then
			If e.Key < Key.NumPad0 OrElse Key.NumPad9 < e.Key Then
				If e.Key <> Key.Back AndAlso e.Key <> Key.Right AndAlso e.Key <> Key.Left AndAlso e.Key <> Key.Delete AndAlso e.Key <> Key.Tab Then
					e.Handled = True
				End If
			End If
		End If
	End Sub

	Private Sub DutyThreshold_LostFocus(sender As Object, e As RoutedEventArgs) Handles DutyThreshold.LostFocus
		' An emptied box is stored as 0.
		If Me.DutyThreshold.Text = "" Then
			Me.DutyThreshold.Text = "0"
		End If
		' Commas from the N0 display are removed first, e.g. "12,000" becomes 12000. A number
		' beyond the Integer range keeps the stored value, which is shown again in the box.
		Dim text = Me.DutyThreshold.Text.Replace(",", "")
		Try
			My.Settings.StampDutyThreshold = CInt(text)
		Catch ex As OverflowException
			text = My.Settings.StampDutyThreshold.ToString()
		End Try
		Dim value As Double
		' Reformatting with N0 adds the separators back, so a typed 12000 is displayed as 12,000.
		If Double.TryParse(text, value) Then
			Me.DutyThreshold.Text = value.ToString("N0")
		End If
	End Sub

	''' <summary>
	''' Applies the same steps as DutyThreshold_LostFocus to MoneyLinkedResidualAmount. An empty box
	''' becomes 0, commas are dropped, an overflowing number restores the stored value, and the box
	''' is reformatted with separators.
	''' </summary>
	Private Sub MoneyLinkedResidualAmountTextBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles MoneyLinkedResidualAmountTextBox.LostFocus
		If Me.MoneyLinkedResidualAmountTextBox.Text = "" Then
			Me.MoneyLinkedResidualAmountTextBox.Text = "0"
		End If
		Dim text = Me.MoneyLinkedResidualAmountTextBox.Text.Replace(",", "")
		Try
			My.Settings.MoneyLinkedResidualAmount = CInt(text)
		Catch ex As OverflowException
			text = My.Settings.MoneyLinkedResidualAmount.ToString()
		End Try
		Dim value As Double
		If Double.TryParse(text, value) Then
			Me.MoneyLinkedResidualAmountTextBox.Text = value.ToString("N0")
		End If
	End Sub

	Private Sub DutyStampFormat_LostFocus(sender As Object, e As RoutedEventArgs) Handles DutyStampFormat.LostFocus
		My.Settings.StampDutyFormat = Me.DutyStampFormat.Text
	End Sub

	Private Sub PrintZeroYenReceiptCheckBox_Click(sender As Object, e As RoutedEventArgs) Handles PrintZeroYenReceipt.Click
		My.Settings.PrintZeroYenReceipt = Me.PrintZeroYenReceipt.IsChecked.GetValueOrDefault()
	End Sub

	Private Sub PrintGateTicketFirst_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles PrintGateTicketFirst.SelectionChanged
		' Index 0 means the gate ticket is printed first, matching the mapping used when the
		' window loads.
		My.Settings.PrintGateTicketFirst = Me.PrintGateTicketFirst.SelectedIndex = 0
	End Sub

	Private Sub ShowReceiptCounts_Click(sender As Object, e As RoutedEventArgs) Handles ShowReceiptCounts.Click
		My.Settings.ShowReceiptCounts = Me.ShowReceiptCounts.IsChecked.GetValueOrDefault()
	End Sub

	Private Sub ReceiptButtonTimeout_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ReceiptButtonTimeout.SelectionChanged
		' Items are ComboBoxItems whose text is a number of seconds followed by 秒, so 30秒 stores
		' 30. Item text in any other form makes Integer.Parse throw.
		My.Settings.ReceiptButtonTimeout = Integer.Parse(CType(Me.ReceiptButtonTimeout.SelectedItem, ComboBoxItem).Content.ToString().Replace("秒", ""))
	End Sub

	Private Sub CompletedWindowTimeout_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CompletedWindowTimeout.SelectionChanged
		My.Settings.CompletedWindowTimeout = Integer.Parse(CType(Me.CompletedWindowTimeout.SelectedItem, ComboBoxItem).Content.ToString().Replace("秒", ""))
	End Sub

	Private Sub NonOperationTimeout_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles NonOperationTimeout.SelectionChanged
		My.Settings.NonOperationTimeout = Integer.Parse(CType(Me.NonOperationTimeout.SelectedItem, ComboBoxItem).Content.ToString().Replace("秒", ""))
	End Sub

	Private Sub CINonOperationTimeout_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CINonOperationTimeout.SelectionChanged
		My.Settings.CINonOperationTimeout = Integer.Parse(CType(Me.CINonOperationTimeout.SelectedItem, ComboBoxItem).Content.ToString().Replace("秒", ""))
	End Sub

	Private Sub DateChangeTime_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles DateChangeTime.SelectionChanged
		' Stores the item's text unchanged; ConfigWindow_Loaded parses it with TimeSpan.Parse and
		' uses the hour count as the index.
		My.Settings.DateChangeTime = CType(Me.DateChangeTime.SelectedItem, ComboBoxItem).Content.ToString()
	End Sub

	''' <summary>
	''' Each message box is stored when it loses focus, not on every keystroke.
	''' </summary>
	Private Sub ReceiptAd1Messages_LostFocus(sender As Object, e As RoutedEventArgs) Handles ReceiptAd1Messages.LostFocus
		My.Settings.ReceiptAd1Messages = Me.ReceiptAd1Messages.Text
	End Sub

	Private Sub ReceiptAd2Messages_LostFocus(sender As Object, e As RoutedEventArgs) Handles ReceiptAd2Messages.LostFocus
		My.Settings.ReceiptAd2Messages = Me.ReceiptAd2Messages.Text
	End Sub

	Private Sub ReceiptAd3Messages_LostFocus(sender As Object, e As RoutedEventArgs) Handles ReceiptAd3Messages.LostFocus
		My.Settings.ReceiptAd3Messages = Me.ReceiptAd3Messages.Text
	End Sub

	Private Sub ReceiptHeaderMessages_LostFocus(sender As Object, e As RoutedEventArgs) Handles ReceiptHeaderMessages.LostFocus
		My.Settings.ReceiptHeaderMessages = Me.ReceiptHeaderMessages.Text
	End Sub

	Private Sub ReceiptFooterMessagesCI_LostFocus(sender As Object, e As RoutedEventArgs) Handles ReceiptFooterMessages.LostFocus
		My.Settings.ReceiptFooterMessages = Me.ReceiptFooterMessages.Text
	End Sub

	Private Sub Open24Hrs_Click(sender As Object, e As RoutedEventArgs) Handles Open24Hrs.Click
		My.Settings.Open24Hrs = Me.Open24Hrs.IsChecked.GetValueOrDefault()
	End Sub

	Private Sub ClosingPinButton_Click(sender As Object, e As RoutedEventArgs) Handles ClosingPinButton.Click
		Dim pin As String

		' The stored PIN must match before a new one is requested. An empty new PIN leaves the old
		' one in place with no message, and the change reaches disk only when BackButton_Click
		' saves.
		pin = PinWindow.ShowPinInput("現在の暗証番号を入力してください")

		If My.Settings.ClosingPassword = pin Then
			Dim newpin = PinWindow.ShowPinInput("新しい暗証番号を入力してください")
			If newpin <> "" Then
				My.Settings.ClosingPassword = newpin
				MessageWindow.ShowMessage("暗証番号を変更しました。")
			End If
		Else
			MessageWindow.ShowMessage("暗証番号が一致しません。")
		End If
	End Sub

	Private Sub BookingLeaveMargin_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles BookingLeaveMarginHour.SelectionChanged, BookingLeaveMarginMin.SelectionChanged
		' Either picker rebuilds the HHMM string from both pickers. While the minute picker has no
		' selection, as during loading, nothing is stored.
		If BookingLeaveMarginMin.SelectedItem Is Nothing Then
			Return
		End If
		My.Settings.BookingLeaveMargin = BookingLeaveMarginHour.SelectedItem.ToString() & BookingLeaveMarginMin.SelectedItem.ToString()
	End Sub

	Private Sub BookingMargin_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles BookingMarginHour.SelectionChanged, BookingMarginMin.SelectionChanged
		If BookingMarginMin.SelectedItem Is Nothing Then
			Return
		End If
		My.Settings.BookingMargin = BookingMarginHour.SelectedItem.ToString() & BookingMarginMin.SelectedItem.ToString()
	End Sub

	''' <summary>
	''' Adds hour items 00 to 23 and minute items 00, 05, up to 55 as two-digit strings, matching
	''' the HHMM form of the booking-margin settings. Each call adds items again, so each pair is
	''' filled only once.
	''' </summary>
	Private Sub SetTimeComboBox(Hour As ComboBox, Min As ComboBox)
		Dim listHour = New List(Of String)
		For i = 0 To 23
			Hour.Items.Add(i.ToString("D2"))
		Next
		For i = 0 To 11
			Min.Items.Add((i * 5).ToString("D2"))
		Next
	End Sub

	''' <summary>
	''' On 64-bit Windows, a 32-bit process asking for System32 is redirected to SysWOW64.
	''' Redirection is turned off around Process.Start so osk.exe is looked up in the real System32,
	''' and Finally restores the saved state even if starting fails.
	''' </summary>
	Private Sub OskStartButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles OskStartButton.Click
		Dim value As IntPtr = IntPtr.Zero
		Try
			Wow64DisableWow64FsRedirection(value)
			Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.System) + "\osk.exe")
		Finally
			Wow64RevertWow64FsRedirection(value)
		End Try
	End Sub

	''' <summary>
	''' After confirmation, writes the residual settings to the money unit. Only the money-unit type
	''' that offers MoneyLinkedResidualWrite supports this; for any other type the method returns
	''' without a message.
	''' </summary>
	Private Sub SendMoneyMoneyLinkedResidualThresholdSettingButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SendMoneyMoneyLinkedResidualThresholdSettingButton.Click
		If Not ConfirmWindow.ShowConfirm("釣銭機へ残置設定を書き込みます", "はい", "いいえ") Then
			Return
		End If

		Dim money = DeviceManager.GetMoneyUnit()
		If TypeOf money IsNot GloryMoneyUnit Then
			Return
		End If

		Dim glory = DirectCast(money, GloryMoneyUnit)
		' The write reports success as a Boolean, and each outcome shows its own message.
		If glory.MoneyLinkedResidualWrite() = True Then
			MessageWindow.ShowMessage("設定の書き込みが完了しました")
		Else
			MessageWindow.ShowMessage("設定の書き込みに失敗しました。釣銭機の接続や設定値が正しいか確認してください。")
		End If
	End Sub
End Class
