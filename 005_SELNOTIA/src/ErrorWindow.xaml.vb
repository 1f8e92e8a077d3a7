Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading
Imports AxSCANNERLib
Imports SELNOTIA.CommonConst
Imports SELNOTIA.Device
Imports System.Windows.Media.Animation

''' <summary>
''' Error screen for a failed transaction. It starts with a customer modal and the money unit
''' buzzer. It switches to a staff area after the A-B-A-B button sequence, a scanned "9999", a
''' management keylock state or an "Admin" window action. Staff then print receipts, check
''' settlement, run a balance inquiry, mark the sale as accounted or recover. Each final choice is
''' passed to _WinCon through NotifyClick.
''' </summary>
Public Class ErrorWindow
    Private _WinCon As WindowController
    Private _MoneyUnit As MoneyUnit
    Private _Scanner As BarcodeScanner
    Private _Dataman As DataManager
    Private _CAT As CatDevice
    ''' <summary>
    ''' Set on activation and cleared on deactivation. The one-second timer in ErrorWindow_Activated
    ''' starts the scanner only if this is still True, so a deactivation within that second cancels
    ''' the pending start.
    ''' </summary>
    Private _ActivateScanner As Boolean
    ''' <summary>
    ''' Becomes True once the timer has started the scanner. ErrorWindow_Deactivated stops the
    ''' scanner only when this is set.
    ''' </summary>
    Private _ScannerEnabled As Boolean
    Private _ErrorDate As String
    ''' <summary>
    ''' True means the money unit cannot show error guidance. AllButtonEnabled reads it to keep
    ''' ErrorGuidanceButton disabled, so the flag must be kept in step with that button.
    ''' </summary>
    Private _NonMoneyUnitGuidance As Boolean = True
    ''' <summary>
    ''' When True, RecoverButton_Click asks for confirmation before recovering without a confirmed
    ''' settlement.
    ''' </summary>
    Private _CreditResultUnChecked As Boolean
    ''' <summary>
    ''' Guidance text appended in ErrorWindow_Loaded. RePrintButton_Click finds this exact text
    ''' inside AdditionalInformation and replaces it, so the text must not change in between.
    ''' </summary>
    Private _CreditResultCheckMessage As String = ""
    Private IsReadValue As Boolean
    ''' <summary>
    ''' Declared WithEvents and reused for every fade-out, so its Completed event always reaches
    ''' CloseFadeCompleted.
    ''' </summary>
    Private WithEvents CloseDA As New DoubleAnimation()
    ''' <summary>
    ''' Set when the balance check or the settlement check cannot prove the outcome. Recover and
    ''' Accounted then ask for an extra confirmation first.
    ''' </summary>
    Private IsEmoneyUnknown As Boolean = False
    ''' <summary>
    ''' Set by the window actions before the fade-out starts, because CloseFadeCompleted reads it
    ''' only after the animation ends. When False, the balances are not evaluated.
    ''' </summary>
    Private IsReadValueCompleted As Boolean = False

    ''' <summary>
    ''' Takes the shared device and data instances, hides every staff-only button, and records the
    ''' error time. It stops the scanner until activation restarts it.
    ''' </summary>
    Public Sub New(ByVal wincon As WindowController)
        InitializeComponent()
        _WinCon = wincon
        _MoneyUnit = DeviceManager.GetMoneyUnit
        _Scanner = DeviceManager.GetScanner
        _Dataman = DataManager.GetInstance
        _CAT = DeviceManager.GetCreditTerminal

        PrintReceiptButton.Visibility = Windows.Visibility.Collapsed
        AccountedButton.Visibility = Windows.Visibility.Collapsed
        ReadValueButton.Visibility = Windows.Visibility.Collapsed
        RePrintButton.Visibility = Windows.Visibility.Collapsed
        ErrorGuidanceButton.Visibility = Windows.Visibility.Collapsed
        _WinCon.HideProgressWindow()

        ' エラー発生時刻を記録
        Dim errDate As DateTime = DateTime.Now
        ' Shown as year/month/day hour:minute without seconds. TransactionData keeps the full
        ' DateTime.
        _ErrorDate = errDate.ToString("yyyy/MM/dd HH:mm")
        ' Creating an empty TransactionData here means ErrorDate, ErrorHead and ErrorWindow_Loaded
        ' can read its members without a Nothing check.
        If _Dataman.TransactionData Is Nothing Then
            _Dataman.TransactionData = New TransactionData
        End If
        _Dataman.TransactionData.ErrorDate = errDate

        Scanner_Stop()

        ' Hidden rather than Collapsed, so the staff area keeps its layout space until Switch
        ' shows it.
        StaffArea.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The default "----" stays in place until the caller sets a code, and ErrorWindow_Loaded
    ''' copies whatever is set at load time into TransactionData.
    ''' </summary>
    Private _ErrorCode As String = "----"
    Public Property ErrorCode() As String
        Get
            Return _ErrorCode
        End Get
        Set(value As String)
            _ErrorCode = value
        End Set
    End Property

    Public Property AdditionalInformation As String
        Get
            Return AdditionalInformationTextBlock.Text
        End Get
        Set(value As String)
            AdditionalInformationTextBlock.Text = value
        End Set
    End Property

    ''' <summary>
    ''' An empty code gives the plain word for error. Any other value, including the default "----",
    ''' is shown after the error-code label.
    ''' </summary>
    Public ReadOnly Property ErrorCodeString As String
        Get
            If ErrorCode <> "" Then
                Return "エラーコード：" & ErrorCode
            Else
                Return "エラー"
            End If
        End Get
    End Property

    Public ReadOnly Property ErrorDetailMessage As String
        Get
            ' エラーコードからエラーメッセージを取得
            Return ErrorCodeManager.GetErrorMessage(ErrorCode)
        End Get
    End Property

    Public ReadOnly Property ErrorDate As String
        Get
            Return _ErrorDate
        End Get
    End Property

    ''' <summary>
    ''' Chooses a receipt heading only for contactless e-money payments; every other method gets "".
    ''' For TransitIC, a pending result check returns the failure-slip heading before the
    ''' incomplete-processing check runs. For Waon, an incomplete CreditTran gives the incomplete
    ''' heading, and otherwise the transaction-error heading. Other e-money methods fall through to
    ''' "".
    ''' </summary>
    Public ReadOnly Property ErrorHead As String
        Get
            Dim pm As PaymentMethod = _Dataman.TransactionData.PaymentMethod
            If PaymentMethodUtil.IsContactlessEmoneyPayment(pm) Then
                If _Dataman.TransactionData.IsCATResultCheckRequired AndAlso pm = PaymentMethod.TransitIC Then
                    Return "障害伝票"
                End If
                Dim cTran As CreditTransactionData = _Dataman.TransactionData.CreditTran
                If pm = PaymentMethod.Waon Then
                    If cTran IsNot Nothing AndAlso cTran.IsProcessingIncomplete Then
                        Return "処理未了"
                    End If
                    Return "取引エラー"
                End If
                If pm = PaymentMethod.TransitIC Then
                    If cTran IsNot Nothing AndAlso cTran.IsProcessingIncomplete Then
                        Return "処理未了レシート"
                    End If
                    Return "障害伝票"
                End If
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Rolling buffer that holds the last four hidden-button presses.
    ''' </summary>
    Private _Cmd As New System.Text.StringBuilder()

    Private Sub ButtonA_Click(sender As Object, e As RoutedEventArgs) Handles ButtonA.Click
        Command("A")
    End Sub

    Private Sub ButtonB_Click(sender As Object, e As RoutedEventArgs) Handles ButtonB.Click
        Command("B")
    End Sub

    ''' <summary>
    ''' Appends each press and drops the oldest character once there are more than four. Presses A,
    ''' A, B, A, B give "AABAB", which is trimmed to "ABAB" and matches. The buffer is cleared after
    ''' a match, so the next switch needs a fresh sequence.
    ''' </summary>
    Private Sub Command(c As String)
        _Cmd.Append(c)
        If _Cmd.Length > 4 Then
            _Cmd.Remove(0, 1)
        End If
        Dim cmd As String = _Cmd.ToString
        If cmd = "ABAB" Then
            Switch()
            Scanner_Stop()
            _Cmd.Length = 0
        End If
    End Sub

    ''' <summary>
    ''' Moves from the customer view to staff mode. It silences the buzzer and clears ReportError,
    ''' and the receipt and guidance buttons are shown only when they apply. Every trigger calls
    ''' this again, so each call also repeats the error-receipt printing in the last branch.
    ''' </summary>
    Private Sub Switch()
        Modal.Visibility = Windows.Visibility.Collapsed
        Message.Visibility = Windows.Visibility.Collapsed
        StaffArea.Visibility = Windows.Visibility.Visible
        _MoneyUnit.BuzzerOff()

        _Dataman.ReportError = False
        ' Pushes the cleared ReportError flag out at once, matching the push made when the error
        ' was raised in ErrorWindow_Loaded.
        _Dataman.UpdateNow()

        If _Dataman.TransactionData.Result = TransactionResult.Completed Then
            PrintReceiptButton.Visibility = Windows.Visibility.Visible
        Else
            PrintReceiptButton.Visibility = Windows.Visibility.Collapsed
        End If
        ' Stored inverted, because AllButtonEnabled re-enables ErrorGuidanceButton only while this
        ' is False.
        _NonMoneyUnitGuidance = Not _MoneyUnit.CanUseErrorGuidance()
        If Not _NonMoneyUnitGuidance Then
            ErrorGuidanceButton.Visibility = Windows.Visibility.Visible
        End If

        ' While the payment terminal reports a balance-read state, no receipt is printed. Staff
        ' are told to check the connections, and only the recover button is offered.
        If _CAT.IsReadValue Then
            ErrorDetailMessageLabel.Content = "エラーが発生しました"
            AdditionalInformationTextBlock.Text = "決済端末との接続やネットワークの接続を" & vbNewLine &
                                                  "確認後、復帰ボタンを押してください。"
            ExplainLabel.Content = ""
            RecoverButton.Visibility = Windows.Visibility.Visible
            PrintReceiptButton.Visibility = Windows.Visibility.Collapsed
            RePrintButton.Visibility = Windows.Visibility.Collapsed
        Else
            ' Outside the balance-read state, entering staff mode prints the error receipt
            ' automatically.
            PrintErrorReceipt(True)
        End If
    End Sub

    ''' <summary>
    ''' "Admin" behaves like any other staff trigger. The two read-value actions record the outcome
    ''' before starting the fade-out, which CloseFadeCompleted later evaluates. An abort also brings
    ''' the recover button back.
    ''' </summary>
    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        Select Case e.ActionName
            Case "Admin"
                Switch()
                Scanner_Stop()
            Case "CloseReadValue"
                IsReadValueCompleted = True
                CloseFadeReadValue(ReadValueArea)
            Case "AbortReadValue"
                IsReadValueCompleted = False
                RecoverButton.Visibility = Windows.Visibility.Visible
                CloseFadeReadValue(ReadValueArea)
            Case Else
                ' NOP
        End Select
    End Sub

    ''' <summary>
    ''' Subscribes the handlers that ErrorWindow_Closing removes, raises the customer alarm and
    ''' reports the error. It then adapts the staff guidance to the transaction state. ErrorCode and
    ''' AdditionalInformation must be set before the window loads, because they are copied into
    ''' TransactionData here.
    ''' </summary>
    Private Sub ErrorWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        AddHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        AddHandler _Scanner.ScanData, AddressOf Scanner_ScanData
        KeylockMonitor.Disable()

        ' 業務エラー発生時は釣銭機を鳴動させる
        Modal.ModalType = 3
        Modal.TitleText = "エラーが発生しました。"
        Modal.MessageText = "恐れ入りますが" & vbNewLine & "係員をお呼びください"
        Modal.UpdateModalType()
        Modal.Visibility = Windows.Visibility.Visible
        _MoneyUnit.BuzzerOn()

        _Dataman.ReportError = True
        _Dataman.UpdateNow()

        _Dataman.TransactionData.ErrorCode = ErrorCode
        _Dataman.TransactionData.ErrorMessage = AdditionalInformationTextBlock.Text

        IsReadValue = False
        Dim pm = _Dataman.TransactionData.PaymentMethod
        Dim cTran As CreditTransactionData = _Dataman.TransactionData.CreditTran

        ' A pending payment result check takes precedence: this branch returns early, so the
        ' incomplete-processing branch below never runs for it.
        If DataManager.GetInstance().TransactionData.IsCATResultCheckRequired Then
            '決済成立未確認のエラー時
            Logger.WriteTrace("DEBUG", "泣き別れ")
            ' A multi-terminal payment is named as a credit card in the guidance text.
            If pm = PaymentMethod.MultiIF Then
                pm = PaymentMethod.CreditCard
            End If
            'ガイダンス作成
            _CreditResultCheckMessage = "精算機では会計は未登録ですが、" & vbCr &
                    PaymentMethodUtil.GetName(pm) & "の決済は成立している可能性があります。" & vbCr &
                    "「決済成立確認」ボタンを押して、決済状況の" & vbCr & "確認をしてください。"
            ' A line break separator is added only when text is already present. With an empty
            ' AdditionalInformation, the guidance becomes the whole text.
            AdditionalInformation &= If(String.IsNullOrWhiteSpace(AdditionalInformation), "", vbCr) & _CreditResultCheckMessage
            RePrintButton.Visibility = Windows.Visibility.Visible
            ' Hidden so that staff must run the settlement check first. RePrintButton_Click makes
            ' the button visible again.
            RecoverButton.Visibility = Windows.Visibility.Hidden
            AdditionalInformationBorder.Background = New SolidColorBrush(System.Windows.Media.Colors.White)
            AdditionalInformationBorder.BorderBrush = New SolidColorBrush(System.Windows.Media.Colors.Red)
            AdditionalInformationBorder.BorderThickness = New Thickness(5)
            AdditionalInformationTextBlock.Margin = New Thickness(35, 0, 0, 0)
            Return
        End If

        '処理未了
        If cTran IsNot Nothing AndAlso cTran.IsProcessingIncomplete Then
            Logger.WriteTrace("DEBUG", "処理未了")

            ErrorDetailMessageLabel.Content = "処理未了が発生しました"
            ' For these four e-money methods the outcome is resolved by a balance inquiry on the
            ' card. IsReadValue is set and ReadValueButton is offered in place of recover.
            If pm = PaymentMethod.Waon OrElse pm = PaymentMethod.TransitIC OrElse pm = PaymentMethod.Nanaco OrElse pm = PaymentMethod.Edy Then
                _Dataman.TransactionData.CreditTran = cTran
                ExplainLabel.Content = ""
                AdditionalInformationTextBlock.Text = "精算機では会計は未登録ですが、" & vbCr &
                                PaymentMethodUtil.GetName(pm) & "の決済は成立している可能性があります。" & vbCr &
                                "「残高照会」ボタンを押して、決済状況の" & vbCr & "確認をしてください。"
                IsReadValue = True
                RecoverButton.Visibility = Windows.Visibility.Collapsed
                AccountedButton.Visibility = Windows.Visibility.Collapsed
                ReadValueButton.Visibility = Windows.Visibility.Visible
                ReadValueButton.IsEnabled = True
                AdditionalInformationBorder.Background = New SolidColorBrush(System.Windows.Media.Colors.White)
                AdditionalInformationBorder.BorderBrush = New SolidColorBrush(System.Windows.Media.Colors.Red)
                AdditionalInformationBorder.BorderThickness = New Thickness(5)
                AdditionalInformationTextBlock.Margin = New Thickness(35, 0, 0, 0)
            ElseIf pm = PaymentMethod.ID OrElse pm = PaymentMethod.QuicPay Then
                ExplainLabel.Content = ""
                AdditionalInformationTextBlock.Text = "精算機では会計未登録です。" & vbCr &
                                      "「復帰」ﾎﾞﾀﾝを押し有人レジで会計をしてください。"
                AdditionalInformationBorder.Background = New SolidColorBrush(System.Windows.Media.Colors.White)
                AdditionalInformationBorder.BorderBrush = New SolidColorBrush(System.Windows.Media.Colors.Red)
                AdditionalInformationBorder.BorderThickness = New Thickness(5)
                AdditionalInformationTextBlock.Margin = New Thickness(35, 0, 0, 0)
            End If
            Return
        End If
    End Sub

    ''' <summary>
    ''' Undoes everything ErrorWindow_Loaded set up: handlers, buzzer and the reported error flag.
    ''' The scanner reference is released after stopping it.
    ''' </summary>
    Private Sub ErrorWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyClass.Closing
        RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
        RemoveHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        RemoveHandler _Scanner.ScanData, AddressOf Scanner_ScanData
        _MoneyUnit.BuzzerOff()

        Scanner_Stop()
        _Scanner = Nothing

        _Dataman.ReportError = False
    End Sub

    ''' <summary>
    ''' Each activation creates its own one-second timer that fires once. The delay lets a quick
    ''' deactivation clear _ActivateScanner before the scanner actually starts.
    ''' </summary>
    Private Sub ErrorWindow_Activated(sender As Object, e As EventArgs) Handles MyClass.Activated
        If _Scanner IsNot Nothing Then
            _ActivateScanner = True
        End If
        Dim timer As New DispatcherTimer
        timer.Interval = New TimeSpan(0, 0, 0, 1)
        timer.Start()
        AddHandler timer.Tick,
            Sub(so, eo)
                timer.Stop()
                If _ActivateScanner Then
                    _ScannerEnabled = True
                    _Scanner.Start()
                End If
            End Sub
    End Sub

    Private Sub ErrorWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        _ActivateScanner = False
        If _ScannerEnabled Then
            Scanner_Stop()
        End If
    End Sub

    Private Sub Scanner_Stop()
        If _Scanner IsNot Nothing Then
            _Scanner.Stop()
        End If
    End Sub

    ''' <summary>
    ''' The code is compared after trimming, so surrounding whitespace or line endings from the
    ''' scanner still match "9999". StopReading ends the read after the switch.
    ''' </summary>
    Private Sub Scanner_ScanData(ByVal sender As Object, ByVal e As BarcodeScanner.ScanDataEventArgs)
        If e.Data.Trim = "9999" Then
            Switch()
            e.StopReading = True
        End If
    End Sub

    ''' <summary>
    ''' Turning the keylock to the management position enters staff mode, just as the button
    ''' sequence does.
    ''' </summary>
    Private Sub MoneyUnit_KeylockStatus(sender As Object, e As MoneyUnit.KeylockStatusEventArgs)
        If e.LockState = KeylockState.Management Then
            Switch()
            Scanner_Stop()
        End If
    End Sub

    ''' <summary>
    ''' When the transaction controller is already in its initial state, the window just closes.
    ''' Otherwise an unconfirmed settlement may need confirmation. While the money unit can still
    ''' show error guidance, staff are sent to that guidance and recovery does not happen yet.
    ''' </summary>
    Private Sub RecoverButton_Click(sender As Object, e As RoutedEventArgs) Handles RecoverButton.Click
        If TypeOf TransactionController.GetInstance.CurrentState Is InitialState Then
            Close()
        Else
            If _CreditResultUnChecked AndAlso Not ConfirmWindow.ShowConfirm("決済成立の確認ができていません" & vbCr & "復帰してもよろしいですか？", "はい", "いいえ") Then
                Exit Sub
            End If
            If _MoneyUnit.CanUseErrorGuidance Then
                MessageWindow.ShowMessage("ガイダンスに従って" & vbCr &
                                          "釣銭機のエラーを解消してください。")
                _MoneyUnit.ShowErrorGuidance()
                Exit Sub
            End If

            ' An undetermined e-money result asks staff to confirm cancelling the sale before
            ' recovering.
            If IsEmoneyUnknown Then
                If ConfirmWindow.ShowConfirm("決済が成立していないため、" & vbCr & "会計をキャンセルしてよろしいですか？" & vbCr &
                                             "有人レジでお会計をしてください。", "はい", "いいえ") Then
                    Recover()
                End If
            Else
                Recover()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Buttons stay disabled here, since _WinCon takes over after the "Recover" notification. A
    ''' completed transaction gets its receipt printed before the notification.
    ''' </summary>
    Private Sub Recover()
        AllButtonDisabled()
        If _Dataman.TransactionData.Result = TransactionResult.Completed Then
            PrintReceipt(False)
        End If
        _WinCon.NotifyClick(Me, "Recover")
    End Sub

    Private Sub PrintReceiptButton_Click(sender As Object, e As RoutedEventArgs) Handles PrintReceiptButton.Click
        AllButtonDisabled()
        PrintReceipt(True)
        AllButtonEnabled()
    End Sub

    ''' <summary>
    ''' Only initializes the printer through DeviceManager.
    ''' </summary>
    Private Sub PrintReceipt(reprint As Boolean)
        DeviceManager.GetPrinter.InitMachine()
    End Sub

    ''' <summary>
    ''' Flags CreditTran as a reprint before printing, when one exists, so the error receipt is
    ''' printed as a reprint.
    ''' </summary>
    Private Sub ErrorReceiptButton_Click(sender As Object, e As RoutedEventArgs) Handles ErrorReceiptButton.Click
        AllButtonDisabled()
        If _Dataman.TransactionData.CreditTran IsNot Nothing Then
            _Dataman.TransactionData.CreditTran.Reprint = True
        End If
        PrintErrorReceipt(False)
        AllButtonEnabled()
    End Sub

    ''' <summary>
    ''' Initializes the printer before printing the whole TransactionData as an error receipt.
    ''' </summary>
    Private Sub PrintErrorReceipt(logging As Boolean)
        DeviceManager.GetPrinter.InitMachine()
        DeviceManager.GetPrinter.PrintErrorReceipt(_Dataman.TransactionData)
    End Sub

    ''' <summary>
    ''' If the guidance is no longer available, the flag is set and the button is disabled directly,
    ''' because AllButtonEnabled would otherwise re-enable it.
    ''' </summary>
    Private Sub ErrorGuidanceButton_Click(sender As Object, e As RoutedEventArgs) Handles ErrorGuidanceButton.Click
        AllButtonDisabled()
        If _MoneyUnit.CanUseErrorGuidance() Then
            _MoneyUnit.ShowErrorGuidance()
        Else
            MessageWindow.ShowMessage("既にエラーは復旧しています。" & vbCr &
                                      "復帰ボタンを押してください。")
            _NonMoneyUnitGuidance = True
            ErrorGuidanceButton.IsEnabled = False
        End If
        AllButtonEnabled()
    End Sub

    ''' <summary>
    ''' An undetermined e-money result needs an extra confirmation before the order is marked as
    ''' accounted.
    ''' </summary>
    Private Sub AccountedButton_Click(sender As Object, e As RoutedEventArgs) Handles AccountedButton.Click
        If IsEmoneyUnknown Then
            If ConfirmWindow.ShowConfirm("会計済み（受注成立）にしてよろしいですか？", "はい", "いいえ") Then
                Accounted()
            End If
            Exit Sub
        End If
        Accounted()
    End Sub

    ''' <summary>
    ''' Marks the order as completed. A multi-terminal payment is rewritten to credit card in
    ''' TransactionData itself, not just for display.
    ''' </summary>
    Private Sub Accounted()

        Dim checked As Boolean = True
        Dim pm = _Dataman.TransactionData.PaymentMethod
        If PaymentMethodUtil.IsCardPayment(pm) Then
            If pm = PaymentMethod.MultiIF Then
                'マルチ端末で完了はクレジット扱い
                _Dataman.TransactionData.PaymentMethod = PaymentMethod.CreditCard
            End If
        End If

        ' With no terminal data, staff must confirm. A "yes" creates a CreditTransactionData with
        ' blank fields; a "no" leaves checked False, so nothing below is notified.
        If _Dataman.TransactionData.CreditTran Is Nothing Then
            'マスタ部分は空で作成
            checked = False
            If ConfirmWindow.ShowConfirm("決済成立確認ができていませんが" & vbCr & "会計済み（受注成立）にしてよろしいですか？", "はい", "いいえ") Then
                Dim types = New Dictionary(Of PaymentMethod, String)
                types.Add(PaymentMethod.TransitIC, "03")
                types.Add(PaymentMethod.ID, "04")
                types.Add(PaymentMethod.QuicPay, "05")
                types.Add(PaymentMethod.Waon, "06")
                checked = True
                Dim credTran As New CreditTransactionData
                credTran.MemberCode3 = ""
                credTran.AuthNo = ""
                credTran.SlipNo = ""
                credTran.SprwID = ""
                credTran.CardSeqNo = ""
                _Dataman.TransactionData.CreditTran = credTran
            End If
        End If

        With _Dataman.TransactionData
            ' Falls back to the billed amount when no charge was recorded. For example, a
            ' ChargeAmount of 0 and a BilledAmount of 1500 store 1500 as the charge.
            If .CreditTran IsNot Nothing AndAlso .CreditTran.ChargeAmount = 0 AndAlso .BilledAmount > 0 Then
                .CreditTran.ChargeAmount = .BilledAmount
            End If
        End With

        ' When checked is True, CreditTran is not Nothing: it either already existed or was just
        ' created. The incomplete and result-check flags are cleared before the controller is
        ' told.
        If checked Then
            _Dataman.TransactionData.CreditTran.IsProcessingIncomplete = False
            _Dataman.TransactionData.CreditTran.IsSettlementIncomplete = False
            _Dataman.TransactionData.IsCATResultCheckRequired = False
            _WinCon.NotifyClick(Me, "Accounted")
        End If
    End Sub

    ''' <summary>
    ''' A balance inquiry must use the same card that was used to pay. With no card number on
    ''' record, staff confirm this in general terms. Otherwise they confirm the stored number, and a
    ''' "no" stops the inquiry.
    ''' </summary>
    Private Sub ReadValueButton_Click(sender As Object, e As RoutedEventArgs) Handles ReadValueButton.Click
        Dim cardNo As String = _Dataman.TransactionData.CreditTran.MemberCode2
        If cardNo = "" Then
            If Not ConfirmWindow.ShowConfirm("決済情報が取得できなかっため残高照会するカードが" & vbCr &
                                             "お客様が支払いに使用したカードか確認してください。", "はい", "いいえ") Then
                MessageWindow.ShowMessage("決済時と同じカードで残高照会を行う" & vbCr &
                    "必要があります。" & vbCr &
                    "カード番号を改めて確認してください")
                Exit Sub
            End If
        Else
            If Not ConfirmWindow.ShowConfirm("残高照会するお客様のカード番号を確認してください。" & vbCr &
                "カード番号は「" & cardNo & "」ですか？", "はい", "いいえ") Then
                MessageWindow.ShowMessage("決済時と同じカードで残高照会を行う" & vbCr &
                    "必要があります。" & vbCr &
                    "カード番号を改めて確認してください")
                Exit Sub
            End If
        End If

        ' Fades the inquiry panel in and tells the controller to run the read. The result comes
        ' back later through the CloseReadValue or AbortReadValue window actions.
        OpenFadeReadValue(ReadValueArea)
        AllButtonDisabled()
        ReadValue()
        AllButtonEnabled()
        ExplainLabel.Content = ""
    End Sub

    ''' <summary>
    ''' Called around every blocking action so staff cannot start a second device operation while
    ''' one is running.
    ''' </summary>
    Private Sub AllButtonDisabled()
        ErrorReceiptButton.IsEnabled = False
        ErrorReceiptButton.IsEnabled = False
        ErrorReceiptButton.IsEnabled = False
        ErrorGuidanceButton.IsEnabled = False
        AccountedButton.IsEnabled = False
        ReadValueButton.IsEnabled = False
        RePrintButton.IsEnabled = False
        RecoverButton.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Restores IsEnabled only; visibility is not affected. The guidance button stays disabled once
    ''' the money unit can no longer guide.
    ''' </summary>
    Private Sub AllButtonEnabled()
        ErrorReceiptButton.IsEnabled = True
        ErrorReceiptButton.IsEnabled = True
        ErrorReceiptButton.IsEnabled = True
        If Not _NonMoneyUnitGuidance Then
            ErrorGuidanceButton.IsEnabled = True
        End If
        AccountedButton.IsEnabled = True
        ReadValueButton.IsEnabled = True
        RePrintButton.IsEnabled = True
        RecoverButton.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Logs the payment method before asking the controller to run the balance read.
    ''' </summary>
    Private Sub ReadValue()
        Logger.WriteTrace("DEBUG", "PaymentMethod[{0}]", _Dataman.TransactionData.PaymentMethod.ToString)
        _WinCon.NotifyClick(Me, "ReadValue")
    End Sub

    ''' <summary>
    ''' Brings the recover button back so staff can leave after cancelling, then tells the
    ''' controller that the read was cancelled.
    ''' </summary>
    Private Sub ReadValueCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles ReadValueCancelButton.Click
        RecoverButton.Visibility = Windows.Visibility.Visible
        _WinCon.NotifyClick(Me, "ReadValueCancel")
    End Sub

    ''' <summary>
    ''' Builds a fresh 200 ms opacity animation from 0 to 1 on each call. The grid is made visible
    ''' before the storyboard begins so the fade can be seen.
    ''' </summary>
    Private Sub OpenFadeReadValue(ByVal grid As System.Windows.Controls.Grid)
        Dim sb As New Storyboard()
        Dim FadeDA As New DoubleAnimation()
        FadeDA.From = 0.0
        FadeDA.To = 1.0
        FadeDA.Duration = TimeSpan.FromMilliseconds(200)
        'アニメーションの対象と変更するプロパティを設定
        Storyboard.SetTargetProperty(FadeDA, New PropertyPath("Opacity"))
        sb.Children.Add(FadeDA)

        'フェードイングアウト開始
        grid.Visibility = Windows.Visibility.Visible
        sb.Begin(grid)
    End Sub

    ''' <summary>
    ''' Reuses the CloseDA field rather than a new animation, so its Completed event runs
    ''' CloseFadeCompleted. The grid stays visible until that handler hides ReadValueArea.
    ''' </summary>
    Private Sub CloseFadeReadValue(ByVal grid As System.Windows.Controls.Grid)
        Dim sb As New Storyboard()
        CloseDA.From = 1.0
        CloseDA.To = 0.0
        CloseDA.Duration = TimeSpan.FromMilliseconds(200)
        'アニメーションの対象と変更するプロパティを設定
        Storyboard.SetTargetProperty(CloseDA, New PropertyPath("Opacity"))
        sb.Children.Add(CloseDA)

        'フェードイングアウト開始
        sb.Begin(grid)
    End Sub

    ''' <summary>
    ''' Decides the e-money outcome from the balances. Equal before and after balances mean no
    ''' charge was taken. The before balance minus the charge equalling the after balance means it
    ''' was taken. Any other result needs the printed receipt. For a before balance of 5000 and a
    ''' charge of 1200: 5000 after means unaccounted, 3800 means accounted, and 4000 means
    ''' undetermined.
    ''' </summary>
    Private Sub CloseFadeCompleted() Handles CloseDA.Completed
        ReadValueArea.Visibility = Windows.Visibility.Hidden

        Dim TranData = _Dataman.TransactionData.CreditTran
        Dim isEmoneyEnable As Boolean = False
        Dim Message As String = ""
        Dim Explain As String = ""
        Dim beforeAmount As Integer = 0
        Dim afterAmount As Integer = 0
        Dim useAmount As Integer = 0

        If IsReadValueCompleted Then
            ' A blank balance counts as 0. Text that is not numeric would make CType throw.
            beforeAmount = If(TranData.BeforeBalance.Trim <> "", CType(TranData.BeforeBalance, Integer), 0)
            afterAmount = If(TranData.AfterBalance.Trim <> "", CType(TranData.AfterBalance, Integer), 0)
            useAmount = TranData.ChargeAmount

            If beforeAmount = afterAmount Then
                Message = "決済前残高と現在の残高金額が同じなため" & vbCrLf &
                          "「未会計」を押した後、有人レジで再度会計を" & vbCrLf &
                          "行なってください。"
                Explain = "決済前残高と現在の残高金額が同じなため" & vbCrLf &
                          "「未会計」を押した後、有人レジで再度会計を" & vbCrLf &
                          "行なってください。" & vbCrLf & vbCrLf &
                          "決済前残高：" & beforeAmount.ToString("#,0") & "円" & vbCrLf &
                          "現在残高　：" & afterAmount.ToString("#,0") & "円" & vbCrLf &
                          "決済金額　：" & useAmount.ToString("#,0") & "円" & vbCrLf
                ' The recover button is relabelled as "not accounted", so pressing it cancels the
                ' sale.
                RecoverButton.Content = "未会計"
                RecoverButton.Visibility = Windows.Visibility.Visible
            ElseIf beforeAmount - useAmount = afterAmount Then
                Message = "現在の残高金額が決済前残高から" & vbCrLf &
                          "決済金額分引かれているため「会計済」を" & vbCrLf &
                          "押して、会計を完了してください。"
                Explain = "現在の残高金額が決済前残高から決済金額分" & vbCrLf &
                          "引かれているため「会計済」を押して" & vbCrLf &
                          "会計を完了してください。" & vbCrLf & vbCrLf &
                          "決済前残高：" & beforeAmount.ToString("#,0") & "円" & vbCrLf &
                          "現在残高　：" & afterAmount.ToString("#,0") & "円" & vbCrLf &
                          "決済金額　：" & useAmount.ToString("#,0") & "円" & vbCrLf
                ' The balance shows the charge was taken, so the accounted button is offered for
                ' completing the sale.
                AccountedButton.Visibility = Windows.Visibility.Visible
            Else
                '電子マネー障害レシートを印刷する
                DeviceManager.GetPrinter.PrintProcessingIncompleteReceipt(TranData, _Dataman.TransactionData.PaymentMethod)
                Message = "決済状況の確認が必要です。" & vbCr &
                          "印刷された「電子マネー障害レシート」に記載の" & vbCr &
                          "処理に従って確認してください。"
                Explain = "「※電子マネー障害レシート※」を確認し、" & vbCr &
                          "状況に応じて記載されている処理(未会計または会計済)を" & vbCr &
                          "選択してください。"
                RecoverButton.Content = "未会計"
                RecoverButton.Visibility = Windows.Visibility.Visible
                AccountedButton.Visibility = Windows.Visibility.Visible
                ' Both choices stay open, and each one now asks for an extra confirmation.
                IsEmoneyUnknown = True
                If isEmoneyEnable Then
                    AccountedButton_Click(New Object, New RoutedEventArgs())
                End If
            End If

            ' The short text goes to a message box, and the longer text with the amounts,
            ' formatted with thousands separators, stays on screen.
            MessageWindow.ShowMessage(Message)
            AdditionalInformationTextBlock.Text = Explain
        End If
    End Sub

    '決済成立確認
    Private Sub RePrintButton_Click(sender As Object, e As RoutedEventArgs) Handles RePrintButton.Click

        ' Runs the settlement check for this payment. For card-type methods, only the part of
        ' AdditionalInformation added in ErrorWindow_Loaded is replaced. For other methods the
        ' guidance is rewritten and the visible buttons change with the result.
        Dim pm = _Dataman.TransactionData.PaymentMethod

        'マルチ判定を一旦抜く
        If pm = PaymentMethod.MultiIF Then
            pm = PaymentMethod.CreditCard
        End If

        MessageWindow.ShowMessage(PaymentMethodUtil.GetName(pm) & "の決済成立確認をします。")

        AllButtonDisabled()
        'クレジット結果確認明細を取得し、印刷する
        Dim result As Integer = CreditResultCheckWindow.ShowCreditResultCheckWindow(pm)
        AllButtonEnabled()
        ' Shown after any check result, so staff can always leave after checking.
        RecoverButton.Visibility = Windows.Visibility.Visible

        Select Case pm
            ' Card-type methods: only results 1 and 2 produce guidance. Any other result exits
            ' with the text unchanged.
            Case PaymentMethod.CreditCard, PaymentMethod.ContactlessEmv, PaymentMethod.MultiIF, PaymentMethod.DebitCard, PaymentMethod.UnionPay

                ' 操作ガイダンスの作成
                Dim msg As String = ""
                'マルチはクレジット扱い
                If pm = PaymentMethod.MultiIF Then
                    pm = PaymentMethod.CreditCard
                End If

                Select Case result
                    Case 1
                        'ボタンに決済の成立が失敗していたときのメッセージを作成
                        msg = PaymentMethodUtil.GetName(pm) & "の決済は成立していませんでした。" & vbCr &
                            "「復帰」ボタンを押し、有人レジで改めて" & vbCr & "お会計をしてください"
                    Case 2
                        'ボタンに再印刷明細ガイダンスを作成
                        msg = "「" & PaymentMethodUtil.GetSlipHeaderName(pm) & "」の①～③を確認し、" & vbCr &
                              "一致している場合はＰＯＳで精算機ＭＥＮＵの「会計取消」を" & vbCr &
                              "実施し、有人レジで改めてお会計をしてください。" & vbCr &
                              "一致していない場合はそのまま有人レジでお会計を" & vbCr &
                              "してください。"
                End Select
                If msg = "" Then
                    Exit Sub
                End If
                ' Replace has an effect only while AdditionalInformation still contains the exact
                ' text added in ErrorWindow_Loaded.
                AdditionalInformation = AdditionalInformation.Replace(_CreditResultCheckMessage, msg)


            ' Other methods start from a default text that asks for a settlement check. Result 0
            ' keeps that text and offers the accounted button. Results 1, 2 and 3 replace it, and
            ' the whole text block is overwritten.
            Case Else

                Dim msg As String = "ｸﾚｼﾞｯﾄ端末から決済情報が取得できませんでした。" & vbCr &
                            PaymentMethodUtil.GetName(pm) & "の決済は成立している可能性があります。" & vbCr &
                            "「決済成立確認」ボタンを押して、決済状況の" & vbCr & "確認をしてください。"


                Select Case result
                    Case 0
                        AccountedButton.Visibility = Windows.Visibility.Visible
                    Case 1
                        AccountedButton.Visibility = Windows.Visibility.Collapsed
                        msg = PaymentMethodUtil.GetName(pm) & "の決済は成立していませんでした。" & vbCr &
                            "「復帰」ボタンを押し、有人レジで改めて" & vbCr & "お会計をしてください。"
                    Case 2
                        AccountedButton.Visibility = Windows.Visibility.Visible
                        '会計済
                        msg = "「" & PaymentMethodUtil.GetName(pm) & "取引伝票」の①～③を確認し" & vbCr &
                              "一致している場合は「会計済」ボタンを押して" & vbCr &
                              "受注を成立させてください。" & vbCr &
                              "一致していない場合は、「復帰」ﾎﾞﾀﾝを押し" & vbCr &
                              "有人レジで改めてお会計をしてください。" & vbCr
                        ' Slip-based confirmation leaves the outcome open, so the accounted and
                        ' recover actions will ask for confirmation.
                        IsEmoneyUnknown = True
                    Case 3
                        ' Result 3 switches the screen to the balance-inquiry path and hides the
                        ' settlement-check and recover buttons.
                        ReadValueButton.Visibility = Windows.Visibility.Visible
                        RePrintButton.Visibility = Windows.Visibility.Collapsed
                        RecoverButton.Visibility = Windows.Visibility.Collapsed
                        '残高照会
                        msg = PaymentMethodUtil.GetName(pm) & "の残高照会を行なって決済端末に表示される" & vbCr &
                              "残高金額と処理未了レシートの残高を確認をしてください。" & vbCr &
                              "また処理未了ﾚｼｰﾄのｶｰﾄﾞ番号と残高照会するｶｰﾄﾞ番号が" & vbCr &
                              "同じか確認してください。対象カードがない場合は残高照会を" & vbCr &
                              "押して取消した後、復帰して会計を中止してください。"
                End Select

                ExplainLabel.Content = ""
                AdditionalInformationTextBlock.Text = msg

        End Select
    End Sub

    ''' <summary>
    ''' Initializes the printer and then prints the error receipt for the current TransactionData.
    ''' </summary>
    Private Sub PrintMiryoReceipt()
        DeviceManager.GetPrinter.InitMachine()
        DeviceManager.GetPrinter.ErrorReceipt(_Dataman.TransactionData)

    End Sub
End Class
