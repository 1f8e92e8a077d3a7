' Lets the user set how many guests of each of up to four guest types are checking in, then
' reports Next or Cancel to the window controller. Counts are copied from the shared check-in data
' when the window is built and again on Loaded. They change in steps of one through the Up/Down
' command and are written back only when Next is pressed with at least one positive count. When
' business-type selection is on, Next also stores a receipt time limit, taken as the earliest
' limit among the guest types that have guests. A keypad builds a separate two-digit Value shown
' in NumberBox.
Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class NumberOfGuestWindow
    Inherits Window
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Shared command whose parameter is "Up" or "Down" followed by the guest type digit, handled
    ''' by UpDownCommand_CanExecute and UpDownCommand_Executed below.
    ''' </summary>
    Public Shared UpDownCommand As New RoutedUICommand()

    ''' <summary>
    ''' Controller that receives "Next" or "Cancel" from this window.
    ''' </summary>
    Private _WinCon As WindowController
    Public Property Name1 As String
    Public Property Name2 As String
    Public Property Name3 As String
    Public Property Name4 As String
    Public Property Num1 As Integer
    Public Property Num2 As Integer
    Public Property Num3 As Integer
    Public Property Num4 As Integer
    ''' <summary>
    ''' The large layout uses 370 wide and 220 high for names, otherwise 350 and 120.
    ''' </summary>
    Public Property GridWidth As Double = If(My.Settings.NumberOfGuestBigSize, 370, 350)
    Public Property NameHeight As Double = If(My.Settings.NumberOfGuestBigSize, 220, 120)
    ''' <summary>
    ''' The setter also writes the number into NumberBox, so the display always follows Value.
    ''' </summary>
    Public Property Value As Integer
        Set(value As Integer)
            Me._Value = value
            NumberBox.Content = value.ToString()
        End Set
        Get
            Return Me._Value
        End Get
    End Property
    Private _Value As Integer


    Public Sub New(wincon As WindowController)

        ' この呼び出しは、デザイナーで必要です。。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        _WinCon = wincon

        ' UI設定
        Dim cnt = 4
        If (CheckinConfig.UseGuestType2 = False) Then
            ' Only the type 2 to 4 columns can be hidden; the type 1 column always stays visible.
            NumParent.Children(1).Visibility = Windows.Visibility.Collapsed
            cnt -= 1
        End If
        If (CheckinConfig.UseGuestType3 = False) Then
            NumParent.Children(2).Visibility = Windows.Visibility.Collapsed
            cnt -= 1
        End If
        If (CheckinConfig.UseGuestType4 = False) Then
            NumParent.Children(3).Visibility = Windows.Visibility.Collapsed
            cnt -= 1
        End If
        ' One column per visible type, so with only types 1 and 3 enabled cnt ends at 2.
        NumParent.Columns = cnt
        If (cnt > 1) Then
            Me.Name1 = NameConverter(CheckinConfig.GuestTypeName1)
            Me.Name2 = NameConverter(CheckinConfig.GuestTypeName2)
            Me.Name3 = NameConverter(CheckinConfig.GuestTypeName3)
            Me.Name4 = NameConverter(CheckinConfig.GuestTypeName4)
        Else
            ' With only one type shown, a generic label is used and Name2 to Name4 stay unset.
            Me.Name1 = "人数"
        End If

        ' 入力データ設定
        Dim checkinInfo = DataManager.GetInstance().CheckinInfo
        Me.Num1 = checkinInfo.NumberOfGuestType1
        Me.Num2 = checkinInfo.NumberOfGuestType2
        Me.Num3 = checkinInfo.NumberOfGuestType3
        Me.Num4 = checkinInfo.NumberOfGuestType4

    End Sub

    ' 各テンキーボタンのクリックイベント
    Private Sub NumButtons_Click(sender As Object, e As RoutedEventArgs) Handles Num1Button.Click, Num2Button.Click, Num3Button.Click, Num4Button.Click, Num5Button.Click, Num6Button.Click, Num7Button.Click, Num8Button.Click, Num9Button.Click, Num0Button.Click
        Dim n As Integer = Integer.Parse(CStr(CType(sender, Button).Content))
        ' Digits are appended only while Value is a single digit, so at most two digits are kept:
        ' 9 then 7 gives 97, and a third press is ignored.
        If (Me.Value < 10) Then
            Me.Value = Me.Value * 10 + n
        End If
    End Sub

    ' クリアクリック時
    Private Sub NumCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles NumCancelButton.Click
        Me.Value = 0
    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        ' Leaves the stored data unchanged and does not navigate when no type has a positive
        ' count.
        If (Me.Num1 <= 0 AndAlso Me.Num2 <= 0 AndAlso Me.Num3 <= 0 AndAlso Me.Num4 <= 0) Then Return

        ' 入力データ設定
        Dim checkinInfo = DataManager.GetInstance().CheckinInfo
        checkinInfo.NumberOfGuestType1 = Me.Num1
        checkinInfo.NumberOfGuestType2 = Me.Num2
        checkinInfo.NumberOfGuestType3 = Me.Num3
        checkinInfo.NumberOfGuestType4 = Me.Num4

        If (My.Settings.SelectBusinessType) Then
            ' レシート印字時間設定
            checkinInfo.Limit = False
            ' Cleared first, so a limit from an earlier pass does not carry over when
            ' business-type selection finds no limit.
            checkinInfo.LimitTime = Nothing
            ' D4 pads to four digits as HHmm, so 930 becomes "0930" and gives 09:30:00 on today's
            ' date; a start of 2400 or more falls on the next day.
            Dim limittime As String = CheckTimeLimit().ToString("D4")
            ' 9959 is the value CheckTimeLimit starts each slot with, so getting it back means no
            ' selected type set a limit.
            checkinInfo.Limit = (limittime <> "9959")
            If (checkinInfo.Limit) Then
                ' Parsing the short date string gives midnight today, and the HHmm hours and
                ' minutes are then added to it.
                checkinInfo.LimitTime = Date.Parse(DateTime.Now.ToShortDateString).AddHours(CInt(limittime.Substring(0, 2))).AddMinutes(CInt(limittime.Substring(2, 2)))
            End If
        End If

        _WinCon.NotifyClick(Me, "Next")
    End Sub

    Private Sub NumberOfGuestWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        ' 入力データ設定
        Dim checkinInfo = DataManager.GetInstance().CheckinInfo
        ' Copies the counts again each time Loaded fires, so the window shows the current check-in
        ' data and not only what it held when it was built.
        Me.Num1 = checkinInfo.NumberOfGuestType1
        Me.Num2 = checkinInfo.NumberOfGuestType2
        Me.Num3 = checkinInfo.NumberOfGuestType3
        Me.Num4 = checkinInfo.NumberOfGuestType4

    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub


    Private Sub UpDownCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim paramstr As String = CType(e.Parameter, String)
        If (paramstr = "") Then
            e.CanExecute = False
            Return
        End If

        ' The type number is the last character of the parameter, so "Up3" selects Num3.
        Dim NumType As Integer = Integer.Parse(paramstr.Substring(paramstr.Length - 1, 1))
        Dim prevNum As Integer = {Num1, Num2, Num3, Num4}(NumType - 1)
        If paramstr.StartsWith("Up") Then
            ' Together with the Down check, this keeps each count between 0 and 99.
            e.CanExecute = (prevNum < 99)
        Else
            e.CanExecute = (prevNum > 0)
        End If
    End Sub

    Private Sub UpDownCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Up, Down を除いた残りの部分から変更対象を推定する。
        ' 例)"Down2" の場合は、Down を除いた残りの部分"2"から、変更対象は引数2のName2と推定される。
        If e.Parameter = "" Then Return

        Dim paramstr As String = CType(e.Parameter, String)
        Dim NumType As Integer = Integer.Parse(paramstr.Substring(paramstr.Length - 1, 1))
        ' Stays 0 when the parameter starts with neither "Up" nor "Down", so the count is left as
        ' it is.
        Dim Dif As Integer = 0
        ' 数を変える対象に応じて分岐する
        If paramstr.StartsWith("Up") Then
            Dif = 1
        ElseIf paramstr.StartsWith("Down") Then
            Dif = -1
        End If
        ' The restriction is checked before the change; when it fails, the popup is shown and no
        ' count changes.
        If (Not CheckinConfig.CheckGuestRestriction(NumType)) Then
            PopupBox.Visibility = Windows.Visibility.Visible
            Return
        End If
        Select Case (NumType)
            Case 1
                Num1 += Dif
                ' Num1 to Num4 are plain auto properties, so the change is announced here by hand.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num1"))
            Case 2
                Num2 += Dif
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num2"))
            Case 3
                Num3 += Dif
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num3"))
            Case 4
                Num4 += Dif
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Num4"))
        End Select

    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Function CheckTimeLimit() As Integer
        ' Each slot starts at 9959, so a type with no guests never lowers the minimum.
        Dim limittime = {9959, 9959, 9959, 9959}
        If (Num1 > 0) Then
            limittime(0) = CheckinConfig.CheckGuestTimeLimit(1)
        End If
        If (Num2 > 0) Then
            limittime(1) = CheckinConfig.CheckGuestTimeLimit(2)
        End If
        If (Num3 > 0) Then
            limittime(2) = CheckinConfig.CheckGuestTimeLimit(3)
        End If
        If (Num4 > 0) Then
            limittime(3) = CheckinConfig.CheckGuestTimeLimit(4)
        End If

        ' Example: type 1 with a limit of 2200 and type 2 with 1800 gives 1800.
        Return limittime.Min
    End Function

    Private Sub ButtonA_Click(sender As Object, e As RoutedEventArgs) Handles ButtonA.Click
        ' Closes the popup shown when a guest restriction check fails.
        PopupBox.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Function NameConverter(s As String) As String
        ' Names change only in the large layout; otherwise they are returned as given.
        If Not My.Settings.NumberOfGuestBigSize Then Return s
        Dim enc As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")

        Dim cnt As Integer = enc.GetByteCount(s)
        Try
            ' Names up to 14 Shift_JIS bytes stay on one line; longer names are split after 10
            ' bytes.
            If cnt <= 14 Then
                Return s
            Else
                Dim n = 10
                Dim bytes As Byte() = enc.GetBytes(s)
                Dim s1 = enc.GetString(bytes, 0, n)
                ' When the decoded first part ends in a null character or "・", the cut moves back
                ' one byte.
                If (s1.EndsWith(vbNullChar) OrElse s1.EndsWith("・")) Then
                    n -= 1
                    s1 = enc.GetString(bytes, 0, n)
                End If
                ' The second part starts at the cut and runs for the bytes not used by the first
                ' part, so a 16-byte name of eight double-byte characters gives five characters, a
                ' CR, then three.
                Dim s2 = enc.GetString(bytes, n, bytes.Length - enc.GetByteCount(s1))
                Return s1 & vbCr & s2
            End If
        Catch ex As Exception
            ' On any failure the name is returned unchanged.
            Return s
        End Try
    End Function

    Private Function CutStrByteLen(ByVal strInput As String, _
       ByVal intLen As Integer) As String
        Dim enc As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")

        '全角1文字=2バイトで表せる文字数
        Dim cnt As Integer = enc.GetByteCount(strInput)
        ' A negative length or an empty input gives an empty string.
        If intLen < 0 OrElse strInput.Length <= 0 Then
            Return ""
        Else
            If cnt <= intLen Then
                Return strInput
            Else
                Dim bytes As Byte() = enc.GetBytes(strInput)
                ' Keeps the first intLen Shift_JIS bytes, using the same one-byte step back as
                ' NameConverter.
                Dim ret = enc.GetString(bytes, 0, intLen)
                If (ret.EndsWith(vbNullChar) OrElse ret.EndsWith("・")) Then
                    ret = enc.GetString(bytes, 0, intLen - 1)
                End If
                Return ret
            End If
        End If
    End Function

End Class
