Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class ScanCouponWindow

    Private _WinCon As WindowController
    ''' <summary>
    ''' While true, CheckCode ignores new codes. It is reset only when a Close, CouponClose or
    ''' Cancel modal button is pressed.
    ''' </summary>
    Private _Waiting As Boolean
    Private _Timer As DispatcherTimer
    ''' <summary>
    ''' Alt-sequence state: 1 is idle, 2 follows Alt+NumPad1, 3 follows Alt+NumPad3, and 0 follows
    ''' any other Alt key.
    ''' </summary>
    Private _AltEnterCounter As Integer = 1
    ''' <summary>
    ''' True while Alt-key scanner input is in progress. All buttons and modal clicks are ignored
    ''' until it is cleared by CheckCode or by the five-second timeout.
    ''' </summary>
    Private _ScannerInput As Boolean = False
    Private _ScannerLastTime As DateTime

    Public Sub New(ByVal wincon As WindowController)
        Me.InitializeComponent()
        Me._WinCon = wincon
    End Sub

    ''' <summary>
    ''' The Back button is hidden for members. The one-second timer only drives the scanner-input
    ''' timeout in Timer_Tick.
    ''' </summary>
    Private Sub ScanCouponWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If DataManager.GetInstance.IsMember Then
            Me.BackButtom.Visibility = Visibility.Collapsed
        End If
        Me._Timer = New DispatcherTimer
        Me._Timer.Interval = New TimeSpan(0, 0, 1)
        AddHandler Me._Timer.Tick, AddressOf Me.Timer_Tick
        Me._Timer.Start()

        AddHandler Me._WinCon.WindowAction, AddressOf Me.WinCon_WindowAction
        AddHandler Me.Modal.ModalButtonClick, AddressOf Me.Modal_ButtonClick
    End Sub

    Private Sub ScanCouponWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Me._Timer.Stop()
        RemoveHandler Me._Timer.Tick, AddressOf Me.Timer_Tick
        RemoveHandler Me._WinCon.WindowAction, AddressOf Me.WinCon_WindowAction
        RemoveHandler Me.Modal.ModalButtonClick, AddressOf Me.Modal_ButtonClick
    End Sub

    Private Sub PaymentCancelButton_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        If Me._ScannerInput Then Return
        ' Shows the cancel confirmation modal. The actual cancel is sent later from
        ' Modal_ButtonClick.
        Me.Modal.ModalType = ModalControl.ModalTypes.Cancel
        Me.Modal.UpdateModalType()
        Me.Modal.Visibility = Visibility.Visible
        Me._WinCon.NotifyClick(Me, "Dummy")
    End Sub

    Private Sub DontUseCouponButton_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DontUseCouponButton.ButtonClick
        If Me._ScannerInput Then Return
        Me._WinCon.NotifyClick(Me, "DontUseCoupon")
    End Sub

    Private Sub BackButtom_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BackButtom.ButtonClick
        If Me._ScannerInput Then Return
        Me._WinCon.NotifyClick(Me, "Back")
    End Sub

    Private Sub Modal_ButtonClick(ByVal sebder As Object, ByVal e As ModalControl.ModalButtonEventArgs)
        If Me._ScannerInput Then Return
        Me.Modal.Visibility = Visibility.Collapsed
        ' Both "PaymentCancel" and "Top" cancel the payment. "OK" accepts the coupon most recently
        ' confirmed, and the close-type buttons just dismiss the modal.
        If e.ButtonType = "PaymentCancel" OrElse e.ButtonType = "Top" Then
            Me._WinCon.NotifyClick(Me, "PaymentCancel")
        ElseIf e.ButtonType = "OK" Then
            Dim dm As DataManager
            dm = DataManager.GetInstance
            ' Copies the validated coupon's code and ID from SummaryRoomInfo into the DataManager
            ' fields before notifying "OK".
            dm.DiscountCode = dm.SummaryRoomInfo.CouponCode
            dm.CouponID = dm.SummaryRoomInfo.CouponID
            dm.ProcType = 1
            Me.Progress.Visibility = Visibility.Visible
            Me._WinCon.NotifyClick(Me, "OK")
        ElseIf e.ButtonType = "CouponClose" OrElse e.ButtonType = "Close" OrElse e.ButtonType = "Cancel" Then
            ' Clearing _Waiting lets another code be checked after an invalid or declined coupon.
            Me._Waiting = False
            Me._WinCon.NotifyClick(Me, "Dummy")
        End If
    End Sub

    ''' <summary>
    ''' Handles KeyUp despite its name. Any key released with Alt held (SystemKey not None) switches
    ''' on scanner input mode.
    ''' </summary>
    Private Sub CodeArea_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles CodeArea.KeyUp
        Me._ScannerLastTime = DateTime.Now

        '試チケ半自動対応 Altキーが押されていれば処理スイッチON
        If e.SystemKey <> Key.None AndAlso _ScannerInput = False Then
            _ScannerInput = True
            Logger.WriteTrace("Coupon", "AltMode _ScannerInput=True")
        End If

        Dim Flg_Enter As Boolean = False
        If e.SystemKey = Key.None Then
            ' Alt+NumPad1, then Alt+NumPad3, then a key without Alt moves the counter 1→2→3 and
            ' then sets Flg_Enter. Any other Alt key drops the counter to 0, and only a key
            ' without Alt brings it back to 1.
            If Me._AltEnterCounter = 3 Then
                Flg_Enter = True
                Logger.WriteTrace("Coupon", "AltMode Input None _AltEnterCounter=3->1 enterPress")
            End If
            Me._AltEnterCounter = 1
        ElseIf e.SystemKey = Key.NumPad1 AndAlso Me._AltEnterCounter = 1 Then
            Me._AltEnterCounter = 2
            Logger.WriteTrace("Coupon", "AltMode Input NumPad1 _AltEnterCounter=1->2")
        ElseIf e.SystemKey = Key.NumPad3 AndAlso Me._AltEnterCounter = 2 Then
            Me._AltEnterCounter = 3
            Logger.WriteTrace("Coupon", "AltMode Input NumPad3 _AltEnterCounter=2->3")
        Else
            Me._AltEnterCounter = 0
        End If '方法が思いつかなかったのでステートマシンで対応
        'altを押した状態でないとenterは処理にまわらないので分けて処理
        If e.Key = Key.Return OrElse Flg_Enter Then
            If Me.CodeArea.Text <> "" Then
                Me.CheckCode(Me.CodeArea.Text)
                Me.CodeArea.Text = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the code in DataManager.CouponData for the controller to validate, then resets the
    ''' Alt state machine and leaves scanner mode. The result arrives later through
    ''' WinCon_WindowAction.
    ''' </summary>
    Private Sub CheckCode(code As String)
        If Me._Waiting Then Return
        Me._Waiting = True
        Me.Progress.Visibility = Visibility.Visible
        DataManager.GetInstance.CouponData = code
        Me._WinCon.NotifyClick(Me, "CheckCode")
        Me._AltEnterCounter = 1
        Me._ScannerInput = False
        Logger.WriteTrace("Coupon", "AltMode _ScannerInput=False")
    End Sub

    ''' <summary>
    ''' The validation result arrives as the action name. "Confirm" and "ShareholderBenefits" get
    ''' their own modals, and every other name shows the invalid modal.
    ''' </summary>
    Private Sub WinCon_WindowAction(ByVal sender As Object, ByVal e As WindowController.WindowActionEventArgs)
        Me.Progress.Visibility = Visibility.Collapsed
        If e.ActionName = "Confirm" Then
            'ValidCoupon
            Me.Modal.ModalType = ModalControl.ModalTypes.Coupon_Valid
            Me.Modal.TitleText = "こちらのクーポンを" + vbCrLf + "使用してよろしいですか？"
            Me.Modal.CouponName = DataManager.GetInstance.SummaryRoomInfo.CouponName
        ElseIf e.ActionName = "ShareholderBenefits" Then
            Me.Modal.ModalType = ModalControl.ModalTypes.Coupon_ShareholderBenefits
            Me.Modal.TitleText = "こちらのクーポンはカウンターで" + vbCrLf + "ご提示ください"
            Me.Modal.MessageText = "お手数をおかけしますが、" + vbCrLf + "カウンターにて" + vbCrLf + "スタッフへご提示ください"
        Else
            'InvalidCoupon
            Me.Modal.ModalType = ModalControl.ModalTypes.Coupon_Invalid
            Me.Modal.TitleText = "こちらのクーポンは使用できません"
            ' An action name not listed here leaves MessageText as it was from the previous modal.
            Select Case e.ActionName
                Case "NotMember"
                    Me.Modal.MessageText = "代表会員様の" + vbCrLf + "クーポンではありません"
                Case "NotParticipatingStores"
                    Me.Modal.MessageText = "クーポン対象店舗ではありません"
                Case "UsageLimit"
                    Me.Modal.MessageText = "本日の使用限度数に達しています"
                Case "Invalid"
                    Me.Modal.MessageText = "無効なクーポンです"
                Case "NotRegister"
                    Me.Modal.MessageText = "このクーポンは登録されていません"
                Case "CouponExpired"
                    Me.Modal.MessageText = "有効期間外です"
            End Select
        End If

        Me.Modal.UpdateModalType()
        Me.Modal.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Ends scanner input mode when no key has been released for five seconds. It discards partial
    ''' text and re-enables the buttons.
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        If Me._ScannerInput Then
            If (DateTime.Now - Me._ScannerLastTime).TotalSeconds >= 5 Then
                Me.CodeArea.Text = ""
                Me._ScannerInput = False
                Logger.WriteTrace("Coupon", "AltMode Timeout _ScannerInput=False")
            End If
        End If
    End Sub
End Class
