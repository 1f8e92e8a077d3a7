Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' PMHost.exe を README の手順どおり一時フォルダに置き (作業フォルダ, INI, dllmap, WCF は 127.0.0.1:18510)、
''' バックオフィスの代わり (BackOffice.exe) と一緒に起動する。キオスクはテストのプロセスの中で、
''' SELNOTIA の設定ファイル (アドレスだけこの PMHost) のエンドポイントでつなぐ。
''' </summary>
Public Class PMHostRun
    Implements IDisposable

    Public Const WcfPort As Integer = 18510
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "selnotia-host-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Work As String = Path.Combine(Root, "work")
    Public ReadOnly BackOfficeLog As New Text.StringBuilder
    Private ReadOnly Procs As New List(Of Process)
    Public Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New()
        Dim app As String = Path.Combine(Root, "app")
        Directory.CreateDirectory(app)
        For Each f In Directory.GetFiles(Bin).Where(Function(x) Path.GetFileName(x) = "PMHost.exe" OrElse x.EndsWith(".so"))
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        Dim ini As String = Path.Combine(Root, "MAGIC.INI")
        File.WriteAllText(ini, "[KARAOKE]" & vbLf & "VERSION=1.950" & vbLf)
        File.WriteAllText(Path.Combine(app, "PMHost.exe.config"), File.ReadAllText(Path.Combine(Bin, "PMHost.exe.config")) _
            .Replace("net.tcp://localhost:8733/", "net.tcp://127.0.0.1:" & WcfPort & "/") _
            .Replace("C:\Magic\SUPERSTAR\KARAOKE\PDA\", Work & "/").Replace("C:\Magic\MAGIC.INI", ini) _
            .Replace("</configuration>", "<dllmap dll=""kernel32.dll"" target=""libwin32shim.so"" /><dllmap dll=""user32.dll"" target=""libwin32shim.so"" /></configuration>"))
        Dim bo = Start(Path.Combine(Bin, "BackOffice.exe"), """" & Work & """", Bin)
        AddHandler bo.OutputDataReceived, Sub(s, e)
                                              SyncLock BackOfficeLog
                                                  BackOfficeLog.AppendLine(e.Data)
                                              End SyncLock
                                          End Sub
        bo.BeginOutputReadLine()
        Wait(Function() BackOfficeLog.ToString().Contains("BackOffice ready"), "BackOffice start")
        ' PMHost の TCP サーバーは固定ポート 49200: ほかの PMHost が使っている間は待つ
        Wait(Function() Not PortOpen(49200), "port 49200 free", 300)
        Start(Path.Combine(app, "PMHost.exe"), "", app)
        Wait(Function() PortOpen(WcfPort), "PMHost start")
    End Sub

    Public Function Start(ByVal exe As String, ByVal args As String, ByVal dir As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .WorkingDirectory = dir, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p = Process.Start(psi)
        Procs.Add(p)
        Return p
    End Function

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

    Public Shared Sub Wait(ByVal cond As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 30)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until cond()
            If DateTime.Now > limit Then Throw New TimeoutException(what)
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Procs
            Try
                If Not p.HasExited Then p.Kill()
                p.WaitForExit()
            Catch ex As Exception
            End Try
        Next
        Try
            Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

<CollectionDefinition("PMHost")>
Public Class PMHostCollection
    Implements ICollectionFixture(Of PMHostRun)
End Class
