Imports System.ComponentModel
Imports System.Text
Imports System.Windows

''' <summary>
''' Shows a payment error screen in one of two modes, chosen by DisplayType before the window loads.
''' In Error mode, Loaded subscribes to window-controller, keylock, scanner and printer events,
''' turns on the money unit buzzer and sets DataManager.ReportError. In that mode staff can open a
''' staff area through Switch, and Closing undoes those subscriptions and flags. Every other display
''' type only swaps to the warning view with a fixed title and message. Buttons report the user's
''' choice through WindowController.NotifyClick, and in Error mode the scanner starts one second
''' after activation and stops on deactivation, close or staff switch.
''' </summary>
Public Class MobileErrorWindow

    'エラー表示タイプ
    Public Enum ErrorDispType
        [Error]
        TryAgain
        NotEnoughFunds
        CodeExpired
        NotSupported
        UpperLimited
        NotPay
        PayError
        OtherError
    End Enum

    Private _WinCon As WindowController             'ウィンドウコントロール
    Private _MoneyUnit As MoneyUnit                 '釣銭釣札機
    Private _Scanner As BarcodeScanner              'スキャナー
    Private _Dataman As DataManager                 'データマネージャー
    Private _Printer As ReceiptPrinter              'レシートプリンター
    Private _ActivateScanner As Boolean             'このウィンドウでスキャナーを読み込み可能とするフラグ
    Private _ScannerEnabled As Boolean              'スキャナー読込動作中かどうかを示すフラグ
    ''' <summary>
    ''' Starts as "----", so ErrorCodeString and ErrorDetailMessage use this code until a caller
    ''' assigns ErrorCode.
    ''' </summary>
    Private _ErrorCode As String = "----"
    Private _AdditionalInformation As String
    Private _AllowRetry As Boolean
    Private _DisplayType As ErrorDispType
    ''' <summary>
    ''' Holds at most the last four hidden-button presses, so Command can match the staff sequence.
    ''' </summary>
    Private _Cmd As New StringBuilder

    Public Sub New(wincon As WindowController)
        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me._WinCon = wincon
        Me._MoneyUnit = DeviceManager.GetMoneyUnit()
        Me._Scanner = DeviceManager.GetScanner()
        Me._Dataman = DataManager.GetInstance()
        Me._Printer = DeviceManager.GetPrinter()
    End Sub

    Public Property ErrorCode As String
        Get
            Return _ErrorCode
        End Get
        Set(value As String)
            _ErrorCode = value
        End Set
    End Property
    Public Property AdditionalInformation As String
        Get
            Return _AdditionalInformation
        End Get
        Set(value As String)
            _AdditionalInformation = value
        End Set
    End Property

    Public ReadOnly Property ErrorCodeString As String
        Get
            Return "エラーコード：" & _ErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Looked up from ErrorCodeManager on each read, so it always follows the current ErrorCode.
    ''' </summary>
    Public ReadOnly Property ErrorDetailMessage As String
        Get
            Return ErrorCodeManager.GetErrorMessage(_ErrorCode)
        End Get
    End Property

    ''' <summary>
    ''' Read on Loaded in Error mode. True hides the recover panel and keeps retry; False hides the
    ''' retry panel instead.
    ''' </summary>
    Public Property AllowRetry As Boolean
        Get
            Return _AllowRetry
        End Get
        Set(value As Boolean)
            _AllowRetry = value
        End Set
    End Property


    ''' <summary>
    ''' Must be set before the window loads, because Loaded, Closing and Activated all branch on it
    ''' and only Error wires device events.
    ''' </summary>
    Public Property DisplayType As ErrorDispType
        Get
            Return _DisplayType
        End Get
        Set(value As ErrorDispType)
            _DisplayType = value
        End Set
    End Property

    Private Sub ButtonA_Click(sender As Object, e As RoutedEventArgs) Handles ButtonA.Click
        Command("A")
    End Sub

    Private Sub ButtonB_Click(sender As Object, e As RoutedEventArgs) Handles ButtonB.Click
        Command("B")
    End Sub

    ''' <summary>
    ''' Appends the press, then trims the buffer from the front once it passes four characters,
    ''' giving a sliding window. For example, presses A,A,B,A,B become "AABAB" and then "ABAB". That
    ''' match opens the staff area, stops the scanner and clears the buffer, so the next match needs
    ''' four fresh presses.
    ''' </summary>
    Private Sub Command(c As String)
        _Cmd.Append(c)
        If _Cmd.Length > 4 Then _Cmd.Remove(0, 1)
        Select Case _Cmd.ToString
            Case "ABAB"
                Switch()
                Scanner_Stop()
                _Cmd.Length = 0
        End Select
    End Sub
    ''' <summary>
    ''' Shared staff entry, reached from the ABAB sequence, the "Admin" window action, a "9999" scan
    ''' and the keylock Management position. It hides the customer modal and message, silences the
    ''' buzzer and clears ReportError before printing an error receipt and possibly opening
    ''' guidance.
    ''' </summary>
    Private Sub Switch()
        Me.Modal.Visibility = Windows.Visibility.Hidden
        Me.Message.Visibility = Windows.Visibility.Hidden
        Me.StaffArea.Visibility = Windows.Visibility.Visible

        _MoneyUnit.BuzzerOff()

        With _Dataman
            .ReportError = False
            .UpdateNow()
        End With

        Dim tran = _Dataman.TransactionData

        ' Through the null-conditional chain, a missing transaction or credit record yields a
        ' Nothing string, which VB compares as equal to "". So the receipt prints only for a
        ' present, non-empty error message.
        If tran?.CreditTran?.ErrorMsg <> "" Then
            'エラーレシート印字
            _Printer.CATPrintError(tran)
        End If


        Dim _Guidance As String = ErrorCodeManager.GetExistGuidance(ErrorCode)

        If _Guidance <> "" Then

            ' RecoverPanel is still visible here only when AllowRetry was False. Only then is
            ' GuidanceButton shown and the guidance window opened automatically.
            If Me.RecoverPanel.Visibility = Windows.Visibility.Visible Then
                Me.GuidanceButton.Visibility = Windows.Visibility.Visible
                Me.RecoverButton.Margin = New Thickness(20)
                Me.GuidanceButton.Visibility = Windows.Visibility.Visible
                Dim guidanceWindow As New ErrorGuidanceWindow
                ' The code and guidance folder are passed through members on the
                ' ErrorGuidanceWindow type before the dialog is shown.
                ErrorGuidanceWindow.code = ErrorCode
                ErrorGuidanceWindow.folder = _Guidance
                Util.ExeTimer(10, Sub() guidanceWindow.ShowDialog())
            End If

        End If


    End Sub


    ''' <summary>
    ''' Subscribed only in Error mode. The "Admin" action gives the same staff switch as the button
    ''' sequence.
    ''' </summary>
    Private Sub _WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        Select Case e.ActionName
            Case "Admin"
                Switch()
                Scanner_Stop()
        End Select
    End Sub
    Private Sub MobileErrorWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Only Error mode subscribes device and controller events and turns on the buzzer and
        ' ReportError. Closing checks the same condition to unsubscribe, so DisplayType must stay
        ' unchanged while the window is open.
        If Me.DisplayType = ErrorDispType.Error Then
            AddHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
            AddHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
            AddHandler _Scanner.ScanData, AddressOf Scanner_ScanData
            AddHandler Me._Printer.PrintError, AddressOf Me.Printer_PrintError
            KeylockMonitor.Disable()
            _MoneyUnit.BuzzerOn()
            With _Dataman
                .ReportError = True
                .UpdateNow()
            End With
            If Me.AllowRetry Then
                Me.RecoverPanel.Visibility = Windows.Visibility.Hidden
            Else
                Me.RetryPanel.Visibility = Windows.Visibility.Hidden
            End If
            Me.Modal.TitleText = "エラーが発生しました"
            Me.Modal.MessageText = "恐れ入りますが係員をお呼びください。"

        Else
            Me.ErrorView.Visibility = Windows.Visibility.Hidden
            Me.WarningView.Visibility = Windows.Visibility.Visible
            Logger.WriteTrace("MobileErrorWindow", "DisplayType[{0}]", Me.DisplayType)
            ' Each warning type sets its own title and message, with vbCr splitting lines. Error
            ' never reaches here because of the enclosing If, so it needs no case.
            Select Case Me.DisplayType
                Case ErrorDispType.TryAgain
                    Me.Modal.TitleText = "決済コードが使用できませんでした"
                    Me.Modal.MessageText = "恐れ入りますが、最初から" + vbCr + "やり直してください。"
                Case ErrorDispType.NotEnoughFunds
                    Me.Modal.TitleText = "残高が不足しています"
                    Me.Modal.MessageText = "チャージしてやり直すか、" + vbCr + "他のお支払い方法でご精算ください。"
                Case ErrorDispType.CodeExpired
                    Me.Modal.TitleText = "決済コードの有効時間切れです"
                    Me.Modal.MessageText = "コードを再表示してから、" + vbCr + "やり直してください。"
                Case ErrorDispType.NotSupported
                    Me.Modal.TitleText = "このコード決済には" + vbCr + "対応しておりません"
                    Me.Modal.MessageText = "恐れ入りますが、現金もしくは" + vbCr + "他のお支払い方法でご精算ください。"
                Case ErrorDispType.UpperLimited
                    Me.Modal.TitleText = "お取り扱い可能な金額を" + vbCr + "超えています"
                    Me.Modal.MessageText = "恐れ入りますが、現金もしくは" + vbCr + "他のお支払い方法でご精算ください。"
                Case ErrorDispType.NotPay '20180705追加
                    Me.Modal.TitleText = "お客様の操作により中止されました"
                    Me.Modal.MessageText = ""
                Case ErrorDispType.PayError
                    Me.Modal.TitleText = "パスワードが認証されませんでした"
                    Me.Modal.MessageText = ""
                Case ErrorDispType.OtherError
                    Me.Modal.TitleText = "決済がエラーになりました"
                    Me.Modal.MessageText = "もう１度やり直すか、現金もしくは" + vbCr + "他のお支払い方法でご精算ください。"
            End Select
        End If
    End Sub

    Private Sub MobileErrorWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        If Me.DisplayType = ErrorDispType.Error Then
            RemoveHandler _WinCon.WindowAction, AddressOf _WinCon_WindowAction
            RemoveHandler _MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
            RemoveHandler _Scanner.ScanData, AddressOf Scanner_ScanData
            RemoveHandler _Printer.PrintError, AddressOf Printer_PrintError
            ' Releases the buzzer and scanner and clears ReportError, mirroring Loaded. Afterwards
            ' _Scanner is set to Nothing, so later Activated or Scanner_Stop calls skip the
            ' device.
            _MoneyUnit.BuzzerOff()
            Scanner_Stop()
            _Scanner = Nothing
            _Dataman.ReportError = False
        End If
    End Sub

    Private Sub MobileErrorWindow_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If Me.DisplayType = ErrorDispType.Error Then
            If _Scanner IsNot Nothing Then
                _ActivateScanner = True
            End If
            'スキャナーの起動は1秒遅れで行います
            Dim scannertimer As New Windows.Threading.DispatcherTimer
            scannertimer.Interval = New TimeSpan(0, 0, 0, 1)
            scannertimer.Start()
            AddHandler scannertimer.Tick, Sub(so, eo)
                                              scannertimer.Stop()
                                              If _ActivateScanner Then
                                                  _ScannerEnabled = True
                                                  _Scanner.Start()
                                              End If
                                          End Sub
        End If
    End Sub

    Private Sub MobileErrorWindow_Deactivated(sender As Object, e As EventArgs) Handles MyBase.Deactivated
        ' Clearing the flag cancels a pending delayed start. The scanner is stopped here only if a
        ' delayed start has already run.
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
    Private Sub Scanner_ScanData(sender As Object, e As BarcodeScanner.ScanDataEventArgs)
        ' Trim lets a code with surrounding whitespace still match. StopReading asks the scanner
        ' to end reading after this scan.
        If e.Data.Trim = "9999" Then
            Switch()
            e.StopReading = True
        End If
    End Sub

    Private Sub MoneyUnit_KeylockStatus(sender As Object, e As MoneyUnit.KeylockStatusEventArgs)
        ' Turning the key to Management opens the staff area directly, without the button
        ' sequence.
        If e.LockState = KeylockState.Management Then
            Switch()
        End If
    End Sub
    ''' <summary>
    ''' Recover and Abort both report "Abort", so the controller receives the same action from
    ''' either button.
    ''' </summary>
    Private Sub RecoverButton_Click(sender As Object, e As RoutedEventArgs) Handles RecoverButton.Click
        _WinCon.NotifyClick(Me, "Abort")
    End Sub

    Private Sub AbortButton_Click(sender As Object, e As RoutedEventArgs) Handles AbortButton.Click
        _WinCon.NotifyClick(Me, "Abort")
    End Sub
    Private Sub RetryButton_Click(sender As Object, e As RoutedEventArgs) Handles RetryButton.Click
        _WinCon.NotifyClick(Me, "Retry")
    End Sub
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Back")
    End Sub
    Private Sub Printer_PrintError(sender As Object, e As ReceiptPrinter.PrintErrorEventArgs)
    End Sub

    Private Sub GuidanceButton_Click(sender As Object, e As RoutedEventArgs) Handles GuidanceButton.Click
        ' Looks up the guidance folder from ErrorCode again, the same way Switch does, then hands
        ' the dialog to Util.ExeTimer with 10.
        Dim guidanceWindow As New ErrorGuidanceWindow
        Dim _Guidance As String = ErrorCodeManager.GetExistGuidance(ErrorCode)
        ErrorGuidanceWindow.code = ErrorCode
        ErrorGuidanceWindow.folder = _Guidance
        Util.ExeTimer(10, Sub() guidanceWindow.ShowDialog())
    End Sub
End Class
