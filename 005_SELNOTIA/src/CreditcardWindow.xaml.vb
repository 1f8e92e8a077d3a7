' Shows the card-payment screen and turns the payment flow's action names into on-screen modal
' messages. The constructor picks the background image and which of the change-method and back
' buttons to show. Between Loaded and Closing, the window listens to the shared WindowController's
' WindowAction event. Each action sets the modal's title and message, then runs a short nested
' dispatcher loop so the modal is drawn. Button presses go back to the same controller through
' NotifyClick as "Back", "PaymentCancel" or "Test".
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class CreditcardWindow
    Private _WinCon As WindowController
    Private _CAT As CatDevice
    Private _First As Boolean

    Public Sub New(ByVal wincon As WindowController)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _WinCon = wincon
        ' The terminal is fetched once here. Its IsReadValue result later picks between
        ' balance-inquiry and payment wording in several modal messages.
        _CAT = DeviceManager.GetCreditTerminal

        ' Exactly one of ChangePaymentMethodButton and BackButton ends up visible. Both raise the
        ' same "Back" notification in ChangePaymentMethodButton_Click.
        ChangePaymentMethodButton.Visibility = Windows.Visibility.Visible
        BackButton.Visibility = Windows.Visibility.Hidden

        ' The card-insert image is the default. Only a contactless e-money payment replaces it,
        ' choosing the read-value image when the current transaction state is a ReadValueState and
        ' the e-money image otherwise.
        Dim imageFile As String = "pack://application:,,,/res/bg_credit_insert.jpg"
        If (PaymentMethodUtil.IsContactlessEmoneyPayment(DataManager.GetInstance.TransactionData.PaymentMethod)) Then
            ChangePaymentMethodButton.Visibility = Windows.Visibility.Hidden
            BackButton.Visibility = Windows.Visibility.Visible
            If (TypeOf TransactionController.GetInstance.CurrentState() Is ReadValueState) Then
                imageFile = "pack://application:,,,/res/bg_readvalue_holdup.jpg"
            Else
                imageFile = "pack://application:,,,/res/bg_emoney_holdup.jpg"
            End If
        End If
        BackgroundImage.Source = BitmapFrame.Create(New Uri(imageFile))
        TestButton.Visibility = Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Subscribing on Loaded rather than in the constructor pairs with the removal on Closing. This
    ''' way a closed window stops reacting to controller actions.
    ''' </summary>
    Private Sub CreditcardWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction

        Dim cat As DemoCatDevice = TryCast(_CAT, DemoCatDevice)
    End Sub

    Private Sub CreditcardWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
    End Sub

    ''' <summary>
    ''' Runs for every action the controller raises while this window is loaded. Cases with an empty
    ''' body leave the modal's text and visibility as they were.
    ''' </summary>
    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        Logger.WriteTrace("DEBUG", "CreditcardWindow e.ActionName[{0}]", e.ActionName)
        ' The modal type is reset to the cancel style before any case runs. UpdateModalType below
        ' then applies it, even for actions that change no text.
        Modal.ModalType = ModalControl.ModalTypes.IsCancel
        Select Case e.ActionName
            Case "InsertCard", "CheckCard"
                ' Set only by the card-insert actions.
                _First = True
            Case "InsertCardDebit"
                _First = True
            Case "WaitHoldUp"
            Case "WaitHoldUp1"
            Case "InputPIN"
            Case "BadCard", "Warning"
                ' 不正なカードです，他の支払方法で．
                Modal.TitleText = "ご利用いただけない" & vbCr & "カードです"
                ' The same BadCard action shows a check-your-card message during a balance read
                ' and an other-payment-method message during a payment.
                If (_CAT.IsReadValue()) Then
                    Modal.MessageText = "カードをご確認ください。" & vbCr & "もしくは他のカードをご検討ください。"
                Else
                    Modal.MessageText = "恐れ入りますが、" & vbCr & "他のお支払い方法でご精算ください。"
                End If
                Modal.Visibility = Windows.Visibility.Visible
            Case "Progress"
            Case "Eject"
                ' カードお取りください．支払を中止しました．
                Modal.TitleText = "クレジット会計を中止しました"
                Modal.MessageText = "カードをお取りください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "Eject1"
                ' 支払を中止しました．
                Modal.TitleText = "支払いを中止しました"
                Modal.MessageText = ""
                Modal.Visibility = Windows.Visibility.Visible
            Case "Eject2"
                ' 中止しました．
                Modal.TitleText = "中止しました"
                Modal.MessageText = ""
                Modal.Visibility = Windows.Visibility.Visible
            Case "TimeOut"
                ' 一定時間操作がなかったため，キャンセルしました．
                Modal.TitleText = "一定時間操作がなかったため、" & vbCr & "キャンセルしました"
                Modal.MessageText = "恐れ入りますが、" & vbCr & "もう一度最初からやり直してください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "ServerError"
                ' 伝送エラーが発生しました．
                Modal.TitleText = "決済が完了しませんでした"
                Modal.MessageText = "恐れ入りますが、" & vbCr & "もう一度最初からやり直してください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "Error"
                ' システムエラーが発生しました．
                Modal.TitleText = "エラーが発生しました"
                Modal.MessageText = "恐れ入りますが、" & vbCr & "係員をお呼びください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "Continuous"
                ' 二度読み
                Modal.TitleText = "クレジットカード警告"
                Modal.MessageText = "直前に精算したカードと" & vbCr & "同じカードを読み込みました。" & vbCr & "決済端末の指示に従ってください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "ToMS"
                ' 店頭確定
                Modal.TitleText = "クレジットカードエラーが発生しました"
                Modal.MessageText = "恐れ入りますが、現金にて精算するか" & vbCr & "もう一度やり直してください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "Error1"
                Modal.TitleText = "エラーが発生しました"
                Modal.MessageText = "恐れ入りますが、現金にて精算するか" & vbCr & "もう一度やり直してください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "Error2"
                ' 一括払い以外を選択
                Modal.TitleText = "クレジットカードエラーが発生しました"
                Modal.MessageText = "恐れ入りますが、現金にて精算ください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "Error3"
                ' 2回払い以上を選択
                Modal.TitleText = "クレジットカードエラーが発生しました"
                Modal.MessageText = "決済端末の画面をご確認ください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "CenterError"
                ' 決済センター未認証
                Modal.TitleText = "決済センターで" & vbCr & "認証されませんでした"
                ' During a balance read the message asks for the balance inquiry to be repeated;
                ' otherwise it asks for another payment method. Retry uses the same split.
                If (_CAT.IsReadValue()) Then
                    Modal.MessageText = "再度、残高照会を" & vbCr & "行なってください。"
                Else
                    Modal.MessageText = "恐れ入りますが、" & vbCr & "他のお支払い方法でご精算ください。"
                End If
                Modal.Visibility = Windows.Visibility.Visible
            Case "UpperLimit"
                ' 上限を越える．
                Modal.TitleText = "お取り扱い可能な" & vbCr & "金額を超えています"
                Modal.MessageText = "恐れ入りますが、" & vbCr & "他のお支払い方法でご精算ください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "Initialize"
                ' 初期化
            Case "NoBalance"
                ' 残高不足
                Modal.TitleText = "残高不足です"
                Modal.MessageText = "恐れ入りますが、" & vbCr & "他のお支払い方法でご精算ください。"
                Modal.Visibility = Windows.Visibility.Visible
            Case "DifferentCard"
                ' 異なるカード
                Modal.TitleText = "異なるカードです"
                If (_CAT.IsReadValue()) Then
                    Modal.MessageText = "カードをご確認ください。"
                Else
                    Modal.MessageText = "カードを確認して、" & vbCr & "再度ご精算ください。"
                End If
                Modal.Visibility = Windows.Visibility.Visible
            Case "Retry"
                ' 再度
                Modal.TitleText = "エラーが発生しました"
                If (_CAT.IsReadValue()) Then
                    Modal.MessageText = "再度、残高照会を" & vbCr & "行なってください。"
                Else
                    Modal.MessageText = "恐れ入りますが、" & vbCr & "再度ご精算ください。"
                End If
                Modal.Visibility = Windows.Visibility.Visible
            Case "Cancel"
                ' 決済キャンセル．
                Modal.TitleText = "キャンセルしました"
                Modal.MessageText = ""
                Modal.Visibility = Windows.Visibility.Visible
            Case Else

        End Select
        ' Called after the Select so the type set at the top takes effect along with the new
        ' texts.
        Modal.UpdateModalType()

        ' The callback is queued at Background priority, which is lower than rendering. PushFrame
        ' runs a nested message loop until that callback clears Continue. So layout and render
        ' work queued by the modal changes is processed before this handler returns, and the modal
        ' is painted right away.
        Dim f = New System.Windows.Threading.DispatcherFrame
        Dispatcher.CurrentDispatcher.BeginInvoke(
            Windows.Threading.DispatcherPriority.Background,
            Function(arg As Object)
                CType(arg, System.Windows.Threading.DispatcherFrame).Continue = False
                Return Nothing
            End Function, f)
        Windows.Threading.Dispatcher.PushFrame(f)

    End Sub

    ''' <summary>
    ''' This only opens a confirmation modal. The payment is cancelled only when that modal reports
    ''' a "PaymentCancel" button in ModalContinueButton_Click.
    ''' </summary>
    Private Sub PaymentCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        ' お支払い中止しますか
        Modal.ModalType = ModalControl.ModalTypes.IsPaymentCancel
        Modal.UpdateModalType()
        Modal.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' One handler serves both buttons, so either press sends "Back". The waiting modal is shown
    ''' before the controller is notified, so the message is visible while the controller acts.
    ''' </summary>
    Private Sub ChangePaymentMethodButton_Click(sender As Object, e As RoutedEventArgs) Handles ChangePaymentMethodButton.ButtonClick, BackButton.ButtonClick
        ' 中止します
        ShowCancelModal()

        _WinCon.NotifyClick(Me, "Back")
    End Sub

    Private Sub TestButton_Click(sender As Object, e As RoutedEventArgs) Handles TestButton.Click
        _WinCon.NotifyClick(Me, "Test")
    End Sub

    ''' <summary>
    ''' The modal is hidden for every button type. Only "PaymentCancel" goes further, showing the
    ''' waiting modal and notifying the controller; any other button just dismisses it.
    ''' </summary>
    Private Sub ModalContinueButton_Click(sender As Object, e As ModalControl.ModalButtonEventArgs) Handles Modal.ModalButtonClick

        Modal.Visibility = Windows.Visibility.Collapsed

        Select Case e.ButtonType
            Case "PaymentCancel"
                ' 中止します
                ShowCancelModal()

                _WinCon.NotifyClick(Me, "PaymentCancel")
        End Select
    End Sub

    ''' <summary>
    ''' Sets the cancel modal type first, then the text and visibility. UpdateModalType comes last
    ''' so the type is applied to the shown modal.
    ''' </summary>
    Private Sub ShowCancelModal()
        Modal.ModalType = ModalControl.ModalTypes.IsCancel

        ' 中止します
        Modal.TitleText = "中止します" & vbCrLf & "お待ちください。"
        Modal.MessageText = ""
        Modal.Visibility = Windows.Visibility.Visible

        Modal.UpdateModalType()
    End Sub


End Class
