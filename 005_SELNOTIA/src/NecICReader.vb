' Drives an IC card reader that is hosted in a NecICReaderContainer control and exposes it through
' the ICReader base. Init opens the port, and Start and Stop only change _Enabled. Card-catch
' events read one block, decode it and raise RaiseCardRead. A background thread polls every 33 ms,
' runs the LED blinks and makes the actual enable and disable calls, passing each reader call to
' the captured SynchronizationContext with Send. The event handler signals that thread through
' auto-reset events, and each blue or red blink ends with _Restart, which makes the thread re-arm
' the reader.
Imports System.Threading

Public Class NecICReader
    Inherits ICReader

    Private Const LOGNAME As String = "NECIC"

    '色定数
    Private Const COLOR_OFF As Short = 0 'OFF
    Private Const COLOR_BLUE As Short = 1 '青色
    Private Const COLOR_GREEN As Short = 2 '緑色
    Private Const COLOR_AQUA As Short = 3 '水色
    Private Const COLOR_RED As Short = 4 '赤色
    Private Const COLOR_PURPLE As Short = 5 '紫色
    Private Const COLOR_ORANGE As Short = 6 '橙色
    Private Const COLOR_WHITE As Short = 7 '白色

    ''' <summary>
    ''' Created lazily by GetControl, and the other members use it without a null check, so
    ''' GetControl must be called before Init or Start.
    ''' </summary>
    Private WithEvents _IC As NecICReaderContainer

    ''' <summary>
    ''' Port number passed to mInitial; it stays 1 unless ICReaderParams matches COM#.
    ''' </summary>
    Private _Port As Short = 1
    Private _Sound As Media.SoundPlayer
    Private _ErrSound As Media.SoundPlayer
    ''' <summary>
    ''' Captured on the thread that constructs the reader; the worker passes reader and LED calls
    ''' through it with Send, which blocks until each call finishes.
    ''' </summary>
    Private _Context As SynchronizationContext
    Private _Initialized As Boolean

    ''' <summary>
    ''' Requested state set by Start and Stop; the worker compares it with its local tx flag to
    ''' decide whether to enable or disable.
    ''' </summary>
    Private _Enabled As Boolean
    Private _Worker As Thread

    '非同期処理用VARIABLE
    Private _BlinkBlue As New AutoResetEvent(False)
    Private _BlinkRed As New AutoResetEvent(False)
    Private _BlinkWhite As New AutoResetEvent(False)
    ''' <summary>
    ''' Auto-reset, so several Set calls made before the next poll still produce a single restart.
    ''' </summary>
    Private _Restart As New AutoResetEvent(False)


    Public Sub New()
        Dim notice_wav As String = "notify.wav"
        If IO.File.Exists(notice_wav) Then
            _Sound = New Media.SoundPlayer()
            _Sound.SoundLocation = notice_wav
            _Sound.Load()
        End If

        Dim error_wav As String = "error.wav"
        If IO.File.Exists(error_wav) Then
            _ErrSound = New Media.SoundPlayer()
            _ErrSound.SoundLocation = error_wav
            _ErrSound.Load()
        End If

        _Context = SynchronizationContext.Current

        ' Started in the constructor, but the loop makes no reader call until a blink is requested
        ' or _Enabled becomes True.
        _Worker = New Thread(AddressOf ThreadProc)
        _Worker.IsBackground = True
        _Worker.Start()
    End Sub

    Private Sub ThreadProc()

        ' True once this thread has enabled the reader; it is read and written only inside this
        ' loop and its Send callbacks.
        Dim tx = False

        Dim send As New SendOrPostCallback(Sub(state As Object)
                                               Me._IC.mLed(state)
                                           End Sub)

        While True
            ' WaitOne(0) checks the event without blocking and resets it when it was set.
            If _BlinkWhite.WaitOne(0, False) Then
                _Context.Send(send, COLOR_WHITE)
                Thread.Sleep(500)
                _Context.Send(send, COLOR_OFF)
            End If

            If _BlinkBlue.WaitOne(0, False) Then
                _Context.Send(send, COLOR_BLUE)
                Thread.Sleep(500)
                _Context.Send(send, COLOR_OFF)
                _Restart.Set()
            End If

            If _BlinkRed.WaitOne(0, False) Then
                _Context.Send(send, COLOR_RED)
                Thread.Sleep(200)
                _Context.Send(send, COLOR_OFF)
                Thread.Sleep(200)
                _Context.Send(send, COLOR_RED)
                Thread.Sleep(200)
                _Context.Send(send, COLOR_OFF)
                _Restart.Set()
            End If

            ' Acts only while tx is True: it waits for card loss, disables the reader, then
            ' enables it again if still requested; otherwise tx drops to False, and the disable
            ' branch below is skipped.
            If _Restart.WaitOne(0, False) Then
                _Context.Send(
                Sub()
                    If tx Then
                        LogBefore("mWaitLost")
                        Me._IC.mWaitLost()
                        LogAfter("mWaitLost")

                        LogBefore("mDisable")
                        Me._IC.mDisable()
                        LogAfter("mDisable")

                        If Me._Enabled Then
                            LogBefore("mEnable")
                            Me._IC.mEnable()
                            LogAfter("mEnable")
                            tx = True
                        Else
                            tx = False
                        End If
                    End If
                End Sub, Nothing)
            End If

            ' If mEnable leaves an error after 100 ms, Init runs its close-and-reopen recovery,
            ' and mEnable is retried only if that cleared the error. tx becomes True either way,
            ' so a failed enable is not retried on the next poll.
            If _Enabled AndAlso Not tx Then
                _Context.Send(
                Sub()
                    LogBefore("mEnable")
                    Me._IC.mEnable()
                    LogAfter("mEnable")

                    Thread.Sleep(100)

                    If Me._IC.pIsError Then
                        Me.Init()
                        If Not Me._IC.pIsError Then
                            LogBefore("(retry)mEnable")
                            Me._IC.mEnable()
                            LogAfter("mEnable")
                        End If
                    End If

                    tx = True
                End Sub, Nothing)
            End If

            ' Disable path after Stop; the 100 ms pause runs inside the Send callback, so it holds
            ' the context thread.
            If Not _Enabled AndAlso tx Then
                _Context.Send(
                Sub()
                    LogBefore("mDisable")
                    Me._IC.mDisable()
                    LogAfter("mDisable")

                    Thread.Sleep(100)

                    tx = False
                End Sub, Nothing)
            End If

            ' Gives roughly 30 polls per second.
            Thread.Sleep(33)

        End While
    End Sub


    Public Overrides Function GetControl() As System.Windows.Forms.Control
        If _IC Is Nothing Then
            _IC = New NecICReaderContainer
        End If

        Return _IC
    End Function

    ''' <summary>
    ''' The first call opens the port and marks the reader initialized. Later calls act as a health
    ''' check: they turn the LED off, or, if the control reports an error, close and reopen the port
    ''' and re-enable it when _Enabled is set.
    ''' </summary>
    Public Overrides Sub Init()
        If Not _Initialized Then

            ' Like "COM#" matches COM plus exactly one digit, e.g. "COM3" gives Substring(3, 1) =
            ' "3" and port 3; "COM0" and "COM9" return early and leave _Initialized False.
            If My.Settings.ICReaderParams Like "COM#" Then
                Me._Port = Short.Parse(My.Settings.ICReaderParams.Substring(3, 1))
                If Me._Port < 1 OrElse Me._Port > 8 Then
                    Logger.WriteTrace(LOGNAME, "COM port number must be between COM1 and COM8.")
                    Return
                End If
            End If

            LogBefore("mInitial", _Port)
            Me._IC.mInitial(_Port)
            LogAfter("mInitial")

            Logger.WriteTrace(LOGNAME, "  pVersion={0}", Me._IC.pVersion)
            _Initialized = True
            ' A white blink marks a successful first initialization.
            _BlinkWhite.Set()
            Return
        End If

        If Not Me._IC.pIsError Then
            Me._IC.mLed(COLOR_OFF)
        End If

        If Me._IC.pIsError Then
            LogBefore("Automatic error recovery")
            LogBefore("mClose")
            Me._IC.mClose()
            LogAfter("mClose")
            Thread.Sleep(100)
            LogBefore("mInitial", _Port)
            Me._IC.mInitial(_Port)
            LogAfter("mInitial")

            If _Enabled Then
                LogBefore("mEnable")
                Me._IC.mEnable()
                LogAfter("mEnable")
            End If
        End If
    End Sub

    Public Overrides Sub Terminate()
        If _Initialized Then
            Me._IC.mClose()
            _Initialized = False
        End If
    End Sub

    Public Overrides Sub Start()
        LogBefore("Start")

        ' Ignored until Init has succeeded; an error state runs recovery first, and the worker
        ' then makes the actual mEnable call.
        If _Initialized Then
            If Me._IC.pIsError Then
                Init()
            End If
            _Enabled = True
        End If
    End Sub

    Public Overrides Sub [Stop]()
        LogBefore("Stop")
        ' The worker disables the reader on its next poll.
        _Enabled = False
    End Sub



    Private Sub _IC_OnCardCatch(sender As Object, e As EventArgs) Handles _IC.OnCardCatch
        LogBefore("eCardCatch")

        Logger.WriteTrace(LOGNAME, "  pUID={0}", _IC.pUID)

        ' An empty UID counts as a failed read; each later step runs only while no error has
        ' occurred.
        Dim isError = _IC.pUID = ""

        If Not isError Then
            ' Authenticates sector 1 with key type 0 before block 4 is read.
            LogBefore("mAuthentication", 1, 0, "FFFFFFFFFFFF")
            isError = Not _IC.mAuthentication(1, 0, "FFFFFFFFFFFF")
            LogAfter("mAuthentication")
        End If

        If Not isError Then
            LogBefore("mRead", 4)
            isError = Not _IC.mRead(4)
            LogAfter("mRead")
        End If

        If Not isError Then
            Logger.WriteTrace(LOGNAME, "  pReadBlockData={0}", Me._IC.pReadBlockData)

            Dim e2 As New ICReader.CardReadEventArgs
            Dim data = Me._IC.pReadBlockData

            ' Each pair of hex digits in pReadBlockData becomes one byte, e.g. "41" gives 0x41,
            ' and the first 16 bytes are decoded as ASCII.
            Dim bytes = Enumerable.Range(0, 16).Select(Function(i) Convert.ToByte(data.Substring(i * 2, 2), 16)).ToArray
            Dim decoded = System.Text.Encoding.ASCII.GetString(bytes, 0, 16)
            If decoded.StartsWith(ICReader.TYPE_TECOES) Then
                ' The seventh character selects the record kind: only kind 1 fills CardTypes and
                ' CardData, taking the five characters at positions 7 to 11, and kinds 2 and 3 are
                ' only logged.
                If decoded(6) = ChrW(1) Then
                    Dim value = decoded.Substring(7, 5)
                    Logger.WriteTrace(LOGNAME, "TECOES IC detected (TableNo): ""{0}""", value)

                    e2.CardTypes = {ICReader.TYPE_TECOES}
                    e2.CardData = {value}
                ElseIf decoded(6) = ChrW(2) Then
                    Logger.WriteTrace(LOGNAME, "TECOES IC detected (NonKeyTableNo)")
                ElseIf decoded(6) = ChrW(3) Then
                    Logger.WriteTrace(LOGNAME, "TECOES IC detected (ClerkNo)")
                End If
            End If

            ' CardID is set on every successful read, even when the block matches no known kind.
            e2.CardID = _IC.pUID

            RaiseCardRead(e2)

            ' The blue blink also sets _Restart, so the reader is re-armed after the read.
            _BlinkBlue.Set()
            If _Sound IsNot Nothing Then
                _Sound.Play()
            End If
        Else
            If _ErrSound IsNot Nothing Then
                _ErrSound.Play()
            End If
            ' The red blink also sets _Restart.
            _BlinkRed.Set()
        End If
    End Sub

    Private Sub _IC_OnCardLost(sender As Object, e As EventArgs) Handles _IC.OnCardLost
        LogBefore("eCardLost")
    End Sub

    Private Sub LogBefore(method As String, ParamArray args As Object())
        ' Logs the call as name(arg1, arg2), e.g. LogBefore("mRead", 4) gives mRead(4).
        Logger.WriteTrace(LOGNAME, "{0}({1})", method, String.Join(", ", args.Select(Function(o) o.ToString()).ToArray))
    End Sub

    Private Sub LogAfter(method As String)
        ' The result code is printed as four hex digits, e.g. 31 becomes 001F; error details
        ' follow only when pIsError is set.
        Logger.WriteTrace(LOGNAME, "{0} result pResultCode={1:X4}, pResultMsg={2}, pIsError={3}", method, _IC.pResultCode, _IC.pResultMsg, _IC.pIsError)
        If _IC.pIsError Then
            Logger.WriteTrace(LOGNAME, "  pErrorCode={0:X4}, pErrorMsg={1}", _IC.pErrorCode, _IC.pErrorMsg)
        End If
    End Sub
End Class
