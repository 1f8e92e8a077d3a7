''' <summary>
''' 初期化ウィンドウ
''' </summary>
''' <remarks></remarks>
Public Class InitWindow
    ''' <summary>紙幣入出金機</summary>
    Private _MoneyUnit As MoneyUnit
    ''' <summary>決済端末</summary>
    Private _CAT As CatDevice
    ''' <summary>モバイルシステム</summary>
    Private _Mobile As CatDevice
    ''' <summary>プリンタ</summary>
    Private _Printer As ReceiptPrinter

    ''' <summary>紙幣入出金機 初期化終了フラグ</summary>
    Private _MoneyEnd As Boolean
    ''' <summary>紙幣入出金機 エラーフラグ</summary>
    Private _MoneyError As Boolean
    ''' <summary>決済端末 初期化終了フラグ</summary>
    Private _CATEnd As Boolean
    ''' <summary>決済端末 エラーフラグ</summary>
    Private _CATError As Boolean
    ''' <summary>モバイルシステム 初期化終了フラグ</summary>
    Private _MobileEnd As Boolean
    ''' <summary>モバイルシステム エラーフラグ</summary>
    Private _MobileError As Boolean

    ''' <summary>エラーコード</summary>
    Private _ErrorCode As String
    ''' <summary>詳細情報</summary>
    Private _Detail As String

    ''' <summary>
    ''' ウィンドウ非アクティブ時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InitWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        ' 失敗するか、終了するまで最前面へ
        If Not _MoneyEnd AndAlso Not _MoneyError Then
            ' Only the bill unit's flags are checked here, so the window keeps pulling itself to
            ' the front until the bill unit has either finished or failed, regardless of the other
            ' devices.
            Activate()
        End If
    End Sub

    ''' <summary>
    ''' ウィンドウ表示時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InitWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Logger.WriteTrace("DEBUG", "InitWindow.InitWindow_Loaded")
        ' Data initialization runs before everything else because the version check below may set
        ' VersionChecked on the same instance.
        Call DataManager.GetInstance().Initialize()

        If Not SystemType.IsSTANDALONE Then
            Dim ret As Integer
            Try
                ' Results 0 and 100 both let startup continue, but only 0 marks the version as
                ' checked; any other result closes the application. An exception is ignored and
                ' startup carries on.
                ret = Util.VersionCheck(New PMHost.PMHostServiceClient(), True)
                Select Case ret
                    Case 0, 100
                        If ret = 0 Then
                            DataManager.GetInstance().VersionChecked = True
                        End If
                    Case Else
                        WindowController.GetInstance().CloseApplication()
                        Return
                End Select
            Catch ex As Exception
                ' モード不整合でバージョンが合わない場合に発生するため、特に何もしない
            End Try
        End If

        ' If this resource image is missing, a message box is shown and the application closes
        ' before any device is touched, so the device fields stay Nothing.
        If Not System.IO.File.Exists(System.IO.Path.Combine(Util.AppPath, "res\1.1.0.0.png")) Then
            Logger.WriteTrace("DEBUG", "Resource Error. (1.0.0.0)")
            System.Windows.MessageBox.Show("リソース画像ファイルの互換性がありません。" & vbCrLf & "現行バージョンに適した背景画像へ差し替えてください。", "バージョンチェック")
            WindowController.GetInstance().CloseApplication()
            Return
        End If

        _MoneyUnit = DeviceManager.GetMoneyUnit()
        _MoneyUnit.InitLibrary()
        ' The handlers are attached here, but the bill unit's InitMachine is not called until
        ' Update runs, so no completion or error event can be missed.
        AddHandler _MoneyUnit.InitializeCompleted, AddressOf MoneyUnit_InitializeCompleted
        AddHandler _MoneyUnit.OnError, AddressOf MoneyUnit_OnError

        _CAT = DeviceManager.GetCreditTerminal()
        _CAT.InitLibrary()
        AddHandler _CAT.Initialized, AddressOf CAT_Initialized
        AddHandler _CAT.ExecutionError, AddressOf CAT_ExecutionError

        ' The mobile payment device may be Nothing; Execute then treats it as already finished, so
        ' Update never waits on it or calls it.
        _Mobile = DeviceManager.GetMobilePayment()
        If _Mobile Is Nothing = False Then
            AddHandler _Mobile.Initialized, AddressOf Mobile_Initialized
            AddHandler _Mobile.ExecutionError, AddressOf Mobile_ExecutionError
            _Mobile.InitLibrary()
        End If

        _Printer = DeviceManager.GetPrinter()
        _Printer.InitLibrary()
        ' The status display is fully initialized here, separately from the Update chain, and has
        ' no completion events.
        Dim display As StatusDisplay = DeviceManager.GetStatusDisplay()
        display.InitLibrary()
        display.InitMachine()

        Call Execute()
    End Sub

    ''' <summary>
    ''' The null checks are needed because Loaded can return early through the version or resource
    ''' checks before any device is assigned.
    ''' </summary>
    Private Sub InitWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If _MoneyUnit Is Nothing = False Then
            RemoveHandler _MoneyUnit.InitializeCompleted, AddressOf MoneyUnit_InitializeCompleted
            RemoveHandler _MoneyUnit.OnError, AddressOf MoneyUnit_OnError
        End If
        If _CAT Is Nothing = False Then
            RemoveHandler _CAT.Initialized, AddressOf CAT_Initialized
            RemoveHandler _CAT.ExecutionError, AddressOf CAT_ExecutionError
        End If
        If _Mobile Is Nothing = False Then
            RemoveHandler _Mobile.Initialized, AddressOf Mobile_Initialized
            RemoveHandler _Mobile.ExecutionError, AddressOf Mobile_ExecutionError
        End If
    End Sub

    ''' <summary>
    ''' デバイス正常終了時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MoneyUnit_InitializeCompleted(ByVal sender As Object, ByVal e As EventArgs)
        Logger.WriteTrace("DEBUG", "InitWindow.MoneyUnit_InitializeCompleted")
        _MoneyEnd = True
        _MoneyError = False
        Call Update()
    End Sub

    ''' <summary>
    ''' デバイスエラー時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MoneyUnit_OnError(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)
        ' An error also sets the end flag, so the initialization chain in Update moves on to the
        ' next device instead of stopping. The error code overwrites any code recorded earlier.
        _MoneyEnd = True
        _MoneyError = True
        _ErrorCode = e.Code
        Call Update()
    End Sub

    ''' <summary>
    ''' デバイス正常終了時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CAT_Initialized(ByVal sender As Object, ByVal e As EventArgs)
        _CATEnd = True
        _CATError = False
        Call Update()
    End Sub

    ''' <summary>
    ''' デバイスエラー時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CAT_ExecutionError(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        _CATEnd = True
        _CATError = True
        _ErrorCode = e.Code
        Call Update()
    End Sub

    ''' <summary>
    ''' デバイス正常終了時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Mobile_Initialized(ByVal sender As Object, ByVal e As EventArgs)
        _MobileEnd = True
        _MobileError = False
        Call Update()
    End Sub

    ''' <summary>
    ''' デバイスエラー時のイベントハンドラ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Mobile_ExecutionError(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        _MobileEnd = True
        _MobileError = True
        _ErrorCode = e.Code
        _Detail = e.DetailedInfo
        ' Unlike the other handlers, this one sends Update to the window's Dispatcher, because
        ' Update sets control text and changes visibility on the UI thread. It also keeps the
        ' device's detailed info for the details field.
        Dispatcher.Invoke(New Action(Sub() Call Update()))
    End Sub

    ''' <summary>
    ''' 状態を更新する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Update()
        ' すべてのデバイスが終了したのなら
        If _MoneyEnd AndAlso _CATEnd AndAlso _MobileEnd Then
            ' すべてのデバイスのうちどこか1箇所でもエラーがあればエラーを表示する
            If _MoneyError OrElse _CATError OrElse _MobileError Then
                ' Only the last error code received is shown. For example, if the CAT fails with
                ' one code and the mobile device then fails with another, the mobile code is
                ' displayed and its detail text replaces the looked-up detail.
                Me.Msg.Text = "初期化中にエラーがありました。"
                Me.Code.Text = "コード：" & _ErrorCode
                Me.Error.Text = ErrorCodeManager.GetErrorMessage(_ErrorCode)
                Me.Details.Text = ErrorCodeManager.GetErrorDetail(_ErrorCode)
                If _MobileError Then
                    Me.Details.Text = _Detail
                End If
                Me.Buttons.Visibility = Windows.Visibility.Visible
                Call Activate()
            Else
                ' When every device succeeds, the IC reader is started and the window closes. The
                ' check below then finds every end flag set and calls no device.
                Dim reader As ICReader = DeviceManager.GetICReader()
                Call reader.Init()
                Call reader.Start()

                Me.Close()
            End If
        End If
        ' Devices are initialized one at a time, in order. Each completion or error event calls
        ' Update again, which starts the next unfinished device. Trace: Execute calls Update,
        ' which starts the bill unit; its completion starts the CAT; a CAT error sets _CATEnd and
        ' starts the mobile device; when the mobile device completes, all flags are set and the
        ' CAT error is shown.
        If Not _MoneyEnd Then
            _MoneyUnit.InitMachine()
        ElseIf Not _CATEnd Then
            Call _CAT.InitMachine()
        ElseIf Not _MobileEnd Then
            Call _Mobile.InitMachine()
        End If
    End Sub

    ''' <summary>
    ''' 実行する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Execute()
        _MoneyEnd = False
        _MoneyError = False
        _CATEnd = False
        _CATError = False
        ' With no mobile device, its end flag starts as True, so the chain ends after the CAT.
        _MobileEnd = (_Mobile Is Nothing)
        _MobileError = False
        Me.Msg.Text = "初期化中です。しばらくお待ちください。"
        Me.Code.Text = ""
        Me.Error.Text = ""
        Me.Details.Text = ""
        ' The Retry and Close buttons stay hidden until Update reports an error.
        Me.Buttons.Visibility = Windows.Visibility.Hidden

        Try
            ' A failed coupon reload is ignored, and initialization continues.
            DiscountCoupon.Reload()
        Catch ex As Exception

        End Try

        'チェックイン
        If My.Settings.UseCheckIn Then
            ' 初期化時にJsonを読み込む
            Try
                ' The reloads run in one Try block, so a failure in one skips all the reloads
                ' after it. The exception is only logged.
                RoomConfig.Reload()
                CheckinConfig.Reload()
                RoomCourse.Reload()
                MapData.Reload()
                RoomType.Reload()
            Catch e As Exception
                Logger.WriteTrace("DEBUG", e.ToString())
            End Try

        End If

        ' The printer gets InitMachine directly and is not tracked by any flag, so it never holds
        ' up or fails the chain.
        _Printer.InitMachine()

        ' This call starts the device chain with the bill unit's InitMachine, since every end flag
        ' that needs waiting on was just set to False.
        Update()
    End Sub

    ''' <summary>
    ''' 「再初期化」ボタン押下時のイベント処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RetryButton_Click(sender As Object, e As RoutedEventArgs) Handles RetryButton.Click
        ' A retry resets all flags and restarts from the bill unit, so devices that had already
        ' succeeded are initialized again. The event handlers attached in Loaded stay in place, so
        ' no new handlers are added.
        Call Execute()
    End Sub

    ''' <summary>
    ''' 「閉じる」ボタン押下時のイベント処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseButton.Click
        ' Closing raises Closed, which detaches the device event handlers. The IC reader is not
        ' started on this path.
        Me.Close()
    End Sub

End Class
