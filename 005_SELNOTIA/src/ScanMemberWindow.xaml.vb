Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Collects a member code for checkout, typed or sent by a keyboard-emulating scanner into
''' CodeArea, and hands it to the WindowController. Key releases in CodeArea drive a counter that
''' treats an Alt+NumPad1, Alt+NumPad3 sequence as Enter, and a finished code goes through
''' CheckCode, which stores it in DataManager before notifying the controller. While scanner input
''' is active the buttons and modal are ignored. A one-second timer drops a stalled scan after five
''' idle seconds.
''' </summary>
Public Class ScanMemberWindow

    Private _WinCon As WindowController
    ''' <summary>
    ''' Set by CheckCode and cleared only by the modal's Close button, so further codes submitted in
    ''' between are dropped.
    ''' </summary>
    Private _Waiting As Boolean
    Private _Timer As DispatcherTimer
    ''' <summary>
    ''' Alt-sequence state: 1 waits for NumPad1, 2 waits for NumPad3, 3 makes the next plain key
    ''' release count as Enter, and 0 marks a broken sequence that needs a plain key release to get
    ''' back to 1.
    ''' </summary>
    Private _AltEnterCounter As Integer = 1
    ''' <summary>
    ''' Set when any system (Alt) key is seen; while it is true, button and modal clicks are ignored
    ''' so a touch cannot interrupt a scan in progress.
    ''' </summary>
    Private _ScannerInput As Boolean = False
    Private _ScannerLastTime As DateTime

    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
    End Sub

    Private Sub ScanMemberWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _Timer = New DispatcherTimer()
        _Timer.Interval = New TimeSpan(0, 0, 1)
        AddHandler _Timer.Tick, AddressOf Timer_Tick
        _Timer.Start()
        ' These subscriptions are removed again in the Closed handler, otherwise the controller
        ' and modal events would keep calling into a closed window.
        AddHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
        AddHandler Modal.ModalButtonClick, AddressOf Modal_ButtonClick
    End Sub

    Private Sub ScanMemberWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        _Timer.Stop()
        RemoveHandler _Timer.Tick, AddressOf Timer_Tick
        RemoveHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
        RemoveHandler Modal.ModalButtonClick, AddressOf Modal_ButtonClick
    End Sub

    Private Sub PaymentCancelButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        If _ScannerInput Then
            Exit Sub
        End If
        Modal.ModalType = ModalControl.ModalTypes.PaymentCancel
        Modal.UpdateModalType()
        Modal.Visibility = System.Windows.Visibility.Visible

        _WinCon.NotifyClick(Me, "Dummy")
    End Sub

    Private Sub MemberCardButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles MemberCardButton.ButtonClick
        If _ScannerInput Then
            Exit Sub
        End If
        _WinCon.NotifyClick(Me, "MemberCard")
    End Sub

    Private Sub NotMemberButtom_ButtonClick(sender As Object, e As RoutedEventArgs) Handles NotMemberButtom.ButtonClick
        If _ScannerInput Then
            Exit Sub
        End If
        _WinCon.NotifyClick(Me, "NotMember")
    End Sub

    Private Sub Modal_ButtonClick(sender As Object, e As ModalControl.ModalButtonEventArgs)
        If _ScannerInput Then
            Exit Sub
        End If
        Modal.Visibility = System.Windows.Visibility.Collapsed
        Select Case e.ButtonType
            Case "PaymentCancel"
                _WinCon.NotifyClick(Me, "PaymentCancel")
            Case "Close"
                _Waiting = False
                _WinCon.NotifyClick(Me, "Dummy")
        End Select
    End Sub
    Private Sub CodeArea_KeyDown(sender As Object, e As KeyEventArgs) Handles CodeArea.KeyUp
        ' Runs on each key release. Example: releases with SystemKey NumPad1 then NumPad3 move the
        ' counter 1→2→3, and the next release without a system key sets enterPress and returns the
        ' counter to 1, so the text is submitted as if Enter were pressed.
        _ScannerLastTime = DateTime.Now

        '押されたのがシステムキーかどうか
        If e.SystemKey <> 0 Then
            If Not _ScannerInput Then
                _ScannerInput = True
                Logger.WriteTrace("Member", "AltMode _ScannerInput=True")
            End If
        End If


        Dim enterPress As Boolean = False
        If e.SystemKey = 0 Then
            If _AltEnterCounter = 3 Then
                enterPress = True
                Logger.WriteTrace("Member", "AltMode Input None _AltEnterCounter=3->1 enterPress")
            End If
            _AltEnterCounter = 1
        ElseIf e.SystemKey = Key.NumPad1 AndAlso _AltEnterCounter = 1 Then
            _AltEnterCounter = 2
            Logger.WriteTrace("Member", "AltMode Input NumPad1 _AltEnterCounter=1->2")
        ElseIf e.SystemKey = Key.NumPad3 AndAlso _AltEnterCounter = 2 Then
            _AltEnterCounter = 3
            Logger.WriteTrace("Member", "AltMode Input NumPad3 _AltEnterCounter=2->3")
        Else
            _AltEnterCounter = 0
        End If


        If e.Key = Key.Enter OrElse enterPress Then
            ' Empty text is ignored, so a lone Enter sends nothing; the box is cleared after every
            ' submission, even when CheckCode skips it because _Waiting is set.
            If CodeArea.Text <> "" Then
                CheckCode(CodeArea.Text)
                CodeArea.Text = ""
            End If
        End If
    End Sub

    Private Sub WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        Progress.Visibility = System.Windows.Visibility.Collapsed

        Select Case e.ActionName
            Case "NotFound"
                Modal.ModalType = ModalControl.ModalTypes.MessageAndErrorAndClose
                Modal.TitleText = "会員が見つかりません"
                Modal.MessageText = "正しい情報かご確認ください"
                Modal.UpdateModalType()
                Modal.Visibility = System.Windows.Visibility.Visible

            Case Else

        End Select
    End Sub

    Private Sub CheckCode(ByVal code As String)
        If _Waiting Then
            Exit Sub
        End If
        _Waiting = True
        Progress.Visibility = System.Windows.Visibility.Visible
        ' The code is stored before notifying, so the controller can read it from DataManager
        ' while it handles CheckCode.
        DataManager.GetInstance().MemberCode = code
        _WinCon.NotifyClick(Me, "CheckCode")

        _AltEnterCounter = 1
        _ScannerInput = False
        Logger.WriteTrace("Member", "AltMode _ScannerInput=False")
    End Sub
    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        If _ScannerInput Then


            ' Seconds are floored: 4.9 idle seconds give 4 and the scan keeps waiting, while 5.2
            ' give 5 and the partial scan is discarded.
            If CInt(Math.Floor((DateTime.Now - _ScannerLastTime).TotalSeconds)) >= 5 Then
                CodeArea.Text = ""
                _ScannerInput = False
                Logger.WriteTrace("Member", "AltMode Timeout _ScannerInput=False")
            End If
        End If
    End Sub

End Class
