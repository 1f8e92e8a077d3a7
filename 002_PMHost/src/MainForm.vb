' Runs the application as a hidden tray program. Main lets only one instance through a named
' mutex, then runs the form. The form's Load starts the Server, opens the WCF host for
' PMHostService and checks the installed system version. A failed version check closes the form,
' and closing stops the server and the host. Exceptions that reach the global handlers are logged,
' and the executable then restarts itself. The version found is kept in shared state for
' GetVersion.
Imports System.ServiceModel
Imports System.Threading
Imports System.IO


Public Class MainForm

    ''' <summary>
    ''' バージョン文字列
    ''' </summary>
    Private Const VERSION As Double = 1.2

    ''' <summary>
    ''' PMHOSTの必要要件 必要なバージョン以上が必須
    ''' </summary>
    Private RequireMagicVersion() As String = New String() {"PACKAGE|KARAOKE|1.909", "PACKAGE|SPARESORT|2.023", _
                                                            "PACKAGE|HOTEL|2.00", _
                                                            "TONIN|KARAOKE|2.132"}

    ''' <summary>
    ''' Kept shared so Main can release it after the message loop ends; the name PMHOST means a
    ''' second launch cannot acquire it while this one holds it.
    ''' </summary>
    Private Shared _Mutex As Mutex
    Private Shared _VersionInfo As VersionInfo

    <STAThread()> _
    Shared Sub Main()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException

        '二重起動防止用
        _Mutex = New Mutex(False, "PMHOST")
        Dim HasHandle As Boolean
        Try
            ' Waits up to one second for a running instance to let go; if it is still held, this
            ' process ends without showing anything.
            HasHandle = _Mutex.WaitOne(1000, False)
        Catch ex As AbandonedMutexException
            ' An abandoned mutex means the previous owner ended without releasing it; ownership
            ' still passes to this thread, so it counts as acquired.
            HasHandle = True
        End Try

        If HasHandle Then
            ' The configured work path is applied only when that directory exists; otherwise
            ' Config keeps its own value.
            If Directory.Exists(My.Settings.WorkPath) Then
                Config.WorkPath = My.Settings.WorkPath
            End If
            '起動
            Application.Run(New MainForm())
            _Mutex.ReleaseMutex()
        End If
    End Sub

    Private _Server As New Server
    Private _ServiceHost As ServiceHost

    Private Sub MainForm_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        _Server.Stop()
        _ServiceHost.Close()
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        _Server.Start()
        _ServiceHost = New ServiceHost(GetType(PMHostService))
        _ServiceHost.Open()
        ' Forces RoomManager's shared constructor to run now, at startup, rather than on its first
        ' use.
        System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(Type.GetType("PMHost.RoomManager").TypeHandle)
        NotifyIcon.Visible = True
        ' Runs last, after the server and host are up; a failed check closes the form, and
        ' FormClosed then stops them.
        SetVersion()
    End Sub

    Private Sub MainForm_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Whenever the form becomes visible it hides again, so the program is reached only through
        ' the tray icon.
        If Me.Visible Then Me.Hide()
    End Sub

    Private Declare Function GetCursorPos Lib "user32.dll" (ByRef lpPoint As Point) As Integer

    Private Sub NotifyIcon_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon.MouseClick
        Dim pnt As Point
        ' GetCursorPos fills pnt with screen coordinates, where TrayMenu is then shown.
        GetCursorPos(pnt)
        TrayMenu.Show(pnt)
    End Sub

    Private Sub ExitMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitMenu.Click
        CloseApp()
    End Sub

    Private Sub CancelMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelMenu.Click

    End Sub

    ''' <summary>
    ''' キャッチされなかった例外をログに記録して再起動します.
    ''' </summary>
    Private Shared Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            Dim ex As Exception = DirectCast(e.ExceptionObject, Exception)
            Logger.Write("CurrentDomain_UnhandledException:" + ex.ToString())
        Finally
            ' Placed in Finally so the restart happens even if the cast or the logging throws; the
            ' new instance waits up to one second on the mutex while this one exits.
            System.Diagnostics.Process.Start(Application.ExecutablePath)
            Environment.[Exit](-1)
        End Try
    End Sub

#Region "バージョン関連"

    ''' <summary>
    ''' バージョン番号設定
    ''' </summary>
    Private Sub SetVersion()
        Dim MagicIni As String = My.Settings.MagicIniPath
        If Not File.Exists(MagicIni) Then
            MagicIniNotFound()
            Exit Sub
        End If
        Dim magicver As Double = -1
        Dim systype As String
        ' A non-blank FixedSystemType setting replaces the default PACKAGE and decides which
        ' RequireMagicVersion entries apply.
        If Not My.Settings.FixedSystemType.Trim = "" Then
            '設定による上書き
            systype = My.Settings.FixedSystemType.Trim
        Else
            systype = "PACKAGE"
        End If
        Dim iniVersion As String = ""
        ' Entries are tried in order, and the first whose INI VERSION reads and parses decides the
        ' result. With systype PACKAGE and a KARAOKE VERSION of 1.950, the check 1.950 >= 1.909
        ' passes and VersionInfo records KARAOKE. A value of 1.800 reports 1.909 as required and
        ' stops without trying SPARESORT.
        For Each req As String In RequireMagicVersion
            Dim fields() As String = req.Split("|"c)
            If systype = fields(0) Then
                Dim reqtype As String = fields(1)
                Dim reqversion As Double = CDbl(fields(2))
                iniVersion = Util.GetINIValue(reqtype, "VERSION", MagicIni)
                ' A "Failure" or non-numeric value skips this entry so the next one can be tried.
                If iniVersion <> "Failure" AndAlso Double.TryParse(iniVersion, magicver) Then
                    If magicver >= reqversion Then
                        _VersionInfo = New VersionInfo With {.PMHostVersion = VERSION, .MagicVersion = magicver, .SystemType = reqtype}
                        Exit Sub
                    Else
                        VersionUnmatch(reqtype, reqversion.ToString)
                        Exit Sub
                    End If
                End If
            End If
        Next
        ' Reached when no matching entry gave a usable version.
        MagicIniNotFound()
    End Sub

    ''' <summary>
    ''' Returns Nothing until SetVersion has succeeded.
    ''' </summary>
    Public Shared Function GetVersion() As VersionInfo
        Return _VersionInfo
    End Function

    Private Sub VersionUnmatch(ByVal systemtype As String, ByVal seeking As String)
        Dim systemName As String = ""
        ' System types not listed here leave the name blank in the message.
        Select Case systemtype
            Case "KARAOKE"
                systemName = "カラオケ"
            Case "SPARESORT"
                systemName = "温浴"
            Case "HOTEL"
                systemName = "ホテル"
        End Select
        MessageBox.Show("バージョンが一致しない為起動できません。" & vbCrLf & _
                        systemName & "システムのバージョン" & seeking & "以上を導入してください。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        CloseApp()
    End Sub

    Private Sub MagicIniNotFound()
        MessageBox.Show("バージョン情報の取得に失敗した為起動できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        CloseApp()
    End Sub

#End Region

    Private Sub CloseApp()
        ' The tray icon is hidden first so it does not linger; Close then raises FormClosed, which
        ' stops the server and the host.
        NotifyIcon.Visible = False
        Me.Close()
    End Sub

    Private Sub VersionInfoMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VersionInfoMenu.Click
        ' The Double is shown with one decimal place, for example 1.2 as "1.2".
        MessageBox.Show("バージョン" & VERSION.ToString("F1"), "バージョン情報", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Shared Sub AppDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            Dim ex As Exception = DirectCast(e.ExceptionObject, Exception)
            Logger.Write("例外が発生しました、再起動します UnhandledException:" + ex.ToString())
        Finally
            System.Diagnostics.Process.Start(Application.ExecutablePath)
            Environment.[Exit](-1)
        End Try
    End Sub

    Private Shared Sub Application_ThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        Logger.Write("例外が発生しました、再起動します ThreadException:" + e.Exception.ToString())
        ' Logs the UI-thread exception, then starts a new copy of the executable and ends this one
        ' with -1, just as the AppDomain handlers do.
        System.Diagnostics.Process.Start(Application.ExecutablePath)
        Environment.[Exit](-1)
    End Sub
End Class
