' MineRel.exe を決済API代替（PaymentApi.exe、127.0.0.1:18101）に向けて起動し、Result.txt を確かめる
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' A class fixture: one payment API process serves every test in RequestTests. It listens on port
''' 18101, which must match Host.
''' </summary>
Public Class PaymentApiServer
    Implements IDisposable

    Public Const Host As String = "http://127.0.0.1:18101"
    Private ReadOnly _Api As Process

    Public Sub New()
        ' The port is passed on the command line as "18101". Stdout is redirected so the
        ' constructor can wait for the listener's first line before any test runs.
        _Api = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "PaymentApi.exe") & """ 18101") With {
                             .UseShellExecute = False, .RedirectStandardOutput = True})
        '待受開始の1行を待つ
        _Api.StandardOutput.ReadLine()
    End Sub

    ''' <summary>
    ''' Waiting for exit makes sure port 18101 is released before another run starts.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Api.Kill()
        _Api.WaitForExit()
    End Sub
End Class

''' <summary>
''' xUnit makes a new instance for each test, so each test gets its own folder, device id and copy
''' of MineRel.exe, while all share one PaymentApiServer. Dispose removes the folder.
''' </summary>
Public Class RequestTests
    Implements IClassFixture(Of PaymentApiServer), IDisposable

    Private Shared ReadOnly SJIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath(), "MineRel-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' "D" plus 8 hex digits, 9 characters. Trade and refund numbers start with "M" or "R" followed
    ''' by this id, so tests sharing the one API do not reuse each other's numbers.
    ''' </summary>
    Private ReadOnly _DeviceId As String = "D" & Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>
    ''' Taking the fixture as a parameter is what makes xUnit start the payment API before this
    ''' test.
    ''' </summary>
    Public Sub New(api As PaymentApiServer)
        Directory.CreateDirectory(_Dir)
        ' The exe and its config are copied into the test folder. Config.txt, Amount.txt,
        ' Result.txt and SecretKey.txt are all written and read beside this copy, while the
        ' process keeps the test runner's working directory.
        For Each name As String In {"MineRel.exe", "MineRel.exe.config"}
            File.Copy(Path.Combine(AppContext.BaseDirectory, name), Path.Combine(_Dir, name))
        Next
        Config(PaymentApiServer.Host, "APIKEY0001")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Dir, True)
    End Sub

    Private Sub Config(host As String, apiKey As String)
        ' Four lines in this order: the API base URL, "LIC0001", the API key and the device id.
        ' Tests call this again to swap the URL or the key before Run.
        File.WriteAllLines(Path.Combine(_Dir, "Config.txt"), {host, "LIC0001", apiKey, _DeviceId}, SJIS)
    End Sub

    'Amount.txt を書いて MineRel.exe を1回実行し、Result.txt の行を返す
    Private Function Run(ParamArray amount() As String) As String()
        File.WriteAllLines(Path.Combine(_Dir, "Amount.txt"), amount, SJIS)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(_Dir, "MineRel.exe") & """") With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono match file paths regardless of letter case and "\" separators.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Two minutes is the ceiling. NoAnswerIsTimeout alone needs over 21 seconds before the
            ' exe gives up.
            Assert.True(p.WaitForExit(120000))
        End Using
        Return File.ReadAllLines(Path.Combine(_Dir, "Result.txt"), SJIS)
    End Function

    <Fact>
    Public Sub SignInSavesIssuedKey()
        Dim r As String() = Run("0")
        ' Result.txt starts with a numeric status (0 success, 1 cancel, 2 error, 3 timeout in
        ' these tests) followed by a code word.
        Assert.Equal({"0", "SUCCESS"}, r.Take(2))
        Dim key As String() = File.ReadAllLines(Path.Combine(_Dir, "SecretKey.txt"), SJIS)
        Assert.Equal({"ENT001", "SHOP001"}, key.Take(2))
        ' SecretKey.txt holds three lines; only the third, a 32-character key, varies per sign-in.
        Assert.Equal(32, key(2).Length)
    End Sub

    <Fact>
    Public Sub FirstPaySignsInThenPays()
        ' The folder is new, so there is no SecretKey.txt yet, and a pay request has to sign in
        ' first. The result names PAYPAY although Amount.txt said OTHER, so the wallet is not
        ' copied from the input.
        Dim r As String() = Run("1", "1200", "OTHER", "281000000000000001")
        Assert.Equal({"0", "SUCCESS", "成功", "PAYPAY"}, r.Take(4))
        Assert.StartsWith("M" & _DeviceId, r(4))
        Assert.Equal(_DeviceId, r(6))
        Assert.True(File.Exists(Path.Combine(_Dir, "SecretKey.txt")))
    End Sub

    <Fact>
    Public Sub RevokeUndoesPayOnce()
        ' Index 4 of a pay result is the trade number, reused below as the fourth Amount.txt line.
        Dim tradeNo As String = Run("1", "300", "PAYPAY", "288000000000000004")(4)
        Dim r As String() = Run("2", "300", "ALIPAY", tradeNo)
        Assert.Equal({"0", "SUCCESS"}, r.Take(2))
        Assert.Equal(tradeNo, r(4))
        ' Revoking the same trade a second time fails with status 2, ORDERREVERSED, so a revoke
        ' takes effect only once.
        Assert.Equal({"2", "ORDERREVERSED"}, Run("2", "300", "ALIPAY", tradeNo).Take(2))
    End Sub

    <Fact>
    Public Sub RefundUpToPaidAmount()
        ' Worked case: 1000 is paid, then 400 is refunded. A second refund of 700 would bring the
        ' total to 1100, over the 1000 paid, so it is refused with REFUND_FEE_INVALID.
        Dim tradeNo As String = Run("1", "1000", "LINEPAY", "251000000000000003")(4)
        Dim r As String() = Run("3", "400", "LINEPAY", tradeNo, _DeviceId)
        Assert.Equal({"0", "SUCCESS"}, r.Take(2))
        ' A refund result has the refund number at index 5, beginning with "R" plus the device id.
        Assert.StartsWith("R" & _DeviceId, r(5))
        Assert.Equal({"2", "REFUND_FEE_INVALID"}, Run("3", "700", "LINEPAY", tradeNo).Take(2))
    End Sub

    ''' <summary>
    ''' This customer code makes the API leave the payment unpaid. MineRel reports that as status 1
    ''' (NOTPAY), a cancel rather than an error.
    ''' </summary>
    <Fact>
    Public Sub CustomerDeclineIsCancel()
        '支払中の取引を照会してキャンセルを受ける
        Assert.Equal({"1", "NOTPAY"}, Run("1", "500", "RAKUTENPAY", "271000000000000006").Take(2))
    End Sub

    <Fact>
    Public Sub BadAmountLineIsParamError()
        ' The message ends with a comma and the rejected value, so the third line shows "abc".
        Assert.Equal({"2", "PARAM_ERROR", "Amount.txt の入力値が不正です....,abc"}, Run("1", "abc").Take(3))
    End Sub

    <Fact>
    Public Sub WrongApiKeyIsRefused()
        Config(PaymentApiServer.Host, "WRONGKEY")
        Assert.Equal({"2", "POS_SIGN_ERROR"}, Run("0").Take(2))
        ' A refused sign-in leaves no key file behind, so a later run would have to sign in again.
        Assert.False(File.Exists(Path.Combine(_Dir, "SecretKey.txt")))
    End Sub

    <Fact>
    Public Sub ServerErrorIsPayError()
        ' The same server under a path it does not serve; the failed reply is reported as
        ' ERR_SERVER, status 2.
        Config(PaymentApiServer.Host & "/none", "APIKEY0001")
        Assert.Equal({"2", "ERR_SERVER"}, Run("0").Take(2))
    End Sub

    <Fact>
    Public Sub NoAnswerIsTimeout()
        '接続は受けるが応答しない相手（21秒で打ち切り）
        Dim silent As New TcpListener(IPAddress.Loopback, 18102)
        ' Started but never accepting. The OS still completes connections into the backlog, so
        ' MineRel connects and then waits for an answer that never comes. Stop in Finally frees
        ' port 18102.
        silent.Start()
        Try
            Config("http://127.0.0.1:18102", "APIKEY0001")
            Assert.Equal({"3", "ERR_TIMEOUT"}, Run("0").Take(2))
        Finally
            silent.Stop()
        End Try
    End Sub

End Class
