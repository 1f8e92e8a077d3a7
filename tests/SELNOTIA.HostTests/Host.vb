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
        For Each f In Directory.GetFiles(Bin).Where(Function(x) Path.GetFileName(x) = "PMHost.exe" OrElse Path.GetFileName(x).StartsWith("System.") OrElse x.EndsWith(".so"))
            File.Copy(f, Path.Combine(app, Path.GetFileName(f)))
        Next
        Dim ini As String = Path.Combine(Root, "MAGIC.INI")
        File.WriteAllText(ini, "[KARAOKE]" & vbLf & "VERSION=1.950" & vbLf)
        File.WriteAllText(Path.Combine(app, "PMHost.exe.config"), File.ReadAllText(Path.Combine(Bin, "PMHost.exe.config")) _
            .Replace("net.tcp://localhost:8733/", "net.tcp://127.0.0.1:" & WcfPort & "/") _
            .Replace("C:\Magic\SUPERSTAR\KARAOKE\PDA\", Work & "/").Replace("C:\Magic\MAGIC.INI", ini) _
            .Replace("</configuration>", "<dllmap dll=""kernel32.dll"" target=""libwin32shim.so"" /><dllmap dll=""user32.dll"" target=""libwin32shim.so"" /></configuration>"))
        Try
            Dim bo = Start(Path.Combine(Bin, "BackOffice.exe"), """" & Work & """", Bin)
            AddHandler bo.OutputDataReceived, Sub(s, e)
                                                  SyncLock BackOfficeLog
                                                      BackOfficeLog.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
            bo.BeginOutputReadLine()
            Wait(Function() BackOfficeLog.ToString().Contains("BackOffice ready"), "BackOffice start")
            ' PMHost の TCP サーバーは固定ポート 49200: ほかの PMHost (PMHost.Tests) が使っている間は待ち、
            ' 取り合いに負けて立ち上がらなければ止めてやり直す
            For attempt As Integer = 1 To 5
                Wait(Function() Not PortOpen(49200), "port 49200 free", 300)
                Start(Path.Combine(app, "PMHost.exe"), "", app)
                Try
                    Wait(Function() PortOpen(WcfPort), "PMHost start")
                    Exit For
                Catch ex As TimeoutException When attempt < 5
                    StopAll(app, False)
                End Try
            Next
        Catch
            Dispose()
            Throw
        End Try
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

    ''' <summary>
    ''' PMHost は落ちると自分を起動し直すので、コマンド行に dir を含むプロセスが消えるまで止める。
    ''' all が False ならバックオフィス (最初に起動したもの) は残す。
    ''' </summary>
    Private Sub StopAll(ByVal dir As String, ByVal all As Boolean)
        For i As Integer = 1 To 50
            Dim left = Directory.GetDirectories("/proc").Select(Function(d) Path.GetFileName(d)).Where(Function(n) n.All(AddressOf Char.IsDigit) AndAlso CmdLine(n).Contains(dir)).ToList()
            If left.Count = 0 Then Exit For
            For Each pid In left
                Try
                    Process.GetProcessById(CInt(pid)).Kill()
                Catch ex As Exception
                End Try
            Next
            Thread.Sleep(200)
        Next
        If all Then
            For Each p In Procs
                Try
                    If Not p.HasExited Then p.Kill()
                    p.WaitForExit()
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Private Shared Function CmdLine(ByVal pid As String) As String
        Try
            Return File.ReadAllText("/proc/" & pid & "/cmdline")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll(Root, True)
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
