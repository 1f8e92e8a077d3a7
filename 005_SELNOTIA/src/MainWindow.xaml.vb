Imports System.Web
Imports System.Collections.Specialized
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Main kiosk window. It connects every device handler (printer, money unit, scanner, IC reader,
''' card terminal) to StateBase. It takes code input from the keyboard wedge, the scanner event and
''' the IC reader, and sends each code to TransactionController.Start. A one-second timer drives the
''' idle reset and the periodic MainCheck, which recomputes the suspended state and the enabled
''' state of the four main buttons.
''' </summary>
Public Class MainWindow
    '' <summary>
    '' 必要PMHOSTバージョン定数
    '' </summary>
    Public Const REQUIRE_PMHOST_VERSION As Double = 1.2
    '' <summary>
    '' データマネージャー
    '' </summary>
    Private WithEvents Dataman As DataManager
    '' <summary>
    '' 通貨ユニットデバイスハンドラ
    '' </summary>
    Private WithEvents MoneyUnit As MoneyUnit
    '' <summary>
    '' ウィンドウコントロールハンドラ
    '' </summary>
    Private WithEvents WinCon As WindowController
    ' メインプリンターデバイスハンドラ
    Private Printer As ReceiptPrinter
    '' <summary>
    '' スキャナーコントロール
    '' </summary>
    Private WithEvents Scanner As BarcodeScanner
    '' <summary>
    '' ICリーダーデバイスコントロール
    '' </summary>
    Private WithEvents ICReader As ICReader
    '' <summary>
    '' 現在のステートマシーンをつかみます
    '' </summary>
    Private Tran As TransactionController
    '' <summary>
    '' 最終接近センサー反応時刻
    '' </summary>
    Private _LastProximited As DateTime
    '' <summary>
    '' 内部一秒間隔タイマー
    '' </summary>
    Private _Timer As System.Windows.Threading.DispatcherTimer
    '' <summary>
    '' 最終の人の操作を検知した時刻です。
    '' </summary>
    Private _LastOperated As DateTime
    '' <summary>
    '' 現在のコマンド操作
    '' </summary>
    Private _Cmd As New StringBuilder
    '' <summary>
    '' 業務停止中
    '' </summary>
    Private _Suspended As Boolean
    '' <summary>
    '' 内部カウンター
    '' </summary>
    Private _TimerCount As Integer
    '' <summary>
    '' 戻るボタン表示カウンター
    '' </summary>
    Private _BackCount As Integer
    '' <summary>
    '' 初回ポーリング用フラグ
    '' </summary>
    Private _FirstPoll As Boolean
    '' <summary>
    '' 人のアクション
    '' </summary>
    Private _UserAction As Boolean
    '' <summary>
    '' 退席検知フラグ
    '' </summary>
    Private _Leaved As Boolean
    '' <summary>
    '' 現在の表示言語
    '' </summary>
    Private _ReflectLang As String = ""
    '' <summary>
    '' スキャナー待ちフラグ
    '' </summary>
    Private _ScannerWait As Boolean
    '' <summary>
    '' Enterキーが押下された（有効）フラグ
    '' </summary>
    Private _EnterEnabled As Boolean
    '' <summary>
    '' ALT+Enter用カウンタ
    '' </summary>
    Private _AltEnterCounter As Integer = 1
    '' <summary>
    ''非テンキートグル
    '' </summary>
    Private _ScannerInput As Boolean = False
    ''' <summary>
    ''' Time of the last key release in CodeArea. Timer_Tick compares it with now to leave Alt
    ''' scanner mode after 5 seconds without keys.
    ''' </summary>
    Private _ScannerLastTime As DateTime

    Private Const TIMER_INTERVAL As Integer = 10

    ''' <summary>
    ''' Settings.Upgrade copies earlier saved user settings into the current settings store. Saving
    ''' _IsUpgrade as True keeps this from running again on later starts.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        'アップグレードされていない場合
        If My.Settings._IsUpgrade = False Then
            My.Settings.Upgrade()
            My.Settings._IsUpgrade = True
            My.Settings.Save()

            Logger.WriteTrace("Initialize", "設定ファイルのアップグレードが行われました")
        End If
    End Sub

    ''' <summary>
    ''' Refreshed by Check from DeviceManager.IsWarningExist. It decides whether StatusIndicator is
    ''' shown.
    ''' </summary>
    Public Property WarningExists As Boolean = False

    ''' <summary>
    ''' The order matters here. Each device is fetched, its control is hosted, and it is assigned to
    ''' StateBase before TransactionController and the first Check use StateBase. ResetDevices runs
    ''' only after every device is in place.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        'マウスカーソル消去
        System.Windows.Input.Mouse.OverrideCursor = Cursors.None

        'ログディレクトリの確認
        Logger.CheckLogDir()

        ' WindowControllerの初期化
        WindowController.Initialize(Me)
        ' トランザクションをスタート
        TransactionController.Initialize()

        ' 設定データをアップデート
        ConfigUpdate.Update()

        ' The language buttons are shown only when I18N is enabled. ChangeLang still runs either
        ' way.
        If My.Settings.EnableI18N Then
            LangButtons.Visibility = Windows.Visibility.Visible
        Else
            LangButtons.Visibility = Windows.Visibility.Collapsed
        End If

        ' Clear sets up the start overlay (select box, checkout grid, modal) from the check-in and
        ' checkout settings before the first screen is shown.
        Clear()

        If My.Settings.EnableExchange Then
            MoneyExchange.Visibility = Windows.Visibility.Visible
        End If

        ' プリンターを取得
        Printer = DeviceManager.GetPrinter()
        ' Win32FormsのコントロールをWPFに移し変える（プリンタ）
        PrinterHost.Child = Printer.GetControl

        ' StateBaseのプリンターに設定する
        StateBase.Printer = Printer

        ' 現在の通貨ユニット管理者を取得する
        MoneyUnit = DeviceManager.GetMoneyUnit()

        ' Win32FormsのコントロールをWPFに移し変える（通貨ユニット）
        MoneyHost.Child = MoneyUnit.GetControl

        ' StateBaseに通貨ユニットを接続する
        StateBase.MoneyUnit = MoneyUnit

        ' スキャナーを取得する
        Scanner = DeviceManager.GetScanner()

        ' Win32FormsのコントロールをWPFに移し変える（スキャナー）
        ScannerHost.Child = Scanner.GetControl

        ' クレジット端末を初期化する
        Dim ctDev As CatDevice = DeviceManager.GetCreditTerminal()

        ' Win32FormsのコントロールをWPFに移し変える（クレジットターミナル）.
        CATHost.Child = ctDev.GetControl

        ' StateBaseのクレジットターミナルをセットする.
        StateBase.CAT = ctDev

        ' StateBaseの決済端末をセットする.
        StateBase.Mobile = DeviceManager.GetMobilePayment()

        ' データマン引き継ぎ
        Dataman = DataManager.GetInstance()

        ' StateBaseクラスのデータマンを設定する
        StateBase.Dataman = Dataman

        ' 状態再現クラスの取得
        WinCon = WindowController.GetInstance()
        ' StateBaseクラスに状態再現を設定する
        StateBase.WinCon = WinCon

        ' マシーンの取得
        Tran = TransactionController.GetInstance()
        ' StateBaseクラスにマシーンをセットする
        StateBase.Tran = Tran

        ' ICカードリーダーを取得
        Me.ICReader = DeviceManager.GetICReader

        ' Win32FormsのコントロールをWPFに移し変える（ICカードリーダー）.
        Me.ICHost.Child = Me.ICReader.GetControl

        ' StateBase内のICカードリーダーをセットする.
        StateBase.ICReader = Me.ICReader

        ' 機器のリセット
        DeviceManager.ResetDevices()

        ' スキャナータスクを開始.
        _Scanner.Start()

        ' 現在の時刻を記録する
        _LastOperated = DateTime.Now

        ' タイマーをセット
        _Timer = New System.Windows.Threading.DispatcherTimer
        ' タイマーの実行間隔を指定
        _Timer.Interval = New System.TimeSpan(0, 0, 1)
        ' タイマーをリセット
        _TimerCount = TIMER_INTERVAL

        ' タイマー処理
        AddHandler _Timer.Tick, AddressOf Timer_Tick
        ' Timer_Tick runs about once per second on the UI thread from here on.
        _Timer.Start()

        ' ja-JP is set here so the DataContext binding exists before the buttons are drawn.
        ChangeLang("ja-JP")

        ' ボタンの表示を初期化
        ButtonChange(1, True)
        ' The button numbers in ButtonChange are 1 check-in, 2 join room, 3 checkout and 4 leave
        ' room.
        ButtonChange(2, True)
        ButtonChange(3, True)
        ButtonChange(4, True)

        'テストモード
        If My.Settings.EnableTestMode Then
            TestMode.Visibility = Windows.Visibility.Visible
        End If

        ' Karaoke with check-in refreshes the business date once at startup. Timer_Tick repeats
        ' this every 60 idle seconds.
        If SystemType.IsKARAOKE Then
            If My.Settings.UseCheckIn Then
                Dataman.BusinessDateUpdate()
            End If
        End If


        'StoreInfoを一度取得(あれば)
        Dataman.UpdateRoomList()

        ' 状況を確認
        Check()


        'Bug回避のため
        'データベースに残っているキャンセル中のデータを操作する
        Dataman.Cancel()

    End Sub

    ''' <summary>
    ''' Releases the keylock monitor, the scanner task and all devices before the window goes away.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        KeylockMonitor.Disable()
        Scanner.Stop()
        DeviceManager.Shutdown()
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As System.EventArgs) Handles MyBase.Closed
        ' Ends the whole process, so any MaintenanceWindow that is still open or any thread that
        ' is still running does not keep the application alive.
        Environment.Exit(0)
    End Sub

    Private Sub MainWindow_Activated(sender As Object, e As System.EventArgs) Handles MyBase.Activated
        ' _Scanner and _ICReader are the backing fields of the WithEvents properties. Device tasks
        ' are restarted here and stopped in Deactivated, so scans reach this window only while it
        ' is the active one.
        If _Scanner IsNot Nothing Then
            ' スキャナータスク開始
            _Scanner.Start()
        End If
        If _ICReader IsNot Nothing Then
            ' ICタスク開始.
            _ICReader.Start()
        End If

        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        ' When check-in is disabled, buttons 1, 2 and 4 are turned off, but checkout (3) is left
        ' as it is.
        If DataManager.GetInstance().DisableCheckIn Then
            ButtonChange(1, False)
            ButtonChange(2, False)
            ButtonChange(4, False)
        End If
    End Sub

    Private Sub MainWindow_Deactivated(sender As Object, e As System.EventArgs) Handles MyBase.Deactivated
        If _Scanner IsNot Nothing Then
            ' スキャナータスク停止.
            _Scanner.Stop()
        End If

        If _ICReader IsNot Nothing Then
            ' ICタスク停止.
            _ICReader.Stop()
        End If

        ' A buzzer started by Check during suspension is silenced when another window, such as
        ' maintenance, takes focus.
        If _Suspended Then
            DeviceManager.GetMoneyUnit.BuzzerOff()
        End If
    End Sub

    ''' <summary>
    ''' For standalone DENTALSYS input, the J key is swallowed before CodeArea receives it, so it
    ''' adds no character.
    ''' </summary>
    Private Sub CodeArea_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles CodeArea.PreviewKeyDown
        'Dentalsysのタブ対策
        If SystemType.IsSTANDALONE AndAlso My.Settings.NonPLUParams = "DENTALSYS" AndAlso e.Key = Key.J Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' This is wired to KeyUp, so everything below runs when the key is released, not when it is
    ''' pressed.
    ''' </summary>
    Private Sub CodeArea_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles CodeArea.KeyUp
        '人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now
        _ScannerLastTime = DateTime.Now

        '押されてきているのをキャッチ
        If e.SystemKey <> Key.None Then
            ' A non-None SystemKey means the key came with Alt held. That marks scanner-style
            ' input, which blocks the main buttons until Clear or the 5-second timeout in
            ' Timer_Tick.
            If _ScannerInput = False Then
                _ScannerInput = True
                Logger.WriteTrace("MainWin", "AltMode _ScannerInput=True")
            End If
        End If


        'Dentalsysのタブ対策
        If SystemType.IsSTANDALONE AndAlso My.Settings.NonPLUParams = "DENTALSYS" Then
            If e.Key = Key.J Then
                e.Handled = True
            End If
            If e.Key = Key.LeftCtrl Then
                ' In Visual Basic, "\n" is the two characters backslash and n. The caret is then
                ' moved to the end of the text.
                CodeArea.Text = CodeArea.Text & "\n"
                e.Handled = True
                CodeArea.Select(CodeArea.Text.Length, 0)
            End If
        End If

        ' Alt-code sequence detector. The counter goes from 1 to 2 on Alt+NumPad1 and from 2 to 3
        ' on Alt+NumPad3. The next key without Alt then counts as Enter and resets the counter to
        ' 1. Any other Alt key sets 0, and the sequence cannot start again until a key without Alt
        ' resets it to 1.
        Dim enterPress As Boolean = False
        If e.SystemKey = Key.None Then
            If _AltEnterCounter = 3 Then
                enterPress = True
                Logger.WriteTrace("MainWin", "AltMode Input None _AltEnterCounter=3->1 enterPress")
            End If
            _AltEnterCounter = 1
        ElseIf e.SystemKey = Key.NumPad1 AndAlso _AltEnterCounter = 1 Then
            _AltEnterCounter = 2
            Logger.WriteTrace("MainWin", "AltMode Input NumPad1 _AltEnterCounter=1->2")
        ElseIf e.SystemKey = Key.NumPad3 AndAlso _AltEnterCounter = 2 Then
            _AltEnterCounter = 3
            Logger.WriteTrace("MainWin", "AltMode Input NumPad3 _AltEnterCounter=2->3")
        Else
            _AltEnterCounter = 0
        End If

        ' キーコードがEnterならば
        If e.Key = Key.Enter OrElse enterPress Then

            ' While the modal is up, any entered code is thrown away. A new code can be used only
            ' after the modal's Close button calls Clear.
            If Modal.Visibility = Windows.Visibility.Visible Then
                Logger.WriteTrace("WIN", "Modal Visible")
                CodeArea.Text = ""
                Exit Sub
            End If

            '9999が入力された場合,メンテナンス画面を表示する
            If CodeArea.Text = "9999" AndAlso My.Settings.UseMaintenanceCode Then
                ' 9999が入力されたら言語設定を日本語モードをセット
                If Not WindowController.GetUILanguage().Equals("") Then
                    ' _ReflectLang is emptied so that ChangeLang treats ja-JP as a change.
                    _ReflectLang = ""
                    ChangeLang("ja-JP")
                End If

                ' _UserAction False keeps Check from sounding the buzzer while maintenance runs.
                _UserAction = False

                ' 入力エリアテキストを空白にする
                CodeArea.Text = ""

                ' メンテナンス画面を表示する
                Dim mainte As New MaintenanceWindow()
                mainte.Show()

                Clear()

            ElseIf CodeArea.Text <> "" Then

                ' While suspended, codes are not processed; they are only emptied from CodeArea
                ' below.
                If Not _Suspended Then
                    If My.Settings.UseCheckOut Then
                        Dim code As String = CodeArea.Text.Trim()

                        'Aで囲まれている場合は消去
                        If code.StartsWith("A") AndAlso Not code.EndsWith("A") AndAlso code.Length > 10 Then
                            ' A leading A is dropped only when the code has more than 10
                            ' characters and does not also end with A. For example, A12345678901
                            ' becomes 12345678901, while A1234567890A is kept whole.
                            code = code.Substring(1)
                        End If

                        ' Standalone mode skips CheckQR and the idle-state check, and starts a
                        ' transaction for any code.
                        If SystemType.IsSTANDALONE Then
                            Logger.WriteTrace("WIN", "Request: {0}", code)

                            ' 入力されたデータから客伝票の状態を判別して各処理に移行する
                            TransactionController.GetInstance().Start(code)
                            'CodeAreaを削除
                            Clear()

                        ElseIf CheckQR(code) = True Then
                            ' A code starts a transaction only when the state machine is idle.
                            ' Otherwise it is logged and dropped, and CodeArea is still cleared.
                            If TransactionController.GetInstance().StateIsInitOrNothing Then
                                Logger.WriteTrace("WIN", "Request: {0}", code)

                                ' 入力されたデータから客伝票の状態を判別して各処理に移行する
                                TransactionController.GetInstance().Start(code)
                            Else
                                '状態を表示
                                Logger.WriteTrace("WIN", "Not CurrentState Is Nothing Or CurrentState=Init")
                                Logger.WriteTrace("WIN", "Input: {0}", code)

                            End If
                            'CodeAreaを削除
                            Clear()

                        Else
                            'QRの誤認識
                            Logger.WriteTrace("WIN", "CheckQR=False")
                            Logger.WriteTrace("WIN", "Input: {0}", code)
                            ' Shows the QR error modal. Until it is closed, the Modal check above
                            ' discards further Enter input.
                            Modal.ModalType = ModalControl.ModalTypes.CheckQRError
                            Modal.TitleText = "入室伝票のＱＲコードを" & vbCrLf & "かざしてください"
                            Modal.UpdateModalType()
                            Modal.Visibility = Windows.Visibility.Visible

                        End If

                    End If
                End If

                ' 入力エリアを空にする
                CodeArea.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts any text containing the order URL path. Otherwise the code needs at least 15
    ''' characters, and characters 0-2, 4-11 and 9-12 must each parse as Int32. For example,
    ''' 123X45678901234 gives 123, 45678901 and 9012, so it returns True. Character 3 and anything
    ''' after index 14 are never checked.
    ''' </summary>
    Private Function CheckQR(ByVal data As String) As Boolean
        Dim result As Boolean = False
        If data.Contains("app/index.php/order") Then
            Return True
        End If

        ' Codes with 14 or fewer characters that lack the URL path return False.
        If data.Length > 14 Then
            Dim transNoString As String = data.Substring(0, 15)

            Dim orderId As String = data.Substring(0, 3)
            Dim numbering As String = data.Substring(4, 8)
            Dim room As String = data.Substring(9, 4)

            Dim i As Integer = 0

            result = Int32.TryParse(orderId, i) AndAlso Int32.TryParse(numbering, i) AndAlso Int32.TryParse(room, i)
        End If
        Return result
    End Function

    ''' <summary>
    ''' The corner buttons A and B only feed the hidden command buffer.
    ''' </summary>
    Private Sub ButtonA_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonA.Click
        Command("A")
    End Sub

    Private Sub ButtonB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonB.Click
        Command("B")
    End Sub

    ''' <summary>
    ''' Hidden command input. It is accepted only when the money unit reports an error or corner
    ''' commands are enabled. The buffer keeps the last 4 letters. For example, A, A, B, A, B gives
    ''' AABAB, the first letter is dropped to leave ABAB, maintenance opens and the buffer is
    ''' emptied.
    ''' </summary>
    Private Sub Command(ByVal c As String)
        ' 操作ノーカウンタをリセット
        _LastOperated = DateTime.Now

        ' 通貨ユニットにエラーがあるか、コーナーコマンドが「有効」になっていれば受け付ける
        ' そうでなければ無視する
        If MoneyUnit.HasError OrElse My.Settings.EnableCornerCommand Then
            ' 隠しコマンド処理
            ' コマンドとして入力されたコマンドを結合する
            _Cmd.Append(c)

            ' 文字コードをはき出す
            If _Cmd.Length > 4 Then
                _Cmd.Remove(0, 1)
            End If

            ' コマンドがなんであるか
            Dim cmdstring As String = _Cmd.ToString()

            ' 現在のコマンドが「メンテナンス」ならば
            If cmdstring = "ABAB" Then
                ' メンテナンス画面を出す
                _UserAction = False
                Dim mainte As New MaintenanceWindow()
                mainte.Show()
                _Cmd.Length = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' The integer division by 10,000,000 turns ticks into whole seconds since the previous sensor
    ''' event of either kind. Because _LastProximited is updated on every event, a leave followed by
    ''' a quick return counts from the leave, not from the last detection.
    ''' </summary>
    Private Sub MoneyUnit_ProximitySensorStatus(ByVal sender As Object, ByVal e As MoneyUnit.SensorStatusEventArgs) Handles MoneyUnit.ProximitySensorStatus
        ' 前回の反応からの経過秒数
        Dim timeSpend As Long = (DateTime.Now.Ticks - _LastProximited.Ticks) \ 10000000
        _LastProximited = DateTime.Now

        ' _Leaved follows the latest sensor state: False when someone is detected and True when
        ' they leave.
        If e.Detected Then
            ' 接近センサー反応
            ' アクティブで
            ' かつ、通貨ユニットにエラーがなく
            ' かつ、5秒以上離れていれば

            If Me.IsActive AndAlso _
                Not MoneyUnit.HasError AndAlso _
                (timeSpend >= 5) Then
                Select Case My.Settings.SystemType
                    Case "KARAOKE"
                        If My.Settings.UseCheckIn AndAlso My.Settings.UseCheckOut Then
                        ElseIf My.Settings.UseCheckOut Then
                        Else

                        End If

                    Case "SPARESORT"
                        If Not My.Settings.ICReader.Equals("") Then
                            My.Settings.ICReader.Equals("None")
                        End If
                End Select
            End If
            ' 離席検知してない
            _Leaved = False
        Else
            ' 接近センサー離席
            _Leaved = True
        End If
    End Sub

    ''' <summary>
    ''' The management key position opens maintenance, marked as started from the keylock, but only
    ''' while this window is active. The ManagerLock indicator is shown either way, and the
    ''' operation position hides it.
    ''' </summary>
    Private Sub MoneyUnit_KeylockStatus(ByVal sender As Object, ByVal e As MoneyUnit.KeylockStatusEventArgs) Handles MoneyUnit.KeylockStatus
        If e.LockState = KeylockState.Management Then
            ' 管理モード
            If IsActive Then
                ' メンテナンス画面に飛ばす
                _UserAction = False
                Dim w As MaintenanceWindow = New MaintenanceWindow()
                w.FromKeylock = True
                w.Show()
            End If

            ManagerLock.Visibility = Windows.Visibility.Visible
        ElseIf e.LockState = KeylockState.Operation Then
            ManagerLock.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Inactive windows, empty data and scans arriving within one second of the previous scan are
    ''' all ignored.
    ''' </summary>
    Private Sub Scanner_ScanData(ByVal sender As Object, ByVal e As BarcodeScanner.ScanDataEventArgs) Handles Scanner.ScanData
        If Not Me.IsActive Then
            Exit Sub
        End If

        ' 空データは無視
        If e.Data = "" Then Return

        ' 2重入力防止
        If _ScannerWait Then
            Exit Sub
        End If


        ' One-shot debounce. The flag stays True until this timer's first tick about 1 second
        ' later. The tick handler can be added after Start because Tick runs on the UI dispatcher,
        ' which cannot run it before this handler returns.
        _ScannerWait = True
        Dim ScannerWaitTimer As New System.Windows.Threading.DispatcherTimer

        ScannerWaitTimer.Interval = New System.TimeSpan(0, 0, 1)
        ScannerWaitTimer.Start()
        AddHandler ScannerWaitTimer.Tick,
                Sub(so, eo)
                    ScannerWaitTimer.Stop()
                    _ScannerWait = False
                End Sub
        ' 操作ノーカウンタをリセット
        _LastOperated = DateTime.Now

        Logger.WriteTrace("WIN", "Received: {0}", e.Data)

        Dim code As String = e.Data.Trim()

        ' A 7-character TT code is cut to its first 6 characters, so TT12345 becomes TT1234.
        If code.StartsWith("TT") And code.Length = 7 Then
            '常に先頭6文字（TT+4桁）だけを使用
            code = code.Substring(0, 6)

        Else
            'QRコードのバーコードが機能を果たしている場合

            Try
                ' An order URL with vid, auth_id and cid all present is rewritten to TT plus vid;
                ' for example, vid=1234 gives TT1234. Text that is not an absolute URI throws
                ' inside the Uri constructor, and the exception is swallowed, so the code stays
                ' unchanged.
                Dim u As New Uri(code)

                If u.LocalPath = "/app/index.php/order" Then
                    Dim query As NameValueCollection = HttpUtility.ParseQueryString(u.Query)
                    Dim vid As String = query.Get("vid")
                    Dim auth_id As String = query.Get("auth_id")
                    Dim cid As String = query.Get("cid")

                    If vid IsNot Nothing AndAlso auth_id IsNot Nothing AndAlso cid IsNot Nothing Then
                        code = "TT" & vid
                    End If
                End If

            Catch ex As Exception

            End Try
        End If

        ' 9999が入力されたら表示言語を日本語モード強制的にする
        If code = "9999" AndAlso My.Settings.UseMaintenanceCode Then
            ' The maintenance window opens about 100 ms later from a one-shot timer, so this
            ' handler and Clear finish first.
            If My.Settings.EnableI18N Then
                WindowController.SetUILanguage("ja-JP", Me)
            End If

            ' メンテナンス画面を表示する

            ' メンテナンスを表示する処理を行う
            Dim windowTimer As New System.Windows.Threading.DispatcherTimer

            windowTimer.Interval = New System.TimeSpan(0, 0, 0, 0, 100)
            windowTimer.Start()

            AddHandler windowTimer.Tick,
                Sub(so, eo)
                    windowTimer.Stop()
                    ' ウィンドウ表示処理部分
                    Dim mainteWindow As MaintenanceWindow = New MaintenanceWindow()
                    mainteWindow.Show()
                End Sub

            Clear()
            Exit Sub

        End If

        ' While suspended the scan is dropped. With DisableBarcodeCheckout set, it is dropped
        ' without clearing the screen.
        If Not _Suspended Then
            If My.Settings.DisableBarcodeCheckout Then
                Logger.WriteTrace("WIN", "Ignore barcode")
                Exit Sub
            End If
            Logger.WriteTrace("WIN", "Request: {0}", code)

            ' 入力されたデータから客伝票の状態を判別して各処理に移行する
            TransactionController.GetInstance().Start(code)


            Clear()

        End If
    End Sub

    ''' <summary>
    ''' IC reads, like scans, are ignored when the window is inactive or business is suspended. The
    ''' read still counts as user activity before the suspension check.
    ''' </summary>
    Private Sub ICReader_CardRead(sender As Object, e As ICReader.CardReadEventArgs) Handles ICReader.CardRead
        ' アクティブでなければ何もしない.
        If Not Me.IsActive Then
            Exit Sub
        End If

        ' 人の操作を検知した時刻を更新する.
        _LastOperated = DateTime.Now

        ' 業務停止中であれば何もしない.
        If _Suspended Then
            Exit Sub
        End If

        ' カードキーによって値を取得する.
        Dim key As String = ""

        ' UIDモードの場合はカードIDを使用する.
        If My.Settings.ICKey = "UID" Then
            key = e.CardID
        Else
            ' UIDモードでない場合は、カードタイプの一覧と並んでいるカードデータの中から、設定値と一致するタイプのデータを取り出す.
            If e.CardTypes IsNot Nothing Then
                For i As Integer = 0 To e.CardTypes.Length - 1
                    If My.Settings.ICKey = e.CardTypes(i) Then
                        key = e.CardData(i)
                        Exit For
                    End If
                Next
            End If
        End If

        ' キーが取得できなければ何もしない.
        If key = "" Then
            ' No matching key, or an empty card ID, leaves the screen unchanged.
            Logger.WriteTrace("WIN", "Ignored read IC")
            Exit Sub
        End If

        Logger.WriteTrace("WIN", "RequestByIC: {0}", key)

        ' 入力されたデータから客伝票の状態を判別して各処理に移行する.
        TransactionController.GetInstance().Start(key)

        ' CodeAreaのクリア.
        Clear()

    End Sub

    ''' <summary>
    ''' Runs about once per second. _BackCount counts down even while inactive, but every other step
    ''' needs the window to be active.
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As System.EventArgs)

        ' 戻るボタン用カウンタを更新
        If _BackCount > 0 Then
            _BackCount -= 1
        End If

        ' アクティブでなければ何もしない
        If Not Me.IsActive Then
            Exit Sub
        End If

        If _ScannerInput Then
            ' After 5 whole seconds with no key release, Alt scanner mode ends and any partial
            ' code is discarded.
            If CInt(Math.Floor((DateTime.Now - _ScannerLastTime).TotalSeconds)) >= 5 Then
                CodeArea.Text = ""
                _ScannerInput = False
                Logger.WriteTrace("MainWin", "AltMode Timeout _ScannerInput=False")
            End If
        End If


        ' 人の操作がないままタイムアウトしたらデフォルト言語に切り替え
        Dim NonOperationTimeSpans As Integer = CInt(Math.Floor((DateTime.Now - _LastOperated).TotalSeconds))
        ' Once the idle time reaches NonOperationTimeout, this runs on every tick until the next
        ' operation resets _LastOperated. With a timeout of 60, Clear and the language reset
        ' repeat at 60, 61, 62 seconds and so on.
        If NonOperationTimeSpans >= My.Settings.NonOperationTimeout Then

            ' 日本語以外なら初期化
            If Not WindowController.GetUILanguage().Equals("") Then
                _ReflectLang = ""
                ChangeLang("ja-JP")
            End If

            Clear()

        End If

        ' 3分ごと
        If NonOperationTimeSpans Mod 180 = 0 Then
            ' ポーリングイベントを発生
            Logger.WriteTrace("MainWin", "Timer MainCheck")
            ' This fires whenever the whole idle seconds are a multiple of 180, including 0. Since
            ' _LastOperated is reset on each operation, the tick right after an operation usually
            ' triggers MainCheck as well.
            WinCon.NotifyAction("MainCheck")
        Else
            ' カラオケシステムである場合、60秒毎に日付変更を確認する.
            If SystemType.IsKARAOKE AndAlso My.Settings.UseCheckIn Then
                ' The business date is checked at idle seconds divisible by 60 but not by 180,
                ' such as 60, 120, 240 and 300. At 0, 180 and 360 the MainCheck branch runs
                ' instead.
                If NonOperationTimeSpans Mod 60 = 0 Then
                    Dataman.BusinessDateUpdate()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Suspension is true when the money unit has reached its stop line or has an error, when daily
    ''' closing is finished outside 24-hour mode, or when the printer is out of paper. Buttons,
    ''' buzzer and UpdateNow change only when this result differs from _Suspended.
    ''' WebAppCommunicationError is applied on every call afterwards.
    ''' </summary>
    Private Sub Check()
        ' _FirstPoll is set only by the MainCheck action, so device status is refreshed before
        ' warnings are read. The call from Loaded runs with it False.
        If _FirstPoll Then
            DeviceManager.UpdateDeviceStatus()
            _FirstPoll = False
        End If

        WarningExists = DeviceManager.IsWarningExist

        If WarningExists Then
            StatusIndicator.Visibility = Windows.Visibility.Visible
        Else
            StatusIndicator.Visibility = Windows.Visibility.Collapsed
        End If

        ' 通貨ユニットが停止ラインに達しているか、エラーが起きている
        Dim MoneyUnitOverfull As Boolean = MoneyUnit.HasReachedStopLine(Nothing) OrElse MoneyUnit.HasError

        ' プリンターの用紙切れ
        Dim printerEnd As Boolean = Printer.PaperEnd

        ' 通貨ユニットに問題があれば業務停止(２）
        Dim judge As Boolean = MoneyUnitOverfull

        ' 日締め処理実行中である(and 24時間稼働でない)
        If Dataman.IsDailyClosingFinished AndAlso (Not My.Settings.Open24Hrs) Then
            judge = True

        End If

        ' 一部と全体のあるべきステータスを評価
        Dim suspend As Boolean = judge OrElse printerEnd

        ' 業務停止状態をデータマネージャーに通知する
        Dataman.ReportSuspend = suspend

        ' Priority order: paper end disables all four buttons. Otherwise a money or closing
        ' problem disables only checkout, and the buzzer sounds only for a money-unit problem
        ' after user activity. Otherwise all buttons are restored and the buzzer is turned off.
        If suspend <> _Suspended Then

            ' ボタンを再更新して,発券機の状態をそろえる.
            If printerEnd Then
                ' 発券できない.皆無効.
                Logger.WriteTrace("MainCheck", "PaperEnd")

                ButtonChange(1, False)
                ButtonChange(2, False)
                ButtonChange(3, False)
                ButtonChange(4, False)

                Dataman.UpdateNow()
            ElseIf judge Then
                ' 出庫時に、自動精算機が返却できない様な状況の場合に,更新を停止する。
                Logger.WriteTrace("MainCheck", "Disable Checkout")

                ButtonChange(3, False)
                If MoneyUnitOverfull Then


                    If _UserAction Then
                        DeviceManager.GetMoneyUnit.BuzzerOn()
                    End If
                    Dataman.UpdateNow()
                End If
            Else
                ' すべて解除(すべてから有効)
                Logger.WriteTrace("MainCheck", "Restoration")

                ButtonChange(1, True)
                ButtonChange(2, True)
                ButtonChange(3, True)
                ButtonChange(4, True)

                DeviceManager.GetMoneyUnit.BuzzerOff()

                Dataman.UpdateNow()
            End If

            ' Suspended変数更新
            _Suspended = suspend
        End If

        ' A web app error keeps check-in, join and leave disabled even after a restoration above.
        ' Checkout is not affected.
        If Dataman.WebAppCommunicationError Then
            ButtonChange(1, False)
            ButtonChange(2, False)
            ButtonChange(4, False)

        End If

    End Sub

    '' <summary>
    '' 言語変更ボタンクリック時処理
    '' </summary>
    Private Sub LangButtonJA_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles LangButtonJA.Click
        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        ' Each language button counts as user activity, so the idle reset to Japanese is
        ' postponed.
        ChangeLang("ja-JP")
    End Sub

    Private Sub LangButtonEN_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles LangButtonEN.Click
        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        ChangeLang("en-US")
    End Sub

    Private Sub LangButtonKO_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles LangButtonKO.Click
        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        ChangeLang("ko-KR")
    End Sub
    Private Sub LangButtonCN_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles LangButtonCN.Click
        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        ChangeLang("zh-CN")
    End Sub

    ''' <summary>
    ''' Applies the UI resources and the voice file path for the given language, stores it in
    ''' _ReflectLang, and replaces DataContext so that bindings on ReflectLang are evaluated again.
    ''' Callers that force ja-JP empty _ReflectLang first.
    ''' </summary>
    Private Sub ChangeLang(lang As String)

        ' 言語が変わったら中のリソースを置き換える
        If Not _ReflectLang.Equals(lang) Then

            If _ReflectLang.Equals("") Then

            End If
        End If

        ' リソースのファイルを変更する
        WindowController.SetUILanguage(lang, Me)
        Util.ChangeWavPath(lang)

        ' 現在の言語を更新
        _ReflectLang = lang

        ' WPFのバインドを更新する
        Me.DataContext = New With {.ReflectLang = _ReflectLang}

        ' The exchange button label is not bound to ReflectLang, so it is translated here after
        ' every change.
        If My.Settings.EnableExchange Then
            MoneyExchange.Content = Util.TranslateString("MoneyExchange")
        End If
    End Sub

    ''' <summary>
    ''' Every key pressed anywhere in the window is directed to CodeArea, so wedge-scanner
    ''' keystrokes always land in the code field.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown
        If Not CodeArea.IsFocused Then
            CodeArea.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Check-in starts only outside Alt scanner mode and while the state machine is idle. The mask
    ''' is shown before StartCheckin to block further touches.
    ''' </summary>
    Private Sub CheckinButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckinButton.ButtonClick
        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        If Not _ScannerInput AndAlso TransactionController.GetInstance().StateIsInitOrNothing Then
            ' マスク画面
            MaskBox.Visibility = Windows.Visibility.Visible
            TransactionController.GetInstance().StartCheckin()
        Else
            If Not TransactionController.GetInstance().StateIsInitOrNothing Then
                Logger.WriteTrace("WIN", "CheckinButton Disable Not State is Init Or Nothing")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches to the checkout overlay, which Clear undoes. Karaoke plays the scan prompt from the
    ''' current language's voice path.
    ''' </summary>
    Private Sub CheckoutButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckoutButton.ButtonClick
        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        If Not _ScannerInput AndAlso TransactionController.GetInstance().StateIsInitOrNothing Then
            SelectBox.Visibility = Windows.Visibility.Hidden
            ' Checkoutオーバーレイ表示
            TopWindowGrid.Visibility = Windows.Visibility.Hidden
            CheckoutGrid.Visibility = Windows.Visibility.Visible
            If My.Settings.SystemType = "KARAOKE" Then
                Util.PlayMedia(Util.WavPath + "scan_checkout_qr.wav")
            ElseIf My.Settings.SystemType = "SPARESORT" Then
                If My.Settings.ICReader.Equals("") Then

                End If
            End If
        Else
            If Not TransactionController.GetInstance().StateIsInitOrNothing Then
                Logger.WriteTrace("WIN", "CheckoutButton Disable Not State is Init Or Nothing")
            End If
        End If

    End Sub

    ' <summary>
    ' ウィンドウアクションイベント
    ' </summary>
    Private Sub WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs) Handles WinCon.WindowAction
        ' On Init with check-in enabled, the select box returns when checkout is also used, the
        ' language goes back to Japanese and the mask is lifted. MainCheck forces a device status
        ' refresh, then runs Check.
        If My.Settings.UseCheckIn AndAlso e.ActionName = "Init" Then

            ' 初期化
            If My.Settings.UseCheckOut Then
                SelectBox.Visibility = Windows.Visibility.Visible
            End If

            If Not WindowController.GetUILanguage().Equals("") Then
                _ReflectLang = ""
                ChangeLang("ja-JP")
            End If

            ' マスク画面非表示
            MaskBox.Visibility = Windows.Visibility.Hidden
        ElseIf e.ActionName = "MainCheck" Then
            ' 初回POLLINGとする
            _FirstPoll = True
            Check()
        End If
    End Sub


    ''' <summary>
    ''' Ignored during Alt scanner input, so a stray key does not reset a scan in progress.
    ''' </summary>
    Private Sub BackButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BackButton.Click
        If _ScannerInput Then
            Exit Sub
        End If

        ' 言語表示を日本語に戻す
        If Not WindowController.GetUILanguage().Equals("") Then
            _ReflectLang = ""
            ChangeLang("ja-JP")
        End If

        Clear()

    End Sub

    ''' <summary>
    ''' The button update runs through WinCon.Invoke. Full rooms disable check-in; otherwise it is
    ''' disabled only when suspended with the printer out of paper.
    ''' </summary>
    Private Sub Dataman_StoreInfoReceived(sender As Object, e As EventArgs) Handles Dataman.StoreInfoReceived

        Logger.WriteTrace("DEBUG", "StoreInfoReceived:RoomsOccupied={0}", Dataman.StoreInfo.RoomsOccupied)

        WinCon.Invoke(
            Sub()
                If Dataman.StoreInfo.RoomsOccupied Then
                    ButtonChange(1, False)
                Else
                    ButtonChange(1, Not (_Suspended AndAlso Printer.PaperEnd))
                End If
            End Sub
        )
    End Sub

    ''' <summary>
    ''' CheckInBox is shown by Clear in karaoke setups with check-in but no checkout, and it starts
    ''' check-in directly.
    ''' </summary>
    Private Sub CheckInBox_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles CheckInBox.MouseDown
        MaskBox.Visibility = Windows.Visibility.Visible
        TransactionController.GetInstance().StartCheckin()
    End Sub

    Private Sub MoneyExchange_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MoneyExchange.Click
        ' 人の操作を検知した時刻を更新する
        _LastOperated = DateTime.Now

        TransactionController.GetInstance().StartMoneyExchage()
    End Sub

    ''' <summary>
    ''' Returns to the idle screen: empties input, leaves Alt mode, resets the Alt-code counter to
    ''' 1, and hides the checkout overlay and modal. Card and scan handlers call it after each
    ''' transaction start.
    ''' </summary>
    Private Sub Clear()
        CodeArea.Text = ""
        _ScannerInput = False
        _AltEnterCounter = 1
        BackButton.Visibility = Windows.Visibility.Hidden
        ScanBarcode.Visibility = Windows.Visibility.Hidden

        ' Checkoutオーバーレイ非表示
        TopWindowGrid.Visibility = Windows.Visibility.Visible
        CheckoutGrid.Visibility = Windows.Visibility.Hidden

        '入室、伝票の処理中表示の削除
        Modal.Visibility = Windows.Visibility.Collapsed

        If My.Settings.SystemType = "KARAOKE" Then
            ' Xor is True when exactly one of check-in and checkout is enabled, which gives the
            ' single-purpose layout. Both or neither show the select box with the scan prompt and
            ' back button.
            If My.Settings.UseCheckIn Xor My.Settings.UseCheckOut Then
                'チェックインとチェックアウトのどちらか一方に対応している料金処理機
                SelectBox.Visibility = Windows.Visibility.Collapsed
                If My.Settings.UseCheckIn Then
                    CheckInBox.Visibility = Windows.Visibility.Visible
                End If
            Else
                'チェックアウト、チェックイン両方
                ScanBarcode.Visibility = Windows.Visibility.Visible
                BackButton.Visibility = Windows.Visibility.Visible
                SelectBox.Visibility = Windows.Visibility.Visible
            End If
        Else
            ' Only karaoke uses the select box.
            SelectBox.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Same guard as check-in: no Alt scanner input and an idle state machine, with the mask shown
    ''' first.
    ''' </summary>
    Private Sub JoinRoomButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles JoinRoomButton.ButtonClick
        If Not _ScannerInput AndAlso TransactionController.GetInstance().StateIsInitOrNothing Then
            ' マスク画面
            MaskBox.Visibility = Windows.Visibility.Visible
            TransactionController.GetInstance().StartJoinRoom()
        Else
            If Not TransactionController.GetInstance().StateIsInitOrNothing Then
                Logger.WriteTrace("WIN", "JoinRoomButton Disable Not State is Init Or Nothing")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same guard and mask as join room, for leaving a room.
    ''' </summary>
    Private Sub LeaveRoomButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles LeaveRoomButton.ButtonClick
        If Not _ScannerInput AndAlso TransactionController.GetInstance().StateIsInitOrNothing Then
            ' マスク画面
            MaskBox.Visibility = Windows.Visibility.Visible
            TransactionController.GetInstance().StartLeaveRoom()
        Else
            If Not TransactionController.GetInstance().StateIsInitOrNothing Then
                Logger.WriteTrace("WIN", "LeaveRoomButton Disable Not State is Init Or Nothing")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Like the back button, but does not reset the language.
    ''' </summary>
    Private Sub TopButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles TopButton.ButtonClick
        If _ScannerInput Then
            Exit Sub
        End If

        Clear()
    End Sub

    ''' <summary>
    ''' type selects button 1-4. When its feature is enabled, enable decides between the live button
    ''' and its disabled image, and a web app error forces disabled for 1, 2 and 4. When the feature
    ''' is off, only the disabled image is shown, whatever enable says. For check-in, the disabled
    ''' image is chosen in this order: error, then no vacancy, then normal.
    ''' </summary>
    Private Sub ButtonChange(type As Integer, enable As Boolean)
        Select Case type
            Case 1
                If My.Settings.UseCheckIn Then
                    If Dataman.WebAppCommunicationError Then
                        ' エラーの場合
                        DisabledCheckin.Source = New Media.Imaging.BitmapImage(New Uri("pack://application:,,,/res/obj_checkin_disabled_error.png"))
                        enable = False
                    ElseIf Dataman.StoreInfo IsNot Nothing AndAlso Dataman.StoreInfo.RoomsOccupied Then
                        ' 満室
                        DisabledCheckin.Source = New Media.Imaging.BitmapImage(New Uri("pack://application:,,,/res/obj_checkin_disabled_novacancy.png"))
                    Else
                        ' 通常
                        DisabledCheckin.Source = New Media.Imaging.BitmapImage(New Uri("pack://application:,,,/res/obj_checkin_disabled.png"))
                    End If

                    CheckinButton.Visibility = If(enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                    DisabledCheckin.Visibility = If(Not enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                Else
                    If CheckinButton.Visibility = Windows.Visibility.Visible OrElse DisabledCheckin.Visibility = Windows.Visibility.Collapsed Then
                        CheckinButton.Visibility = Windows.Visibility.Collapsed
                        DisabledCheckin.Visibility = Windows.Visibility.Visible
                    End If
                End If
            Case 2
                If My.Settings.UseJoin Then
                    If Dataman.WebAppCommunicationError Then
                        ' エラーの場合
                        enable = False
                    End If
                    JoinRoomButton.Visibility = If(enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                    DisabledJoinRoom.Visibility = If(Not enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                Else
                    If JoinRoomButton.Visibility = Windows.Visibility.Visible OrElse DisabledJoinRoom.Visibility = Windows.Visibility.Collapsed Then
                        JoinRoomButton.Visibility = Windows.Visibility.Collapsed
                        DisabledJoinRoom.Visibility = Windows.Visibility.Visible
                    End If
                End If
            Case 3
                If My.Settings.UseCheckOut Then
                    CheckoutButton.Visibility = If(enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                    DisabledCheckout.Visibility = If(Not enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                Else
                    If CheckoutButton.Visibility = Windows.Visibility.Visible OrElse DisabledCheckout.Visibility = Windows.Visibility.Collapsed Then
                        CheckoutButton.Visibility = Windows.Visibility.Collapsed
                        DisabledCheckout.Visibility = Windows.Visibility.Visible
                    End If
                End If
            Case 4
                If My.Settings.UseLeave Then
                    If Dataman.WebAppCommunicationError Then
                        ' エラーの場合
                        enable = False
                    End If

                    LeaveRoomButton.Visibility = If(enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                    DisabledLeaveRoom.Visibility = If(Not enable, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
                Else
                    If LeaveRoomButton.Visibility = Windows.Visibility.Visible OrElse DisabledLeaveRoom.Visibility = Windows.Visibility.Collapsed Then
                        LeaveRoomButton.Visibility = Windows.Visibility.Collapsed
                        DisabledLeaveRoom.Visibility = Windows.Visibility.Visible
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The Close button of the modal is the usual way out of the QR error, through Clear.
    ''' </summary>
    Private Sub Modal_ModalButtonClick(sender As Object, e As ModalControl.ModalButtonEventArgs) Handles Modal.ModalButtonClick
        If e.ButtonType = "Close" Then
            Clear()
        End If
    End Sub
End Class
