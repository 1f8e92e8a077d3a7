' Lets the user set counts for up to four check-in options, plus a separate keypad value shown in
' NumberBox. The constructor hides the columns of options turned off in CheckinConfig and shows
' the per-member buttons. It also loads the four counts from the shared CheckinInfo and sums the
' four guest-type counts into a member total. Up/Down command requests change one count by 1, or
' by that member total, clamp it at 0 and raise PropertyChanged so bindings refresh. Next writes
' the counts back to CheckinInfo before notifying the WindowController, while Back notifies
' without saving.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class OptionAmountWindow
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Receives the "Next" and "Cancel" notifications from the navigation buttons.
    ''' </summary>
    Private _WinCon As WindowController

    Property Name1 As String
    Property Name2 As String
    Property Name3 As String
    Property Name4 As String

    Property Num1 As Integer
    Property Num2 As Integer
    Property Num3 As Integer
    Property Num4 As Integer

    ''' <summary>
    ''' Total guests across all four guest types, used as the step for options that apply per
    ''' member.
    ''' </summary>
    Dim _Member As Integer

    ''' <summary>
    ''' The setter copies the value into NumberBox directly and raises no PropertyChanged.
    ''' </summary>
    Property Value As Integer
        Set(ByVal value As Integer)
            _Value = value
            NumberBox.Content = value.ToString
        End Set
        Get
            Return _Value
        End Get
    End Property
    Dim _Value As Integer

    ''' <summary>
    ''' The command parameter names a direction and an option, with the direction as a prefix ("Up"
    ''' or "Down") and the option number as the last character.
    ''' </summary>
    Public Shared UpDownCommand As New System.Windows.Input.RoutedUICommand()

    Sub New(ByVal wincon As WindowController)
        InitializeComponent()

        _WinCon = wincon

        '列設定
        Dim actual As Integer = 4
        ' Children 1 to 3 of NumParent are options 2 to 4, and option 1 is never hidden. With
        ' options 2 and 4 off, actual ends at 2 columns.
        If Not CheckinConfig.UseOption2 Then
            NumParent.Children(1).Visibility = Windows.Visibility.Collapsed
            actual -= 1
        End If

        If Not CheckinConfig.UseOption3 Then
            NumParent.Children(2).Visibility = Windows.Visibility.Collapsed
            actual -= 1
        End If

        If Not CheckinConfig.UseOption4 Then
            NumParent.Children(3).Visibility = Windows.Visibility.Collapsed
            actual -= 1
        End If
        NumParent.Columns = actual

        'オプション名設定
        Name1 = CheckinConfig.OptionName1
        Name2 = CheckinConfig.OptionName2
        Name3 = CheckinConfig.OptionName3
        Name4 = CheckinConfig.OptionName4

        'メンバー適用ボタン
        ApplyMember1.Visibility = If(CheckinConfig.ApplyMemberOption1, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        ApplyMember2.Visibility = If(CheckinConfig.ApplyMemberOption2, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        ApplyMember3.Visibility = If(CheckinConfig.ApplyMemberOption3, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        ApplyMember4.Visibility = If(CheckinConfig.ApplyMemberOption4, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        ' With only one or two columns there is room to widen the box of each option that shows a
        ' per-member button.
        If actual <= 2 Then
            If ApplyMember1.Visibility = Windows.Visibility.Visible Then ViewBox1.Width = 530
            If ApplyMember2.Visibility = Windows.Visibility.Visible Then ViewBox2.Width = 530
            If ApplyMember3.Visibility = Windows.Visibility.Visible Then ViewBox3.Width = 530
            If ApplyMember4.Visibility = Windows.Visibility.Visible Then ViewBox4.Width = 530
        End If

        ' Counts are read here and again on Loaded, so the window shows whatever CheckinInfo holds
        ' when it appears.
        Dim checkin As PMHost.CheckinInfo = DataManager.GetInstance.CheckinInfo
        Num1 = checkin.Option1
        Num2 = checkin.Option2
        Num3 = checkin.Option3
        Num4 = checkin.Option4

        ' This is computed once in the constructor and is not refreshed on Loaded.
        _Member = checkin.NumberOfGuestType1 + checkin.NumberOfGuestType2 + checkin.NumberOfGuestType3 + checkin.NumberOfGuestType4
    End Sub

    Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num1Button.Click, Num2Button.Click, Num3Button.Click, Num4Button.Click, Num5Button.Click,
                                                                                 Num6Button.Click, Num7Button.Click, Num8Button.Click, Num9Button.Click, Num0Button.Click
        ' The button's Content must be a single digit string, or Parse throws.
        Dim num As Integer = Integer.Parse(CStr(DirectCast(sender, Button).Content))

        ' Allows at most two digits: 9 then 5 gives 95, and any further press is ignored because
        ' 95 is not below 10.
        If Value < 10 Then
            Me.Value = (Me.Value * 10) + num
        End If
    End Sub

    Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
        Me.Value = 0
    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        ' This is the only place the edited counts reach CheckinInfo.
        Dim checkin As PMHost.CheckinInfo = DataManager.GetInstance.CheckinInfo
        checkin.Option1 = Num1
        checkin.Option2 = Num2
        checkin.Option3 = Num3
        checkin.Option4 = Num4

        _WinCon.NotifyClick(Me, "Next")
    End Sub

    ''' <summary>
    ''' Re-reading here discards any counts that were changed but not saved with Next.
    ''' </summary>
    Private Sub NumberOfGuestWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim checkin As PMHost.CheckinInfo = DataManager.GetInstance.CheckinInfo
        Num1 = checkin.Option1
        Num2 = checkin.Option2
        Num3 = checkin.Option3
        Num4 = checkin.Option4
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        ' Leaves CheckinInfo untouched.
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub UpDownCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' An empty or missing parameter disables the command.
        If CStr(e.Parameter) = "" Then
            e.CanExecute = False
        Else
            Dim paramstr As String = CStr(e.Parameter)
            ' Only the last character is parsed, so "Up3" selects option 3 through index 2 of the
            ' array.
            Dim number As Integer = Integer.Parse(paramstr.Substring(paramstr.Length - 1, 1))
            Dim num As Integer = (New Integer() {Num1, Num2, Num3, Num4})(number - 1)

            ' Up is enabled while the count is below 99, and Down while it is above 0.
            If paramstr.StartsWith("Up") Then
                e.CanExecute = num < 99
            Else
                e.CanExecute = 0 < num
            End If
        End If
    End Sub

    Private Sub UpDownCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If CStr(e.Parameter) = "" Then Exit Sub

        Dim paramstr As String = CStr(e.Parameter)
        Dim number As Integer = Integer.Parse(paramstr.Substring(paramstr.Length - 1, 1))
        Dim amount As Integer = 0
        ' Chooses whether this option steps by one or by the whole member total.
        Dim applyMember As Boolean = (New Boolean() {CheckinConfig.ApplyMemberOption1, CheckinConfig.ApplyMemberOption2, CheckinConfig.ApplyMemberOption3, CheckinConfig.ApplyMemberOption4})(number - 1)

        If paramstr.StartsWith("Up") Then
            ' With 3 members and a per-member option at 2, Up gives 5, while Down gives
            ' Math.Max(0, -1) = 0.
            amount = If(applyMember, _Member, 1)
        ElseIf paramstr.StartsWith("Down") Then
            amount = -If(applyMember, _Member, 1)
        End If

        ' Num1 to Num4 are plain auto-properties, so the change event is raised here by name for
        ' bindings to refresh.
        Select Case number
            Case 1
                Me.Num1 = Math.Max(0, Me.Num1 + amount)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num1"))
            Case 2
                Me.Num2 = Math.Max(0, Me.Num2 + amount)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num2"))
            Case 3
                Me.Num3 = Math.Max(0, Me.Num3 + amount)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num3"))
            Case 4
                Me.Num4 = Math.Max(0, Me.Num4 + amount)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num4"))
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Raised only from UpDownCommand_Executed, never by the Num or Value setters.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
