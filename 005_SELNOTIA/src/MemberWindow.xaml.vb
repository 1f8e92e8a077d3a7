' Identifies a member from a scanned or typed code, hands it to the WindowController as "Member",
' and shows a waiting popup until the controller answers through WindowAction. Each answer clears
' _Waiting and either shows a message that DelayClose hides after three seconds or, when an
' extension is needed, swaps in a Yes/No confirmation. Handlers live from Loaded to Closed; the
' scanner runs only while the window is active.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MemberWindow

    Private _WinCon As WindowController
    Private _Scanner As BarcodeScanner

    Private _Waiting As Boolean
    ''' <summary>
    ''' Ticks of the most recent DelayClose call; older timers compare against it and leave the
    ''' popup alone.
    ''' </summary>
    Private _CloseToken As Long

    Public Sub New(wincon As WindowController)
        InitializeComponent()

        _WinCon = wincon
        _Scanner = DeviceManager.GetScanner
    End Sub

    Private Sub MemberWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        AddHandler _Scanner.ScanData, AddressOf Scanner_ScanData
    End Sub

    Private Sub MemberWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' WindowAction is raised on the shared controller, so without this a closed window would
        ' still react to results.
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        RemoveHandler _Scanner.ScanData, AddressOf Scanner_ScanData
    End Sub

    Private Sub MemberWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The scan handler also checks IsActive, so data arriving while inactive is ignored.
        _Scanner.Start()
    End Sub

    Private Sub MemberWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        _Scanner.Stop()
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Cancel")
    End Sub

    Private Sub NonmemberButton_Click(sender As Object, e As RoutedEventArgs) Handles NonmemberButton.Click
        ' Clears any code left from an earlier attempt before moving on as a non-member.
        DataManager.GetInstance.CheckinInfo.MemberCode = ""
        _WinCon.NotifyClick(Me, "Next")
    End Sub

    Private Sub CodeArea_KeyDown(sender As Object, e As KeyEventArgs) Handles CodeArea.KeyDown
        If e.Key = Key.Enter Then
            If CodeArea.Text <> "" Then
                ' Typed codes are sent untrimmed, unlike scanned ones; the box is cleared for the
                ' next entry.
                CheckCode(CodeArea.Text)
                CodeArea.Text = ""
            End If
        End If
    End Sub

    '''<summary>年齢確認用バーコードスキャン時</summary>
    Private Sub Scanner_ScanData(sender As Object, e As BarcodeScanner.ScanDataEventArgs)
        ' このウィンドウがアクティブじゃなかったら何もしない
        If Not IsActive Then Exit Sub
        ' 空コードは捨てる
        If e.Data = "" Then Exit Sub
        '会員コードチェックへ
        CheckCode(e.Data.Trim)
    End Sub

    Private Sub CheckCode(ByVal code As String)
        ' While a request is pending, further codes are dropped, so a double scan sends only one.
        If _Waiting Then Exit Sub
        _Waiting = True
        PopupText.Text = "お待ちください..."
        PopupBox.Visibility = Visibility.Visible
        ' Stored before notifying, so the controller can read the code from the shared check-in
        ' info.
        DataManager.GetInstance.CheckinInfo.MemberCode = code
        _WinCon.NotifyClick(Me, "Member")
    End Sub

    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        If e.ActionName = "MemberOK" Then
            _Waiting = False
            PopupText.Text = ""
            DelayClose()
        ElseIf e.ActionName = "MemberUsed" Then
            _Waiting = False
            PopupText.Text = "受け付け済みの会員です。"
            DelayClose()
        ElseIf e.ActionName = "MemberExpired" Then
            _Waiting = False
            PopupText.Text = "有効期限を過ぎています。" & vbCr & vbCr &
                "フロントへお越しください。"
            DelayClose()
        ElseIf e.ActionName = "MemberNG" OrElse e.ActionName = "Error" Then
            _Waiting = False
            PopupText.Text = "会員が確認できませんでした。" & vbCr & vbCr &
                "会員カードをご確認のうえ、" & vbCrLf &
                "再度スキャンしてください。"
            DelayClose()
        ElseIf e.ActionName = "MemberNGTime" Then
            _Waiting = False
            PopupText.Text = "年齢制限のため、ただいまの" & vbCr &
                "時間は受付できません。"
            DelayClose()
        ElseIf e.ActionName = "MemberNeedsExtension" Then
            _Waiting = False
            ConfirmBox.Visibility = Visibility.Visible
            ' No timer here: the popup is replaced by ConfirmBox, whose Yes/No buttons report to
            ' the controller.
            PopupBox.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub MemberWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' このウィンドウのポップアップ表示中に
        ' ポップアップが終了条件を満たしていない場合のキー操作
        If PopupBox.IsVisible AndAlso e.Key <> Key.NumLock Then
            ' Any key but NumLock dismisses the popup early; _Waiting is untouched, so a pending
            ' request still blocks new codes.
            PopupBox.Visibility = Visibility.Hidden
            CodeArea.Focus()
        End If
    End Sub

    Private Sub DelayClose()
        Dim t As New System.Windows.Threading.DispatcherTimer
        Dim mytoken As Long = DateTime.Now.Ticks
        _CloseToken = mytoken
        t.Interval = New TimeSpan(0, 0, 3)
        AddHandler t.Tick, Sub()
                               ' Example: an NG result at 0 s starts a timer; a new scan at 1 s
                               ' sets _Waiting, so at 3 s this timer hides nothing. Each timer
                               ' fires once.
                               If Not _Waiting AndAlso _CloseToken = mytoken Then PopupBox.Visibility = Visibility.Hidden
                               t.Stop()
                           End Sub
        t.Start()
    End Sub

    Private Sub YesButton_Click(sender As Object, e As RoutedEventArgs) Handles YesButton.Click
        _WinCon.NotifyClick(Me, "Yes")
    End Sub

    Private Sub NoButton_Click(sender As Object, e As RoutedEventArgs) Handles NoButton.Click
        _WinCon.NotifyClick(Me, "No")
    End Sub
End Class
