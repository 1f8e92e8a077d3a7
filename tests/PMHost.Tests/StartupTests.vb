Imports System.Diagnostics

''' <summary>
''' PMHost の起動: INI のバージョン検査の分岐と、トレイメニュー (バージョン情報, 終了)。
''' 各テストが自分の PMHost を Xvfb の画面で起動する。
''' </summary>
Public Class StartupTests

    ''' <summary>
    ''' Shared by the two failing-start tests. It waits for the error box and checks that the client
    ''' gets no version while the box is open. It then presses OK and expects the process to exit
    ''' within 20 seconds with both the WCF and TCP ports closed.
    ''' </summary>
    Private Shared Sub ErrorBoxCloses(ByVal h As Host)
        Host.Wait(Function() FindWindow("エラー").HasValue, "error box")
        Using c = Host.Client(0)
            Assert.Null(c.GetVersion())
        End Using
        PressOk(FindWindow("エラー").Value)
        Assert.True(h.Exe.WaitForExit(20000))
        Assert.False(Host.PortOpen(Host.WcfPort))
        Assert.False(Host.PortOpen(Host.TcpPort))
    End Sub

    <Fact>
    Public Sub TooOldVersionShowsErrorAndCloses()
        ' The INI text is passed to the Host constructor; VERSION 1.10 takes the error branch.
        Using h As New Host("[KARAOKE]" & vbLf & "VERSION=1.10" & vbLf)
            ErrorBoxCloses(h)
        End Using
    End Sub

    <Fact>
    Public Sub MissingIniShowsErrorAndCloses()
        ' Nothing stands for no INI at all.
        Using h As New Host(Nothing)
            ErrorBoxCloses(h)
        End Using
    End Sub

    ''' <summary>
    ''' トレイアイコン (trayer の左上) をクリックしてメニューの項目を選ぶ。メニューはクリック位置から下に開く。
    ''' </summary>
    Private Shared Sub Menu(ByVal itemCenterY As Integer)
        ' Item offsets are measured from the click on the icon at (12, 12): 85 pixels down for the
        ' version item and 41 for exit.
        Click(12, 12)
        Click(40, 12 + itemCenterY)
    End Sub

    <Fact>
    Public Sub TrayMenuShowsVersionAndExitStopsBothServers()
        ' A panel process gives the tray icon somewhere to appear; it is killed in Finally
        ' whatever the outcome.
        Dim tray As Process = Process.Start(New ProcessStartInfo("trayer", "--edge top --align left --widthtype pixel --width 100 --height 24") With {.UseShellExecute = False})
        Try
            Using h As New RunningHost()
                Threading.Thread.Sleep(1000)
                ' The menu is opened again on each poll until the box shows, so a click made
                ' before the icon is ready only costs one retry.
                Host.Wait(Function()
                              If Not FindWindow("バージョン情報").HasValue Then Menu(85)
                              Return FindWindow("バージョン情報").HasValue
                          End Function, "version box")
                PressOk(FindWindow("バージョン情報").Value)
                Host.Wait(Function() Not FindWindow("バージョン情報").HasValue, "version box closed")
                Host.Wait(Function()
                              ' Exit is clicked on each poll until the process ends. Exit code 0
                              ' and both ports closed show that both servers stopped.
                              If Not h.Exe.HasExited Then Menu(41)
                              Return h.Exe.WaitForExit(3000)
                          End Function, "exit")
                Assert.Equal(0, h.Exe.ExitCode)
                Assert.False(Host.PortOpen(Host.WcfPort))
                Assert.False(Host.PortOpen(Host.TcpPort))
            End Using
        Finally
            tray.Kill()
            tray.WaitForExit()
        End Try
    End Sub
End Class
