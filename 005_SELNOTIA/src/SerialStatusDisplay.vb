Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Threading
''' <summary>
''' シリアルポート(COM)に対応した外付け表示機を制御するクラス。
''' 送るコマンドは TcpStatusDisplay と同じ ("D"+4文字, "C", "LD")。
''' </summary>
Public Class SerialStatusDisplay
    Inherits StatusDisplay

    Private Const LOGNAME As String = "LEDS"
    ''' <summary>
    ''' 交互表示の切替間隔と、Clear から消灯までの時間 (ms)。TcpStatusDisplay と同じ値。
    ''' </summary>
    Private Const ALTINTERVAL As Integer = 700
    Private Const CLEARDELAY As Integer = 5000

    Private _PortName As String
    Private _BaudRate As Integer = 9600

    Private _Conn As SerialPort

    ''' <summary>
    ''' Set by InitMachine and taken by the worker's zero-wait check, so each call leads to one
    ''' close, reopen and test display. Because it is an AutoResetEvent, several calls made before
    ''' the worker looks count as one.
    ''' </summary>
    Private _Init As AutoResetEvent
    ''' <summary>
    ''' Set by TerminateLibrary. The worker's 10 ms wait on this event also sets the pace of every
    ''' loop pass. InitMachine and TerminateLibrary need InitLibrary to have run first, because both
    ''' events are created there.
    ''' </summary>
    Private _Exit As ManualResetEvent
    Private _Worker As Thread

    Private _InitDone As Boolean
    ''' <summary>
    ''' Written by the Show methods on the caller's thread and read by the worker. _LastText holds
    ''' what was last sent, so setting it to Nothing makes a non-empty current text go out again.
    ''' </summary>
    Private _Text As String
    Private _LastText As String

    Private _AltText As String
    Private _AltTime As DateTime
    Private _AltFlag As Boolean

    ''' <summary>
    ''' Milliseconds left before the display is blanked. It drops by 10 on each worker pass, so
    ''' CLEARDELAY 5000 means 500 passes, which takes longer when writes slow the loop. Every Show
    ''' call sets it to 0, which cancels a pending clear.
    ''' </summary>
    Private _ClearTimer As Integer
    Private _Error As Boolean

    ''' <summary>
    ''' 一度だけ実行する。パラメータは "PORT=COM1,BAUD=9600" の形式 (キーは大文字小文字を区別しない)。
    ''' PORT が数字だけのときは "COM" を付ける。
    ''' </summary>
    Public Overrides Sub InitLibrary()
        If _InitDone Then
            Return
        End If

        If My.Settings.StatusDisplayParams <> "" Then
            ' Example: "PORT=3, baud=19200" gives COM3 at 19200. A PORT or BAUD piece without "=",
            ' or with a bad number, throws and is logged. The other pieces are still read, and
            ' BAUD keeps 9600.
            Dim pp() As String = My.Settings.StatusDisplayParams.Split(",")

            For Each p As String In pp
                Try
                    Dim pi() As String = p.Split("=")
                    Select Case pi(0).Trim.ToLower
                        Case "port"
                            _PortName = pi(1).Trim
                            If IsNumeric(_PortName) Then _PortName = "COM" & _PortName
                        Case "baud"
                            _BaudRate = Integer.Parse(pi(1))
                    End Select
                Catch ex As Exception
                    Logger.Write(LOGNAME, ex.ToString)
                End Try
            Next
        End If

        _Init = New AutoResetEvent(False)
        _Exit = New ManualResetEvent(False)

        ' The thread is created even when there is no port, so InitMachine and TerminateLibrary
        ' still find their events. Without a port, nothing is ever written.
        _Worker = New Thread(AddressOf ThreadProc)
        _Worker.IsBackground = True
        ' ポート名がなければスレッドは起動せず、Show系はフィールドを設定するだけ
        If _PortName <> "" Then
            _Worker.Start()
        End If

        _InitDone = True
    End Sub

    Public Overrides Sub TerminateLibrary()
        ' Only signals and does not wait. The final "C" and the close happen later on the worker,
        ' and as a background thread it can be cut off if the process ends first.
        _Exit.Set()
    End Sub

    Public Overrides Sub InitMachine()
        _Init.Set()
    End Sub

    Public Overrides Sub ShowPaymentStart(room As String)
        Dim rn As Integer
        If Integer.TryParse(room, rn) Then
            ' Right-aligned to four characters: "12" is shown as "  12", and "12345" is cut to
            ' "1234". A non-numeric room changes nothing, not even a pending clear.
            _Text = rn.ToString.PadLeft(4).Substring(0, 4)
            _AltText = Nothing
            _ClearTimer = 0
        End If
    End Sub

    Public Overrides Sub ShowPaymentCompleted(room As String)
        Dim rn As Integer
        If Integer.TryParse(room, rn) Then
            ' The worker resets _AltTime when it sends the new "0000". The room number then takes
            ' turns with it, and the first swap comes 700 ms after "0000".
            _AltText = rn.ToString.PadLeft(4).Substring(0, 4)
            _AltTime = Date.Now
        End If
        _Text = "0000"
        _ClearTimer = 0
    End Sub

    Public Overrides Sub ShowPaymentAbort(room As String)
        _Text = "----"
        _AltText = Nothing
        _ClearTimer = 0
    End Sub

    Public Overrides Sub ShowPaymentError()
        _Text = "9999"
        _AltText = Nothing
        _ClearTimer = 0
    End Sub

    Public Overrides Sub Clear()
        _AltText = Nothing
        _ClearTimer = CLEARDELAY
    End Sub

    Private Sub OpenPort()
        _Conn = New SerialPort(_PortName, _BaudRate, Parity.None, 8, StopBits.One)
        _Conn.Encoding = System.Text.Encoding.ASCII
        _Conn.Open()
    End Sub

    Private Sub ThreadProc()
        Dim lastpoll As DateTime = Date.Now

        Do While Not _Exit.WaitOne(10, False)
            Try
                If _Init.WaitOne(0, False) Then
                    If _Conn IsNot Nothing Then _Conn.Close()
                    OpenPort()

                    _Error = False
                    _LastText = Nothing

                    _Conn.Write("D----")
                    Threading.Thread.Sleep(1000)
                    _Conn.Write("C")

                    lastpoll = Date.Now

                ElseIf _Conn Is Nothing OrElse Not _Conn.IsOpen Then
                    OpenPort()

                    _Conn.Write("C")

                    _Error = False
                    _LastText = Nothing

                    lastpoll = Date.Now

                End If

                ' 5分間何も送らなければ "LD" を送り、応答は読み捨てる
                If lastpoll.AddMinutes(5) < Date.Now Then
                    lastpoll = Date.Now
                    _Conn.Write("LD")
                    If _Conn.BytesToRead > 0 Then
                        _Conn.ReadExisting()
                    End If
                End If

                If _ClearTimer > 0 Then
                    _ClearTimer -= 10
                    If _ClearTimer <= 0 Then
                        ' VB compares Nothing and "" as equal. A timestamp is stored so the
                        ' now-empty _Text is sure to differ from it, and a "C" is then sent.
                        _LastText = Date.Now.ToString
                        _Text = ""
                        _AltText = Nothing
                    End If
                End If

                If _Conn IsNot Nothing AndAlso _Conn.IsOpen Then
                    Dim curr As String = Nothing

                    If _Text <> _LastText Then
                        _LastText = _Text
                        curr = _Text
                        _AltTime = Date.Now
                    End If

                    If _AltText IsNot Nothing Then
                        ' _AltTime moves forward in fixed 700 ms steps rather than jumping to Now,
                        ' which keeps an even rhythm. After a stall it toggles once per pass until
                        ' it catches up. Since _AltFlag is not reset on new text, either text may
                        ' appear first.
                        If Date.Now.Subtract(_AltTime).TotalMilliseconds >= ALTINTERVAL Then
                            _AltTime = _AltTime.AddMilliseconds(ALTINTERVAL)
                            _AltFlag = Not _AltFlag
                            If _AltFlag Then
                                curr = _AltText
                            Else
                                curr = _Text
                            End If
                        End If
                    End If

                    If curr IsNot Nothing Then
                        lastpoll = Date.Now
                        If curr = "" Then
                            _Conn.Write("C")
                        Else
                            _Conn.Write("D" + curr)
                        End If
                        If _Conn.BytesToRead > 0 Then
                            _Conn.ReadExisting()
                        End If
                    End If

                End If

            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidOperationException
                ' 接続後最初のエラーだけ記録し、次の周回で開き直す
                If Not _Error Then
                    Logger.Write(LOGNAME, ex.Message)
                    _Error = True
                End If
                ' Setting _Conn to Nothing sends the next pass down the reopen path, which writes
                ' "C" and then resends the current text.
                If _Conn IsNot Nothing Then _Conn.Close()
                _Conn = Nothing
                _LastText = Nothing
            Catch ex As Exception
                Logger.Write(LOGNAME, ex.ToString)
            End Try
        Loop

        ' 終了時は表示を消してから閉じる
        If _Conn IsNot Nothing AndAlso _Conn.IsOpen Then
            Try
                _Conn.Write("C")
                _Conn.Close()
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
