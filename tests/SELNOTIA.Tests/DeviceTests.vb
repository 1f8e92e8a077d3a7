' 機器まわり: LAN の外付け表示機と、設定による機器の選択
' (レシートの書式は Util を通り、Util は WPF の My.Application を読むので Mono では動かない。
'  CAT の選択も、CatDevice が WPF の型を返すメソッドを持つので Mono では型を読めない)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports Xunit
Imports SELNOTIA

''' <summary>
''' Shares an xUnit collection with KioskJobTests so that the tests changing settings and
''' DeviceManager's cached devices run one at a time, never in parallel.
''' </summary>
<Collection("SELNOTIA settings")>
Public Class DeviceTests

    ' 外付け表示機 (LAN): 部屋番号、完了 (0000 と部屋番号を交互)、消灯をコマンドで送る
    <Fact>
    Public Sub TcpStatusDisplayShowsThePayment()
        ' ReuseAddress lets a rerun bind the fixed port again while the previous connection's
        ' socket lingers.
        Dim listener As New TcpListener(IPAddress.Loopback, 18550)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        ' The setting is written before InitLibrary, which opens the connection to this address
        ' and port.
        SetSetting("StatusDisplayParams", "PORT=18550,ADDR=127.0.0.1")
        Dim disp As New TcpStatusDisplay()
        Try
            disp.InitLibrary()
            Using client = listener.AcceptTcpClient()
                client.ReceiveTimeout = 8000
                Dim rd = New StreamReader(client.GetStream(), Encoding.ASCII)
                ' Reads one command. "D" is followed by four characters of text, with the room
                ' number right-aligned, so "12" becomes "  12". Any other letter, such as "C",
                ' stands alone.
                Dim cmd = Function() As String
                              Dim c = ChrW(rd.Read())
                              Return If(c = "D"c, "D" & New String({ChrW(rd.Read()), ChrW(rd.Read()), ChrW(rd.Read()), ChrW(rd.Read())}), CStr(c))
                          End Function
                ' The first thing sent after connecting is a "C".
                Assert.Equal("C", cmd())
                disp.ShowPaymentStart("12")
                Assert.Equal("D  12", cmd())
                ' Completion alternates D0000 and the room number, starting with D0000.
                disp.ShowPaymentCompleted("12")
                Assert.Equal("D0000", cmd())
                Assert.Equal("D  12", cmd())
                disp.Clear()
                ' The alternation keeps running until Clear, so any number of further D0000 and
                ' room frames may come before the C; all of them are drained and checked.
                Dim rest As New List(Of String)
                Do
                    rest.Add(cmd())
                Loop Until rest.Last() = "C"
                Assert.All(rest.Take(rest.Count - 1), Sub(c) Assert.Contains(c, {"D0000", "D  12"}))
                ' TerminateLibrary sends one more C. It is called again in Finally so that the
                ' display is shut down even when an assertion fails.
                disp.TerminateLibrary()
                Assert.Equal("C", cmd())
            End Using
        Finally
            disp.TerminateLibrary()
            listener.Stop()
        End Try
    End Sub

    ' 初期化 (InitMachine) はつなぎ直し、"D----" を1秒出してから消す
    <Fact>
    Public Sub TcpStatusDisplayInitReconnects()
        Dim listener As New TcpListener(IPAddress.Loopback, 18551)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        SetSetting("StatusDisplayParams", "PORT=18551,ADDR=127.0.0.1")
        Dim disp As New TcpStatusDisplay()
        Try
            disp.InitLibrary()
            Using first = listener.AcceptTcpClient()
                ' InitMachine drops the first connection and opens a second one, whose first six
                ' bytes must be D---- followed by C.
                disp.InitMachine()
                Using second = listener.AcceptTcpClient()
                    second.ReceiveTimeout = 5000
                    ' Six bytes are read in a loop because a stream read may return fewer.
                    Dim buf(5) As Byte
                    Dim n = 0
                    Do While n < 6
                        n += second.GetStream().Read(buf, n, 6 - n)
                    Loop
                    Assert.Equal("D----C", Encoding.ASCII.GetString(buf))
                End Using
            End Using
        Finally
            disp.TerminateLibrary()
            listener.Stop()
        End Try
    End Sub

    ' 設定値ごとに DeviceManager が作る機器クラス
    <Fact>
    Public Sub EachDeviceSettingGivesItsClass()
        ' Each tuple holds a setting name, a setting value, and the class DeviceManager must
        ' return for that value.
        Dim cases = {
            ("StatusDisplay", "COM", GetType(SerialStatusDisplay)), ("StatusDisplay", "LAN", GetType(TcpStatusDisplay)), ("StatusDisplay", "None", GetType(StatusDisplay)),
            ("ICReader", "WINSCARD", GetType(WscICReader)), ("ICReader", "Toppan", GetType(ToppanNfcReader)), ("ICReader", "None", GetType(ICReader)),
            ("ReceiptPrinter", "Fujitsu", GetType(FujitsuPrinter)), ("ReceiptPrinter", "None", GetType(NullPrinter)),
            ("MoneyUnit", "None", GetType(NullMoneyUnit))}
        Dim getters As New Dictionary(Of String, Func(Of Object)) From {
            {"StatusDisplay", Function() DeviceManager.GetStatusDisplay()},
            {"ICReader", Function() DeviceManager.GetICReader()},
            {"ReceiptPrinter", Function() DeviceManager.GetPrinter()},
            {"MoneyUnit", Function() DeviceManager.GetMoneyUnit()}}
        ' These are the private static fields where DeviceManager keeps each device once it is
        ' made. Clearing one makes the next getter build a device from the current setting.
        Dim fields As New Dictionary(Of String, String) From {
            {"StatusDisplay", "_Disp"}, {"ICReader", "_ICReader"}, {"ReceiptPrinter", "_Printer"}, {"MoneyUnit", "_MoneyUnit"}}
        For Each c In cases
            ForgetDevice(fields(c.Item1))
            SetSetting(c.Item1, c.Item2)
            ' The exact type is compared, so a subclass would not pass.
            Assert.Equal(c.Item3, getters(c.Item1).Invoke().GetType())
        Next
    End Sub

    ' NEC のプリンタは QR の長さを2バイト (上位、下位) で送る。送ったデータはトレースに16進で残る
    <Fact>
    Public Sub NecPrinterSendsTheQrLengthAsBytes()
        ' The current value is kept so that Finally can put it back for later tests.
        Dim before = Settings("ReceiptPrinter")
        ForgetDevice("_Printer")
        SetSetting("ReceiptPrinter", "NEC")
        Logger.CheckLogDir()
        Try
            DeviceManager.GetPrinter().PrintText("{QR:ABC}")
            ' The trace file is named by day of month and read as code page 932. The last "Print
            ' data=" line is the one written by this print.
            Dim trace = File.ReadAllLines(Path.Combine(".\log\", "TRACE_" & Date.Now.ToString("dd") & ".log"), Encoding.GetEncoding(932)).Last(Function(l) l.Contains("Print data="))
            ' The QR text ABC (bytes 41 42 43) is preceded by its length 3 as two bytes, the high
            ' byte 00 and then the low byte 03.
            Assert.Contains("1b7104020000" & "0003" & "414243", trace)
        Finally
            SetSetting("ReceiptPrinter", before)
            ForgetDevice("_Printer")
        End Try
    End Sub

    ' 釣銭機 (Glory) は機械がないので有効にできない: 起動時の初期化 (InitMachine) は初期化失敗 (InitFailure) と 107 のエラーを上げる
    <Fact>
    Public Sub GloryMoneyUnitReportsNoDeviceAtStart()
        ForgetDevice("_MoneyUnit")
        SetSetting("MoneyUnit", "Glory")
        Dim mu = DeviceManager.GetMoneyUnit()
        Dim codes As New List(Of String)
        Dim completed = False
        ' The handlers record each error code raised and whether initialisation completed.
        AddHandler mu.OnError, Sub(s, e) codes.Add(e.Code)
        AddHandler mu.InitializeCompleted, Sub(s, e) completed = True
        Try
            Assert.IsType(Of GloryMoneyUnit)(mu)
            ' GetControl, InitLibrary and InitMachine are called in the start-up order.
            mu.GetControl()
            mu.InitLibrary()
            mu.InitMachine()
            Assert.True(mu.InitFailure)
            Assert.False(completed)
            ' Exactly one error is expected: "107" turned into a money unit code, which by the
            ' rule in ErrorCodesMapToTheirFamily is "10107".
            Assert.Equal({ErrorCodeManager.GetMoneyUnitCode("107")}, codes)
        Finally
            ' Finally shuts the library and clears the cached device so that later tests build a
            ' fresh one.
            mu.TerminateLibrary()
            ForgetDevice("_MoneyUnit")
        End Try
    End Sub

End Class
