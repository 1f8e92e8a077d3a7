' Drives a TCP-connected external display from a background worker thread. InitLibrary reads port
' and addr from the settings and starts the worker only when both are present. InitMachine asks
' the worker to reconnect and reset the display, and TerminateLibrary stops it. The Show and Clear
' methods never touch the socket; they only update _Text, _AltText and _ClearTimer, which the
' worker reads every 10 ms and sends as D plus the text, or as C to blank the display. InitLibrary
' must run first, because InitMachine and TerminateLibrary use the events it creates.
Option Explicit On

Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
''' <summary>
''' TCP/IPに対応した外付け表示機を制御するクラス
''' </summary>
Public Class TcpStatusDisplay
    Inherits StatusDisplay

    Private Const LOGNAME As String = "LEDN"
    ''' <summary>
    ''' Milliseconds between flips when an alternate text is shown in turn with _Text.
    ''' </summary>
    Private Const ALTINTERVAL As Integer = 700
    ''' <summary>
    ''' Milliseconds before Clear blanks the display, counted down by 10 on each worker pass.
    ''' </summary>
    Private Const CLEARDELAY As Integer = 5000

    Private _Port As Integer
    Private _Addr As String

    Private _Conn As TcpClient

    Private _Init As AutoResetEvent
    Private _Exit As ManualResetEvent
    Private _Worker As Thread

    Private _InitDone As Boolean
    Private _Text As String
    ''' <summary>
    ''' Last text sent to the device; set to Nothing after a reconnect or socket error so the
    ''' current text is sent again.
    ''' </summary>
    Private _LastText As String

    Private _AltText As String
    Private _AltTime As DateTime
    Private _AltFlag As Boolean

    ''' <summary>
    ''' Remaining clear delay, where 0 means none is pending; the Show calls set it to 0, which
    ''' cancels a pending Clear.
    ''' </summary>
    Private _ClearTimer As Integer
    Private _Error As Boolean

    Public Overrides Sub InitLibrary()
        If _InitDone Then
            Return
        End If

        ' Entries look like port=9100 and are split on commas, then on '='. Keys match
        ' case-insensitively and unknown keys are ignored. An entry with no '=' or a non-numeric
        ' port throws and is logged, and the remaining entries still parse.
        If My.Settings.StatusDisplayParams <> "" Then
            Dim pp() As String = My.Settings.StatusDisplayParams.Split(",")

            For Each p As String In pp
                Try
                    Dim pi() As String = p.Split("=")
                    Select Case pi(0).Trim.ToLower
                        Case "port"
                            _Port = Integer.Parse(pi(1))
                        Case "addr"
                            _Addr = pi(1).Trim
                    End Select
                Catch ex As Exception
                    Logger.Write(LOGNAME, ex.ToString)
                End Try
            Next
        End If

        ' Created even when the worker does not start, so InitMachine and TerminateLibrary can
        ' always signal them once InitLibrary has run.
        _Init = New AutoResetEvent(False)
        _Exit = New ManualResetEvent(False)

        _Worker = New Thread(AddressOf ThreadProc)
        _Worker.IsBackground = True
        ' With no address or a zero port the thread never starts, so the Show methods still update
        ' fields but nothing reaches a device.
        If _Addr <> "" AndAlso _Port <> 0 Then
            _Worker.Start()
        End If

        _InitDone = True
    End Sub

    Public Overrides Sub TerminateLibrary()
        _Exit.Set()
    End Sub

    Public Overrides Sub InitMachine()
        ' An AutoResetEvent is consumed by a single WaitOne in the worker, so calls made before
        ' the worker next polls collapse into one reconnect.
        _Init.Set()
    End Sub

    Public Overrides Sub ShowPaymentStart(room As String)
        Dim rn As Integer
        If Integer.TryParse(room, rn) Then
            ' PadLeft then Substring keeps four characters: room 12 becomes two spaces followed by
            ' 12, and room 12345 becomes 1234. A non-numeric room leaves the display unchanged.
            _Text = rn.ToString.PadLeft(4).Substring(0, 4)
            _AltText = Nothing
            _ClearTimer = 0
        End If
    End Sub

    Public Overrides Sub ShowPaymentCompleted(room As String)
        Dim rn As Integer
        ' The room number alternates with 0000, timed from now. If the room is not numeric,
        ' _AltText keeps whatever it held before.
        If Integer.TryParse(room, rn) Then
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
        ' Only arms the countdown; the text stays until the worker has counted CLEARDELAY down to
        ' zero over about 500 passes.
        _ClearTimer = CLEARDELAY
    End Sub

    Private Sub ThreadProc()
        Dim wr As StreamWriter = Nothing
        Dim rd As StreamReader = Nothing

        Dim lastpoll As DateTime = Date.Now

        ' Each pass waits up to 10 ms on _Exit, which serves as both the poll interval and the
        ' stop signal.
        Do While Not _Exit.WaitOne(10, False)
            Try
                ' A pending InitMachine forces a fresh connection even if the current one is up,
                ' shows ---- for one second, then blanks the display.
                If _Init.WaitOne(0, False) Then
                    If _Conn IsNot Nothing Then _Conn.Close()
                    _Conn = New TcpClient
                    _Conn.Connect(_Addr, _Port)

                    wr = New StreamWriter(_Conn.GetStream, System.Text.Encoding.ASCII)
                    wr.AutoFlush = True
                    rd = New StreamReader(_Conn.GetStream)

                    _Error = False
                    _LastText = Nothing

                    wr.Write("D----")
                    Threading.Thread.Sleep(1000)
                    wr.Write("C")

                    lastpoll = Date.Now

                ElseIf _Conn Is Nothing OrElse Not _Conn.Connected Then
                    ' When there is no connection, or the connection has dropped, reconnects and
                    ' blanks the display without the ---- greeting.
                    If _Conn IsNot Nothing Then _Conn.Close()
                    _Conn = New TcpClient
                    _Conn.Connect(_Addr, _Port)

                    wr = New StreamWriter(_Conn.GetStream, System.Text.Encoding.ASCII)
                    wr.AutoFlush = True
                    rd = New StreamReader(_Conn.GetStream)

                    wr.Write("C")

                    _Error = False
                    _LastText = Nothing

                    lastpoll = Date.Now

                End If

                ' lastpoll is refreshed on every send, so LD goes out only after five idle
                ' minutes; a waiting reply character is read and discarded.
                If lastpoll.AddMinutes(5) < Date.Now Then
                    lastpoll = Date.Now
                    wr.Write("LD")
                    If _Conn.Available > 0 Then
                        rd.Read()
                    End If
                End If

                Dim ct As Integer = _ClearTimer
                ' Decrementing through CompareExchange keeps a Show call that sets _ClearTimer to
                ' 0 between the read and the write from being overwritten; if the value changed,
                ' this pass skips the decrement.
                If ct > 0 AndAlso Interlocked.CompareExchange(_ClearTimer, ct - 10, ct) = ct Then
                    If ct - 10 <= 0 Then
                        ' A timestamp in _LastText differs from the now-empty _Text, so the change
                        ' check below sends C. For example, after Clear sets 5000, the pass that
                        ' reads 10 writes 0 and blanks the display.
                        _LastText = Date.Now.ToString
                        _Text = ""
                        _AltText = Nothing
                    End If
                End If

                If _Conn IsNot Nothing AndAlso _Conn.Connected Then
                    Dim curr As String = Nothing

                    ' VB string comparison treats Nothing and an empty string as equal. A change
                    ' resets _AltTime so the alternation restarts its interval from this send.
                    If _Text <> _LastText Then
                        _LastText = _Text
                        curr = _Text
                        _AltTime = Date.Now
                    End If

                    If _AltText IsNot Nothing Then
                        ' _AltTime advances by a fixed 700 ms step instead of jumping to now, so
                        ' the flips keep a steady cadence even when a pass runs late.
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
                        ' An empty string blanks the display with C, and any other text is sent as
                        ' D followed by the text; one pending reply character, if any, is drained.
                        If curr = "" Then
                            wr.Write("C")
                        Else
                            wr.Write("D" + curr)
                        End If
                        If _Conn.Available > 0 Then
                            rd.Read()
                        End If
                    End If

                End If

            Catch ex As SocketException
                ' Only the first error of a run is logged; _Error is cleared on the next
                ' successful connect. Dropping _Conn sends the next pass into the reconnect
                ' branch.
                If Not _Error Then
                    Logger.Write(LOGNAME, ex.Message)
                    _Error = True
                End If
                _Conn.Close()
                _Conn = Nothing
                _LastText = Nothing
            Catch ex As Exception
                ' Other errors are logged every time, and the connection is kept.
                Logger.Write(LOGNAME, ex.ToString)
            End Try
        Loop

        ' On exit the display is blanked before the connection closes; failures here are ignored.
        If _Conn IsNot Nothing AndAlso _Conn.Connected Then
            Try
                wr.Write("C")
                _Conn.Close()
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
