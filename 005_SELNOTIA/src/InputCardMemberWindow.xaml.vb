' Shows a member-number entry screen where an on-screen ten-key builds a code of up to 10
' characters, and the Next and Delete buttons are enabled once input starts. Next stores the code
' in the shared DataManager and notifies the WindowController. The controller replies through
' WindowAction with "NotFound" or "Confirm", which opens a modal, and the modal's button choice
' comes back through Modal_ButtonClick. The _Waiting flag is shared across these steps and blocks
' repeated Next clicks until the modal is answered with Fix or Close.
Imports System.ComponentModel
Imports System.Windows

Public Class InputCardMemberWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property InputCodeText As String
        Get
            Return _Input
        End Get
        Set(value As String)
            ' The equality check raises PropertyChanged only on a real change, so bindings refresh
            ' only when the text differs.
            If _Input <> value Then
                _Input = value
                RaisePropertyChanged("InputCodeText")
            End If
        End Set
    End Property

    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Assigning this public field directly skips PropertyChanged, so the bound text would not
    ''' update.
    ''' </summary>
    Public _Input As String = ""
    Private _WinCon As WindowController
    ''' <summary>
    ''' Set when Next is sent and cleared only by the modal's Fix or Close buttons.
    ''' </summary>
    Private _Waiting As Boolean
    Public Sub New(ByVal wincon As WindowController)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _WinCon = wincon

        ' Binding to itself lets the XAML read InputCodeText.
        Me.DataContext = Me
    End Sub
    Private Sub InputCardMemberWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ''初期化
        NextButton.Visibility = Visibility.Collapsed
        ' Starts with no input, so only the disabled variants of Next and Delete are shown until
        ' TenKeyInput swaps them on the first key.
        DisabledNextButton.Visibility = Visibility.Visible
        DeleteButton.Visibility = Visibility.Collapsed
        DisabledDeleteButton.Visibility = Visibility.Visible
        ''イベントハンドラ登録
        AddHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
        AddHandler TenKey.TenKeyButtonClick, AddressOf TenKeyInput
        AddHandler Modal.ModalButtonClick, AddressOf Modal_ButtonClick

        Return
    End Sub
    Private Sub InputCardMemberWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        RemoveHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
        RemoveHandler TenKey.TenKeyButtonClick, AddressOf TenKeyInput
        RemoveHandler Modal.ModalButtonClick, AddressOf Modal_ButtonClick

        Return
    End Sub

    Private Sub PaymentCancelButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick

        Modal.ModalType = 1
        ' The choice made in this modal arrives later in Modal_ButtonClick.
        Modal.UpdateModalType()
        Modal.Visibility = Visibility.Visible
        _WinCon.NotifyClick(Me, "Dummy")

        Return
    End Sub

    Private Sub DeleteButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles DeleteButton.ButtonClick

        ' Clearing goes through the property so the binding refreshes, and the buttons return to
        ' the same state as on Loaded.
        InputCodeText = ""
        '画面処理
        NextButton.Visibility = Visibility.Collapsed
        DisabledNextButton.Visibility = Visibility.Visible
        DeleteButton.Visibility = Visibility.Collapsed
        DisabledDeleteButton.Visibility = Visibility.Visible

        _WinCon.NotifyClick(Me, "Dummy")

        Return
    End Sub

    Private Sub BackButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles BackButton.ButtonClick
        _WinCon.NotifyClick(Me, "Back")

        Return
    End Sub

    Private Sub NextButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles NextButton.ButtonClick

        If _Waiting Then
            Return
        End If
        _Waiting = True
        ' Progress stays visible until WinCon_WindowAction hides it when the controller replies.
        Progress.Visibility = Visibility.Visible
        Dim dm = DataManager.GetInstance()
        ' The code and ProcType are written to DataManager before the notification, so the
        ' controller can read them on Next.
        dm.MemberCode = InputCodeText
        dm.ProcType = 3
        _WinCon.NotifyClick(Me, "Next")

        Return
    End Sub

    Private Sub TenKeyInput(sender As Object, e As TenKeyControl.TenKeyButtonEventArgs)

        ' The check runs before appending, so the buttons are swapped only on the first key. For
        ' example, empty text plus "5" enables both buttons and gives "5". Once the text reaches
        ' 10 characters, further keys are ignored but still notify.
        If InputCodeText.Length = 0 Then
            NextButton.Visibility = Visibility.Visible
            DisabledNextButton.Visibility = Visibility.Collapsed
            DeleteButton.Visibility = Visibility.Visible
            DisabledDeleteButton.Visibility = Visibility.Collapsed
        End If
        If InputCodeText.Length < 10 Then
            InputCodeText = InputCodeText + e.Input
        End If
        _WinCon.NotifyClick(Me, "Dummy")

        Return
    End Sub

    Private Sub Modal_ButtonClick(sender As Object, e As ModalControl.ModalButtonEventArgs)

        Modal.Visibility = Visibility.Collapsed
        If e.ButtonType = "PaymentCancel" Then
            _WinCon.NotifyClick(Me, "PaymentCancel")
        ElseIf e.ButtonType = "Yes" Then
            DataManager.GetInstance().ProcType = 1
            Progress.Visibility = Visibility.Visible
            _WinCon.NotifyClick(Me, "Yes")
        ElseIf e.ButtonType = "Fix" Then
            ' Clearing _Waiting allows Next to be pressed again.
            _Waiting = False
            _WinCon.NotifyClick(Me, "Dummy")
        ElseIf e.ButtonType = "Close" Then
            _Waiting = False
            _WinCon.NotifyClick(Me, "Dummy")
        End If

        Return
    End Sub

    Private Sub WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        ' Progress is hidden for every action name, including ones matched by no case below.
        Progress.Visibility = Visibility.Collapsed
        Select Case e.ActionName
            Case "NotFound"
                Modal.ModalType = 2
                Modal.TitleText = "入力された会員番号が" & vbCrLf & "見つかりません"
                Modal.MessageText = "正しい情報かご確認ください"
                Modal.UpdateModalType()
                Modal.Visibility = Visibility.Visible
            Case "Confirm"
                Dim dm = DataManager.GetInstance()
                Modal.ModalType = 4
                Modal.TitleText = "お名前は" & dm.SummaryRoomInfo.GuestName & "様で" & vbCrLf & "間違いございませんか？"
                Modal.MessageText = "会員情報が正しいかご確認ください"
                Modal.UpdateModalType()
                Modal.Visibility = Visibility.Visible
        End Select

        Return
    End Sub

End Class
