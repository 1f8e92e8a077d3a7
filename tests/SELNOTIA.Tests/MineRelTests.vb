Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Xunit
Imports SELNOTIA

''' <summary>
''' コード決済 (MineRelCatDevice の作業スレッドと MineRelAPI) を決済 API の代わり (PaymentApi.exe, 127.0.0.1:18511) に向けて動かす。
''' 応答の遅延は 127.0.0.1:18512 の中継 (支払だけ 23 秒遅らせて返す) で作る。
''' InitMachine の設定読み込みは My.Application (WPF) を使い Mono では通らないため、MineRel.cfg の値を MineRelAPI に直接置く。
''' 設定を読むので、設定を書くテストと同じ組で順に動かす (Mono の設定の初回読み込みは同時に走ると壊れる)。
''' </summary>
<Collection("SELNOTIA settings")>
Public Class MineRelTests
    Implements IDisposable

    Private ReadOnly Api As Process
    Private ReadOnly Relay As New HttpListener
    Private ReadOnly Cat As New MineRelCatDevice
    ''' <summary>
    ''' Either event handler sets this, so Pay's wait returns on success or on error. Each test
    ''' therefore observes exactly one sale result.
    ''' </summary>
    Private ReadOnly Done As New ManualResetEvent(False)
    Private Succeeded As Boolean
    Private ErrorCode As String = ""
    ''' <summary>
    ''' Paths the relay has handled. The relay thread adds to this list under a lock, and the
    ''' timeout test looks for the revoke call in it.
    ''' </summary>
    Private ReadOnly Forwarded As New List(Of String)

    Public Sub New()
        Api = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "PaymentApi.exe") & """ 18511") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading one line blocks until PaymentApi.exe prints something on standard output. This
        ' keeps SignIn from running before the process is ready.
        Api.StandardOutput.ReadLine()
        Relay.Prefixes.Add("http://127.0.0.1:18512/")
        Relay.Start()
        Dim t As New Thread(AddressOf RelayProc) With {.IsBackground = True}
        t.Start()
        ' MineRel.cfg: host, license, apikey, deviceid
        MineRelAPI.Host = "http://127.0.0.1:18511"
        MineRelAPI.LicenseNo = "LIC0001"
        MineRelAPI.APIKey = "APIKEY0001"
        MineRelAPI.DeviceId = "KIOSK01"
        MineRelAPI.AppVersion = "SELNOTIA/test"
        ' Sign-in goes straight to port 18511 and must answer SUCCESS before any sale is sent.
        Assert.Equal("SUCCESS", MineRelAPI.SignIn())
        AddHandler Cat.SalesCompleted, Sub(s, e)
                                           Succeeded = e.Succeeded
                                           Done.Set()
                                       End Sub
        AddHandler Cat.ExecutionError, Sub(s, e)
                                           ErrorCode = e.Code
                                           Done.Set()
                                       End Sub
        Cat.InitLibrary()
        ' 作業スレッドは動き出すときに待機状態へ戻すので、それまで待ってから売上を送る
        Thread.Sleep(500)
    End Sub

    ''' <summary>
    ''' Runs on a background thread. It posts each request body unchanged to port 18511, records the
    ''' path, and writes back the upstream answer.
    ''' </summary>
    Private Sub RelayProc()
        While Relay.IsListening
            Dim ctx As HttpListenerContext
            Try
                ' Once Dispose closes the listener, GetContext throws and the thread ends here.
                ctx = Relay.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
            SyncLock Forwarded
                Forwarded.Add(ctx.Request.Url.AbsolutePath)
            End SyncLock
            Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
                wc.Headers("Content-Type") = "application/json"
                ' The upstream call finishes before the delay below. The payment API has therefore
                ' already handled the payment, and only the answer to the client is held back.
                Dim answer = wc.UploadString("http://127.0.0.1:18511" & ctx.Request.Url.AbsolutePath, body)
                ' Only paths ending in /pay are delayed. Revoke and other calls are answered at
                ' once.
                If ctx.Request.Url.AbsolutePath.EndsWith("/pay") Then Thread.Sleep(23000)
                ' If the client has already dropped the connection, the write throws. The error is
                ' ignored so the relay keeps serving later requests.
                Try
                    Dim b = Text.Encoding.UTF8.GetBytes(answer)
                    ctx.Response.OutputStream.Write(b, 0, b.Length)
                    ctx.Response.Close()
                Catch ex As Exception
                End Try
            End Using
        End While
    End Sub

    Private Sub Pay(ByVal pm As PaymentMethod, ByVal code As String, ByVal price As Integer)
        Cat.CurrentPaymentMethod = pm
        Cat.UserInputData = code
        Cat.SendSales(price, 0)
        ' The 60-second wait covers the relay's 23-second delay. If neither event fires, the test
        ' fails with "no result".
        Assert.True(Done.WaitOne(60000), "no result")
    End Sub

    ' 決済成立: 支払われた種別がキオスクの支払方法に戻る
    <Fact>
    Public Sub MobilePaymentSucceeds()
        Pay(PaymentMethod.PayPay, "281000000000000001", 1500)
        Assert.True(Succeeded)
        Assert.Equal(PaymentMethod.PayPay, Cat.CurrentPaymentMethod)
        ' The charged amount should equal the price passed to SendSales.
        Assert.Equal(1500, Cat.ChargeAmount)
    End Sub

    ' 利用者が支払を拒否: 照会で NOTPAY、やり直しを促すエラー
    <Fact>
    Public Sub DeclinedPaymentIsReported()
        Pay(PaymentMethod.RakutenPay, "271000000000000006", 800)
        Assert.False(Succeeded)
        Assert.Equal(ErrorCodeManager.GetCreditTerminalCode("S111"), ErrorCode)
    End Sub

    ' 支払の応答が時間切れ: 取引は取り消され (決済 API 側でも取消済み)、時間切れのエラー
    <Fact>
    Public Sub TimedOutPaymentIsRevoked()
        ' Only this test routes calls through the relay. SignIn in the constructor already went
        ' direct.
        MineRelAPI.Host = "http://127.0.0.1:18512"
        Pay(PaymentMethod.PayPay, "281000000000000001", 700)
        Assert.Equal(ErrorCodeManager.GetCreditTerminalCode("S800"), ErrorCode)
        ' The revoke must have passed through the relay, which shows the device issued it after
        ' the payment answer came too late.
        Assert.Contains("/mchpos/revoke", Forwarded)
        ' Host still points at the relay here. ORDERREVERSED shows the API had already reversed
        ' the order.
        Assert.Equal("ORDERREVERSED", MineRelAPI.Revoke())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The device library is stopped first, then the relay is closed, which ends RelayProc. The
        ' API process is killed last.
        Cat.TerminateLibrary()
        Relay.Close()
        If Not Api.HasExited Then Api.Kill()
        Api.WaitForExit()
    End Sub
End Class
