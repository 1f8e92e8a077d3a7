Imports Microsoft.Web.WebView2.Core
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Automation
Imports Newtonsoft.Json

Partial Public Class WebAppWindow
    Inherits Window

    Private _LastOperated As DateTime
    Private _Cmd As StringBuilder = New StringBuilder
    ''' <summary>
    ''' Shared with JsToVB below, which uses the same controller to report closes that start from
    ''' page script.
    ''' </summary>
    Private _WinCon As WindowController
    Private JsToVB_Class As JsToVB
    Private IsAdd As Boolean = False

    Public Sub New(wincon As WindowController)
        InitializeComponent()

        ' Async Sub that is not awaited: the constructor goes on once InitializeAsync reaches its
        ' first pending Await. JsToVB_Class, assigned below, is read there only after the WebView2
        ' environment and control are ready.
        InitializeAsync()
        _WinCon = wincon
        JsToVB_Class = New JsToVB(Me, _WinCon)

        ' Borderless, maximized and pinned to the top-left corner, so the page fills the whole
        ' screen.
        WindowStyle = WindowStyle.None
        WindowState = WindowState.Maximized
        Top = 0
        Left = 0
    End Sub

    Private Sub WebAppWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Subscribed on Loaded and removed in Closing, so a closed window no longer reacts to
        ' controller actions.
        AddHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
    End Sub

    ''' <summary>
    ''' Windowが閉じる時呼ばれる
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub WebAppWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Detaches the handlers that InitializeAsync attached. CoreWebView2 is Nothing if
        ' initialization never finished, so those three removals are skipped in that case.
        RemoveHandler _WinCon.WindowAction, AddressOf WinCon_WindowAction
        If WebView2.CoreWebView2 IsNot Nothing Then
            RemoveHandler WebView2.CoreWebView2.WindowCloseRequested, AddressOf WebView2_WindowClosingRequested
            RemoveHandler WebView2.CoreWebView2.ProcessFailed, AddressOf WebView2_ProcessFailed
            RemoveHandler WebView2.CoreWebView2.Environment.BrowserProcessExited, AddressOf WebView2_BrowserProcessExited
        End If
        Try
            ' Errors from disposal are only logged, so the window still finishes closing.
            WebView2.Dispose()  'To enable SystemVisibilityChanged event occured (This instance would close complete).
        Catch ex As Exception
            Logger.WriteTrace("WEBAPP", "ClosingError:" & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Raised by EnsureCoreWebView2Async in InitializeAsync. On failure it only logs, and the
    ''' browser settings stay at their defaults.
    ''' </summary>
    Private Sub WebView2_CoreWebView2InitializationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs) Handles WebView2.CoreWebView2InitializationCompleted
        Try
            If e.IsSuccess Then
                'ブラウザの主な機能をオフにする
                '開発者ツール
                WebView2.CoreWebView2.Settings.AreDevToolsEnabled = False
                '右クリックメニュー
                WebView2.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
                'アクセラレータキー
                WebView2.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = False
                'Edgeのジェスチャー処理
                WebView2.CoreWebView2.Settings.IsSwipeNavigationEnabled = False
                'ズーム処理
                WebView2.CoreWebView2.Settings.IsPinchZoomEnabled = False

                'テキスト選択できないよう指定
                WebView2.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync("document.addEventListener('DOMContentLoaded', function() { document.body.style.userSelect = 'none'; });")
            Else
                Logger.WriteTrace("WEBAPP", "CoreWebView2 Initialize Error")
            End If

        Catch ex As Exception
            Logger.WriteTrace("WEBAPP", "Error:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' URLが変わった時ののイベント
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub WebView2_SourceChanged(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2SourceChangedEventArgs) Handles WebView2.SourceChanged
        'タッチで左上から8回触れるとウインドウを閉じるコードを挿入
        InjectJavaScript()
    End Sub

    Private Sub WebView2_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles WebView2.NavigationCompleted
    End Sub

    ''' <summary>
    ''' WebView2 raises this when page script calls window.close(). It starts check-in through
    ''' TransactionController and then closes this window, which runs the cleanup in Closing.
    ''' </summary>
    Private Sub WebView2_WindowClosingRequested(sender As Object, e As Object)
        TransactionController.GetInstance.StartCheckin()
        Close()
    End Sub

    ''' <summary>
    ''' Only logs; the failed process is not restarted.
    ''' </summary>
    Private Sub WebView2_ProcessFailed(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2ProcessFailedEventArgs)
        Logger.WriteTrace("WEBAPP", "ProcessFailed")

    End Sub

    Private Sub WebView2_BrowserProcessExited(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2BrowserProcessExitedEventArgs)
        Logger.WriteTrace("WEBAPP", "BrowserProcessExited")
    End Sub


    ''' <summary>
    ''' Only the "WindowClose" action is acted on; every other action name is ignored.
    ''' </summary>
    Private Sub WinCon_WindowAction(sender As Object, e As WindowController.WindowActionEventArgs)
        Dim act As String = e.ActionName
        Select Case act
            Case "WindowClose"
                Me.Close()
        End Select
    End Sub

    ' ブラウザから呼ばれる関数を定義
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <ComVisible(True)> _
    Public Class JsToVB
        Private win As WebAppWindow
        Private wincon As WindowController
        ''' <summary>
        ''' Read from settings once, when the object is built.
        ''' </summary>
        Private _TerminalID As Integer = My.Settings.TerminalID
        ''' <summary>
        ''' Wrapped in literal double quotes: a setting of abc is returned as "abc", five
        ''' characters.
        ''' </summary>
        Private _PosUrl As String = """" & My.Settings.PosUrl & """"
        Public ReadOnly Property TerminalID() As Integer
            Get
                Return _TerminalID
            End Get
        End Property

        ' MyWebAppへ渡すパラメーター
        Public ReadOnly Property PosUrl() As String
            Get
                Return _PosUrl
            End Get
        End Property

        ''' <summary>
        ''' Set only through CloseFlag, which the injected corner-tap script calls just before
        ''' WindowClose.
        ''' </summary>
        Private _Flag As Boolean = False
        Public Property Flag() As Boolean
            Get
                Return _Flag
            End Get
            Set(ByVal value As Boolean)
                _Flag = value
            End Set
        End Property

        Public Sub New(_win As WebAppWindow, _wc As WindowController)
            win = _win
            wincon = _wc
        End Sub

        ''' <summary>
        ''' If Flag is set, self check-in is marked unusable through WebAppCommunicationError. The
        ''' controller is notified only while the window is visible. Both references are then
        ''' cleared, so a later WindowClose only logs and AdminClose returns early.
        ''' </summary>
        Public Sub WindowClose()
            Logger.WriteTrace("WEBAPP", "Call WindowClose")
            If Me.Flag = True Then
                Logger.WriteTrace("WEBAPP", "左上を8回タッチして画面を閉じたため、セルフ受付を無効化する")
                DataManager.GetInstance.WebAppCommunicationError = True
            End If

            'チェックインしてないマシンでMyWebAPPを閉じる処理追加 2023/06/26
            'チェック中にMyWebAPP終了ボタンを押した時, Close("Windowcolse")エラーの対応 2023/10/18
            If win IsNot Nothing AndAlso win.IsVisible Then
                wincon.NotifyClick(win, "WindowClose")
            End If
            'チェックイン中にMyWebAPPを閉じる処理追加 2023/06/26
            win = Nothing
            wincon = Nothing
        End Sub

        ''' <summary>
        ''' Unlike WindowClose, this does not check visibility or clear the references, so it can
        ''' notify the controller more than once.
        ''' </summary>
        Public Sub AdminClose()
            Logger.WriteTrace("WEBAPP", "Call AdminClose")
            If wincon Is Nothing Then Return
            wincon.NotifyClick(win, "WindowClose")
        End Sub

        Public Sub MessageShow(strText As String)
            Logger.WriteTrace("WEBAPP", "Call MessageShow")
            ' Modal: the calling script waits until the box is dismissed.
            MessageBox.Show(strText)
        End Sub


        Public Sub PrintReceipt(str As String)
            Logger.WriteTrace("WEBAPP", "Call PrintReceipt")
            DeviceManager.GetPrinter.PrintReceipt(str)
        End Sub

        ''' <summary>
        ''' Sends the text to the same printer call as PrintReceipt.
        ''' </summary>
        Public Sub PostPrintMessage(str As String)
            Logger.WriteTrace("WEBAPP", "Call PostPrintMessage")
            DeviceManager.GetPrinter.PrintReceipt(str)
        End Sub

        Public Sub CloseFlag()
            Logger.WriteTrace("WEBAPP", "Call CloseFlag")
            Me.Flag = True
        End Sub
    End Class

    'WebVeiw2の初期化処理はUIスレッドで実行する必要があるため、asyncを使用する
    Private Async Sub InitializeAsync()
        Logger.WriteTrace("DEBUG", "WebAppWindow InitializeAsync")
        'webVeiw2の初期化
        'WebViewをロード中に実行するオプション指定
        '「The request is blocked by the CORS policy: No 'Access-Control-Allow-Origin' header is present on the requested resource.」エラーの対処
        Dim options As CoreWebView2EnvironmentOptions = New CoreWebView2EnvironmentOptions("--unsafely-treat-insecure-origin-as-secure=* --disable-features=ElasticOverscroll --allow-running-insecure-content --disable-web-security ")

        'Tips:CSSファイル等が読み込めないのはCORSが原因？
        Dim environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, Nothing, options)
        ' Once this completes, CoreWebView2 is non-null and the InitializationCompleted handler
        ' has run with the settings it applies.
        Await WebView2.EnsureCoreWebView2Async(environment)

        Dim strA As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        ' The start page depends on the current WebAppState. Any other state navigates nowhere and
        ' leaves the control blank.
        Select Case DataManager.GetInstance.WebAppState
            Case ControlState.CheckinTop
                WebView2.CoreWebView2.Navigate(My.Settings.CheckInUrl)
            Case ControlState.JoinRoomTop
                WebView2.CoreWebView2.Navigate(My.Settings.JoinUrl)
            Case ControlState.LeaveRoomTop
                WebView2.CoreWebView2.Navigate(My.Settings.LeaveUrl)

        End Select

        ' The name "class" must match chrome.webview.hostObjects.class in the script from
        ' InjectJavaScript.
        WebView2.CoreWebView2.AddHostObjectToScript("class", JsToVB_Class)


        ' These are attached only here and detached in Closing.
        AddHandler WebView2.CoreWebView2.WindowCloseRequested, AddressOf WebView2_WindowClosingRequested
        AddHandler WebView2.CoreWebView2.ProcessFailed, AddressOf WebView2_ProcessFailed
        AddHandler WebView2.CoreWebView2.Environment.BrowserProcessExited, AddressOf WebView2_BrowserProcessExited

        ' Webページの閲覧履歴とキャッシュを削除する
        If Not WebView2.CoreWebView2 Is Nothing Then
            ' Clears the data of every site kind in the profile each time the window starts.
            Await WebView2.CoreWebView2.Profile.ClearBrowsingDataAsync(CoreWebView2BrowsingDataKinds.AllSite)
        End If
    End Sub

    'MyWebAPPにデータ送信の処理サンプルです
    Private Async Sub VBToJs()
        Dim message As String
        ' ExecuteScriptAsync returns the script result as JSON, so a string result comes back in
        ' quotes and an undefined result comes back as null.
        message = Await WebView2.ExecuteScriptAsync("calledByVB(""VBからの呼び出し"")")

        Logger.WriteTrace("WEBAPP", "JavaScriptからの戻り値＞" & message)
    End Sub

    'スクリーンセーバー対策　2023/7/4 マルチポイント対応
    'タッチで左上から8回触れるとウインドウを閉じるコードを挿入するサンプルです
    'Chromeの子版落ちるかもしれない    2023/7/13
    Private Async Sub InjectJavaScript()
        ' The counter c lives in a closure, one per injection. A click with pageX and pageY both
        ' under 100 adds one; any other click resets it to 0. On the eighth corner click in a row,
        ' c becomes 8, and CloseFlag is called before WindowClose so that Flag is already set.
        ' Each further corner click calls both again, because c stays above 7.
        Dim js As String
        js = "
        (function() {
            let c = 0;
            document.addEventListener('click', function(event) {
                let x = event.pageX;
                let y = event.pageY;
                if (x < 100 && y < 100) {
                    c++;
                    //alert('x:'+x+' y:'+y+' c:'+c);
                    if (c > 7) {
//chrome.webview.hostObjects.class.MessageShow('This is a simple alert message!');
//alert('This is a simple alert message!');
chrome.webview.hostObjects.class.CloseFlag();
chrome.webview.hostObjects.class.WindowClose();
                        //window.close();
                    }
                }
                else {
                    c = 0;
                }
            });
        })();"
        ' Runs in the document current at this moment.
        Await WebView2.ExecuteScriptAsync(js)
    End Sub
End Class
