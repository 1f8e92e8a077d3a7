Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Threading


''' <summary>
''' PMHost.exe をこのマシン向けの設定(作業フォルダ, INI, WCF ポート, dllmap)で一時フォルダに置いて起動し、
''' バックオフィスの代わり (BackOffice.exe) と一緒に動かす。
''' </summary>
Public Class Host
    Implements IDisposable

    ' WCF ポートはキオスクの設定ファイルのクライアントのエンドポイント (ビルドで 18310 に向けたもの) から
    Public Shared ReadOnly WcfPort As Integer = New PMHost.PMHostServiceClient().Endpoint.Address.Uri.Port
    ''' <summary>
    ''' Fixed, not configurable here. Only one PMHost can listen on it at a time, which is why the
    ''' constructor waits for it to be free.
    ''' </summary>
    Public Const TcpPort As Integer = 49200
    ''' <summary>
    ''' A new folder for each Host. It holds the app copy, the work folder and MAGIC.INI, and
    ''' Dispose deletes all of it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "pmhost-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Work As String = Path.Combine(Root, "work")
    ''' <summary>
    ''' Public and writable so tests can stop and restart the back office through StopBackOffice and
    ''' StartBackOffice.
    ''' </summary>
    Public Exe As Process
    Public BackOffice As Process
    ''' <summary>
    ''' Collects the back office's stdout lines; the lock is needed because OutputDataReceived fires
    ''' on a thread-pool thread.
    ''' </summary>
    Public ReadOnly BackOfficeLog As New Text.StringBuilder

    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' iniText が Nothing なら INI を置かない。
    ''' </summary>
    Public Sub New(ByVal iniText As String)
        ' Copies PMHost.exe, every file whose name starts with "System." and every .so file, which
        ' includes the libwin32shim.so named in the dllmap below.
        Dim app As String = Path.Combine(Root, "app")
        Directory.CreateDirectory(app)
        For Each f In Directory.GetFiles(Bin).Where(Function(x) Path.GetFileName(x) = "PMHost.exe" OrElse Path.GetFileName(x).StartsWith("System.") OrElse x.EndsWith(".so"))
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        Dim ini As String = Path.Combine(Root, "MAGIC.INI")
        ' With iniText Nothing the file is not written, yet the config below still points at this
        ' path, so PMHost starts with its INI missing.
        If iniText IsNot Nothing Then File.WriteAllText(ini, iniText)
        Dim cfg As String = File.ReadAllText(Path.Combine(Bin, "PMHost.exe.config")) _
            .Replace("net.tcp://localhost:8733/", "net.tcp://127.0.0.1:" & WcfPort & "/") _
            .Replace("C:\Magic\SUPERSTAR\KARAOKE\PDA\", Work & "/").Replace("C:\Magic\MAGIC.INI", ini) _
            .Replace("</configuration>", "<dllmap dll=""kernel32.dll"" target=""libwin32shim.so"" /><dllmap dll=""user32.dll"" target=""libwin32shim.so"" /></configuration>")
        File.WriteAllText(Path.Combine(app, "PMHost.exe.config"), cfg)
        ' The back office is started and confirmed ready before PMHost. The port wait that follows
        ' allows up to 600 seconds while another test's PMHost still holds port 49200.
        StartBackOffice()
        ' TCP サーバーのポート 49200 は固定: ほかの PMHost (別のテスト) が使っている間は待つ
        Wait(Function() Not PortOpen(TcpPort), "port " & TcpPort & " free", 600)
        Exe = Mono(Path.Combine(app, "PMHost.exe"), "", app)
        ' The constructor returns only once the WCF port accepts connections, within the default
        ' 30 seconds.
        WaitPort(WcfPort, True)
    End Sub

    Public Sub StartBackOffice()
        ' Cleared first so the ready check and any later checks of the log see only this run's
        ' output.
        BackOfficeLog.Clear()
        BackOffice = Mono(Path.Combine(Bin, "BackOffice.exe"), """" & Work & """", Bin)
        ' The handler is attached before BeginOutputReadLine, so no early line, including
        ' "BackOffice ready", can be missed.
        AddHandler BackOffice.OutputDataReceived, Sub(s, e)
                                                      SyncLock BackOfficeLog
                                                          BackOfficeLog.AppendLine(e.Data)
                                                      End SyncLock
                                                  End Sub
        BackOffice.BeginOutputReadLine()
        Wait(Function() BackOfficeLog.ToString().Contains("BackOffice ready"), "BackOffice start")
    End Sub

    Public Sub StopBackOffice()
        BackOffice.Kill()
        BackOffice.WaitForExit()
    End Sub

    ''' <summary>
    ''' Every child runs under mono with the exe path quoted. MONO_IOMAP=all matters because the
    ''' rewritten config mixes Windows-style names with Unix paths.
    ''' </summary>
    Private Shared Function Mono(ByVal exe As String, ByVal args As String, ByVal dir As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .WorkingDirectory = dir, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Something is listening only if a connect succeeds. A SocketException, such as a refused
    ''' connection, means nothing is listening; any other exception is not caught.
    ''' </summary>
    Public Shared Function PortOpen(ByVal port As Integer) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Shared Sub WaitPort(ByVal port As Integer, ByVal open As Boolean)
        Wait(Function() PortOpen(port) = open, "port " & port & If(open, " open", " closed"))
    End Sub

    ''' <summary>
    ''' Polls every 100 ms. The condition is checked before the clock, so a condition already true
    ''' returns at once. When the time runs out, a TimeoutException carrying what is thrown.
    ''' </summary>
    Public Shared Sub Wait(ByVal cond As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 30)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until cond()
            If DateTime.Now > limit Then Throw New TimeoutException(what)
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' キオスクと同じクライアント (設定ファイルのエンドポイント) で端末 id のセッションを開く。
    ''' </summary>
    Public Shared Function Client(ByVal id As Integer) As PMHost.PMHostServiceClient
        ' Uses the endpoint from the test's own config file, the same address WcfPort was read
        ' from.
        Dim c As New PMHost.PMHostServiceClient()
        ' An id of 0 or less gives a client that has not requested a session.
        If id > 0 Then c.RequestSession(New PMHost.TerminalInfo With {.TerminalID = id})
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each process still running is killed and awaited, and errors are swallowed so a failure
        ' on one still lets the other stop and the folder be deleted.
        For Each p In {Exe, BackOffice}
            Try
                If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
                p?.WaitForExit()
            Catch ex As Exception
            End Try
        Next
        Try
            Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

''' <summary>
''' 正常な INI で起動した PMHost を、ジョブのテスト全部で共有する。
''' </summary>
Public Class RunningHost
    Inherits Host
    Public Sub New()
        ' A two-line INI with LF line ends whose [KARAOKE] section sets VERSION=1.950.
        MyBase.New("[KARAOKE]" & vbLf & "VERSION=1.950" & vbLf)
    End Sub
End Class

''' <summary>
''' xUnit builds one RunningHost for all classes marked with Collection("PMHost") and runs them one
''' at a time, since they share port 49200.
''' </summary>
<CollectionDefinition("PMHost")>
Public Class PMHostCollection
    Implements ICollectionFixture(Of RunningHost)
End Class

''' <summary>
''' Xvfb の画面を xdotool で操作する (トレイは trayer)。
''' </summary>
Public Module Screen
    Public Function Run(ByVal exe As String, ByVal args As String) As String
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            ' Stdout is read to the end before WaitForExit, so the child cannot block on a full
            ' output pipe while this waits.
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out.Trim()
        End Using
    End Function

    ''' <summary>
    ''' 題名が title の見えているウィンドウの位置と大きさ。なければ Nothing。
    ''' </summary>
    Public Function FindWindow(ByVal title As String) As Drawing.Rectangle?
        ' Lists every visible window and compares each full name exactly with title; the first
        ' match wins.
        For Each w In Run("xdotool", "search --onlyvisible --name .*").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If Run("xdotool", "getwindowname " & w) <> title Then Continue For
            ' The --shell output is KEY=VALUE lines. Example: X=100, Y=50, WIDTH=300, HEIGHT=200
            ' gives Rectangle(100, 50, 300, 200). Lines without exactly one "=" are dropped.
            Dim g As Dictionary(Of String, Integer) = Run("xdotool", "getwindowgeometry --shell " & w).Split(ControlChars.Lf).Select(Function(l) l.Split("="c)).Where(Function(kv) kv.Length = 2).ToDictionary(Function(kv) kv(0), Function(kv) CInt(kv(1)))
            Return New Drawing.Rectangle(g("X"), g("Y"), g("WIDTH"), g("HEIGHT"))
        Next
        Return Nothing
    End Function

    Public Sub Click(ByVal x As Integer, ByVal y As Integer)
        Run("xdotool", String.Format("mousemove {0} {1}", x, y))
        ' The pauses leave time for the pointer move and then the click to take effect before the
        ' next command.
        Thread.Sleep(300)
        Run("xdotool", "click 1")
        Thread.Sleep(700)
    End Sub

    ''' <summary>
    ''' メッセージボックスの上にポインタを置いて Enter (既定ボタン OK)。
    ''' </summary>
    Public Sub PressOk(ByVal box As Drawing.Rectangle)
        ' Aims at the box's centre with integer division. Example: a box at (100, 50) sized
        ' 300×200 gives (250, 150).
        Run("xdotool", String.Format("mousemove {0} {1}", box.X + box.Width \ 2, box.Y + box.Height \ 2))
        Thread.Sleep(300)
        Run("xdotool", "key Return")
    End Sub
End Module
