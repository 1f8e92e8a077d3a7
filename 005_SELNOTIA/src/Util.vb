' Shared helpers used across the program. They cover forced reboot and shutdown through WMI,
' byte-length string handling in Shift-JIS, CSV splitting, retrying file opens and replace-style
' rewrites, check digits, setting the system clock, receipt markup conversion and sound playback.
' Most members are stateless Shared functions. The media part keeps a shared playlist, index and
' Playing flag: PlayMedia and ContinuousPlayMedia fill them, and the player's StatusChange event
' and playTimer advance through them one entry at a time. WavPath starts at the Japanese folder
' under AppPath and is switched by ChangeWavPath.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CompilerServices
Imports System
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Windows

Public Class Util
    Public Shared AppPath As String = My.Application.Info.DirectoryPath & "\"
    Public Shared WavPath As String = AppPath & "wav\"

    'SJIS文字列長管理用オブジェクト
    Private Shared ShiftJIS As System.Text.Encoding = System.Text.Encoding.GetEncoding(932) 'Shift-JIS

    ''' <summary>
    ''' The values are Win32Shutdown flag bits, so Force is ORed onto an action, e.g. Reboot Or
    ''' Force = 6 and Shutdown Or Force = 5.
    ''' </summary>
    <Flags>
    Private Enum ShutdownFlags As Integer
        Logoff = 0
        Shutdown = 1
        Reboot = 2
        PowerOff = 8
        [Force] = 4
    End Enum

    Public Shared Sub Reboot()
        ' Impersonation and EnablePrivileges let the WMI call use the caller's shutdown privilege.
        Dim conOpt As New ConnectionOptions With {
            .Impersonation = ImpersonationLevel.Impersonate,
            .EnablePrivileges = True
        }
        Dim scope As New ManagementScope("\ROOT\CIMV2", conOpt)
        scope.Connect()
        Dim queryObj As New ObjectQuery("select * from Win32_OperatingSystem")
        Dim searcher As New ManagementObjectSearcher(scope, queryObj)

        For Each obj As ManagementObject In searcher.Get()
            ' The second argument of Win32Shutdown is reserved and passed as 0. The loop invokes
            ' the method on each operating-system instance the query returns.
            obj.InvokeMethod("Win32Shutdown", New Object() {ShutdownFlags.Reboot Or ShutdownFlags.Force, 0})
        Next

        searcher.Dispose()
    End Sub

    Public Shared Sub Shutdown()
        Dim conOpt As New ConnectionOptions With {
            .Impersonation = ImpersonationLevel.Impersonate,
            .EnablePrivileges = True
        }
        Dim scope As New ManagementScope("\ROOT\CIMV2", conOpt)
        scope.Connect()
        Dim queryObj As New ObjectQuery("select * from Win32_OperatingSystem")
        Dim searcher As New ManagementObjectSearcher(scope, queryObj)

        For Each obj As ManagementObject In searcher.Get()
            obj.InvokeMethod("Win32Shutdown", New Object() {ShutdownFlags.Shutdown Or ShutdownFlags.Force, 0})
        Next

        searcher.Dispose()
    End Sub

#Region "VB.NET IIf"
    ''' <summary>
    ''' Typed version of IIf that returns T without a cast at the call site. As with any function
    ''' call, both truepart and falsepart are evaluated before the choice is made.
    ''' </summary>
    Public Shared Function IIf(Of T)(expr As Boolean, truepart As T, falsepart As T) As T
        Return DirectCast(If(expr, truepart, falsepart), T)
    End Function
#End Region

#Region "VB.NET Mid,Left,Right for ShiftJIS Lang"
    ''' <summary>
    ''' Counts bytes in code page 932, so a full-width character counts 2, e.g. "aあ" gives 3.
    ''' </summary>
    Public Shared Function LenBSJIS(input As String) As Integer
        Return ShiftJIS.GetByteCount(input)
    End Function
    ''' <summary>
    ''' Takes up to length bytes from start without splitting a double-byte character. It walks
    ''' character by character and, if the last one would overshoot, keeps one byte fewer.
    ''' </summary>
    Public Shared Function SubStrSJIS(input As String, start As Integer, length As Integer) As String
        Dim bytes As Byte() = ShiftJIS.GetBytes(input)
        Dim readlen As Integer = Math.Min(bytes.Length, length)
        Dim nbytes As Integer = 0
        If readlen > 0 Then
            Do While True
                Dim c As Integer = 0
                ' Bytes 129–159 and 224–252 are Shift-JIS lead bytes, so the character spans two
                ' bytes.
                If 129 <= bytes(start + nbytes) AndAlso bytes(start + nbytes) <= 159 OrElse 224 <= bytes(start + nbytes) And bytes(start + nbytes) <= 252 Then
                    c = 2
                Else
                    c = 1
                End If
                If nbytes + c = readlen Then
                    Exit Do
                ElseIf nbytes + c > readlen Then
                    readlen -= 1
                    Exit Do
                End If
                nbytes += c
            Loop
        End If
        Return ShiftJIS.GetString(bytes, start, readlen)
    End Function
    ''' <summary>
    ''' Pads str with spaces to len Shift-JIS bytes, truncating it first if it is longer.
    ''' </summary>
    Public Shared Function CenteringSJIS(str As String, len As Integer) As String
        Dim slen As Integer = LenBSJIS(str)
        If slen > len Then
            str = SubStrSJIS(str, 0, len)
            slen = LenBSJIS(str)
        End If
        ' CInt rounds to the nearest even integer, so the +0.5 sends an odd leftover space to the
        ' left. Example: len 10, slen 3 gives l = CInt(3.75) = 4 and r = 3. With slen 6, l =
        ' CInt(2.25) = 2 and r = 2.
        Dim l As Integer = CInt((len - slen + 0.5) / 2)
        Dim r As Integer = len - (l + slen)
        Return Space(l) & str & Space(r)
    End Function
#End Region

#Region "Property Functions"
    Public Shared Function TranslateString(ByVal input As String) As String
        ' Looks up the resource key "SELNOTIA:Localize:" plus input through WPFLocalizeExtension.
        Dim loc As New WPFLocalizeExtension.Extensions.LocTextExtension("SELNOTIA:Localize:" & input)
        Dim ret As String = Nothing
        loc.ResolveLocalizedValue(ret)

        ' An unresolved key falls back to the input text itself, so callers always get a
        ' displayable string.
        Return If(ret IsNot Nothing, ret, input)
    End Function

    ''' <summary>
    ''' Splits one line on commas that sit outside double quotes and strips one pair of surrounding
    ''' quotes from a field. Example: "x,y",z gives {x,y} and {z}.
    ''' </summary>
    Public Shared Function SplitCSV(ByVal input As String) As String()
        Dim startPos As Integer
        Dim endPos As Integer
        Dim els As New ArrayList()
        Dim inCol As Boolean
        If input Is Nothing Then
            Throw New ArgumentNullException("input")
        End If

        For endPos = 0 To input.Length - 1
            Select Case input.Chars(endPos)
                Case ControlChars.Quote
                    ' Each quote flips inCol, so a comma between a pair of quotes stays in the
                    ' field.
                    inCol = Not inCol
                Case ","c
                    If Not inCol Then
                        If (input.Chars(startPos) = ControlChars.Quote) AndAlso (input.Chars(endPos - 1) = ControlChars.Quote) Then
                            els.Add(input.Substring(startPos + 1, ((endPos - startPos) - 2)))
                        Else
                            els.Add(input.Substring(startPos, (endPos - startPos)))
                        End If

                        startPos = endPos + 1
                    End If
            End Select
        Next
        ' After the loop, endPos equals input.Length, so this takes the last field. An empty input
        ' or a trailing comma leaves startPos = endPos and adds an empty field, e.g. "a," gives
        ' {"a", ""}.
        If startPos < endPos Then
            If (input.Chars(startPos) = ControlChars.Quote) AndAlso (input.Chars(endPos - 1) = ControlChars.Quote) Then
                els.Add(input.Substring(startPos + 1, ((endPos - startPos) - 2)))
            Else
                els.Add(input.Substring(startPos, (endPos - startPos)))
            End If
        Else
            els.Add("")
        End If

        Return CType(els.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Opens for reading while letting others read, write and delete. A missing file fails at once.
    ''' Any other IOException, such as a sharing conflict, is retried every 100 ms, up to maxtry
    ''' attempts in total, before it is rethrown.
    ''' </summary>
    Public Shared Function TryOpenFile(filename As String, maxtry As Integer) As FileStream
        For ix = 1 To maxtry
            Try
                Return New System.IO.FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
            Catch ex As System.IO.FileNotFoundException
                Throw
            Catch ex As System.IO.IOException
                If ix < maxtry Then
                    System.Threading.Thread.Sleep(100)
                Else
                    Throw
                End If
            End Try
        Next
        ' Reached only when maxtry is below 1, because the loop then never runs.
        Throw New System.Exception() 'ダミー例外（Compier用)
    End Function

    ''' <summary>
    ''' Reads an HHMM or HMM string as hours and minutes, with seconds 0. Examples: "930" gives
    ''' 9:30, "1230" gives 12:30, and blank gives TimeSpan.Zero. Any other length is read with two
    ''' hour digits.
    ''' </summary>
    Public Shared Function ParseMagicTimespan(input As String) As System.TimeSpan
        Dim val As String = input.Trim()
        Dim h As Integer = 2
        If val.Length = 0 Then
            Return TimeSpan.Zero
        ElseIf val.Length = 3 Then
            h = 1
        End If
        Return New System.TimeSpan(System.Int32.Parse(val.Substring(0, h)), System.Int32.Parse(val.Substring(h, 2)), 0)
    End Function

#End Region

#Region "Media Method"

    ''' <summary>
    ''' Playback failures, such as a missing or invalid file, are swallowed.
    ''' </summary>
    Public Shared Sub PlaySound(ByVal SoundLocation As String)
        Try
            My.Computer.Audio.Play(SoundLocation)
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Private Shared WithEvents wmplayer As New WMPLib.WindowsMediaPlayer
    Private Shared WithEvents playTimer As New System.Windows.Threading.DispatcherTimer
    Private Shared Playing As Boolean = False
    Private Shared PlayNo As Integer = 0
    Private Shared PlayList As New ArrayList

    ''' <summary>
    ''' Replaces the current playlist and starts from its first entry.
    ''' </summary>
    Public Shared Sub PlayMedia(ByVal SoundLocation As String)
        PlayMedia(New String() {SoundLocation})
    End Sub

    Public Shared Sub PlayMedia(ByVal SoundLocations As String())
        Try
            PlayNo = 0
            ' Paths that do not exist are skipped. If none exist, nothing new is started.
            PlayList = New ArrayList

            For Each SoundLocation In SoundLocations
                If System.IO.File.Exists(SoundLocation) Then
                    PlayList.Add(SoundLocation)
                End If
            Next

            If PlayList.Count > 0 Then
                wmplayer.URL = PlayList.Item(PlayNo).ToString
                wmplayer.controls.play()
                Playing = True
            End If
        Catch ex As Exception
            Playing = False
        End Try
    End Sub

    ''' <summary>
    ''' Like PlayMedia, but while a list is playing the new files are appended to it rather than
    ''' restarting playback.
    ''' </summary>
    Public Shared Sub ContinuousPlayMedia(ByVal SoundLocation As String)
        ContinuousPlayMedia(New String() {SoundLocation})
    End Sub

    Public Shared Sub ContinuousPlayMedia(ByVal SoundLocations As String())
        Try
            If Playing = False Then
                PlayNo = 0
                PlayList = New ArrayList
            End If

            For Each SoundLocation In SoundLocations
                If System.IO.File.Exists(SoundLocation) Then
                    PlayList.Add(SoundLocation)
                End If
            Next

            If Playing = False AndAlso PlayList.Count > 0 Then
                wmplayer.URL = PlayList.Item(PlayNo).ToString
                wmplayer.controls.play()
                Playing = True
            End If
        Catch ex As Exception
            Playing = False
        End Try
    End Sub

    Private Shared Sub wmplayer_StatusChange() Handles wmplayer.StatusChange
        Try
            ' At the end of each item, playback advances through playTimer instead of here. The
            ' next item is therefore loaded on a later dispatcher tick, outside this event.
            ' Playing becomes False only after the last entry ends.
            If wmplayer.playState = WMPLib.WMPPlayState.wmppsMediaEnded Then
                If PlayList.Count > PlayNo + 1 Then
                    playTimer.Interval = New TimeSpan(0, 0, 0, 0, 10)
                    playTimer.Start()
                Else
                    Playing = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Shared Sub playTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles playTimer.Tick
        Try
            ' The timer is stopped first so each media end advances exactly one entry.
            playTimer.Stop()
            PlayNo += 1
            wmplayer.URL = PlayList.Item(PlayNo).ToString
            wmplayer.controls.play()
        Catch ex As Exception
            Playing = False
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Sequential layout matches the Win32 SYSTEMTIME struct of eight 16-bit fields that
    ''' SetSystemTime expects.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Private Declare Function SetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME) As Integer

    Public Shared Sub SetTime(ByVal time As DateTime)
        ' SetSystemTime takes UTC, so the local time is converted first. wDayOfWeek is left at
        ' zero.
        Dim st As DateTime = time.ToUniversalTime()
        Dim s As SYSTEMTIME

        s.wYear = CShort(st.Year)
        s.wMonth = CShort(st.Month)
        s.wDay = CShort(st.Day)
        s.wHour = CShort(st.Hour)
        s.wMinute = CShort(st.Minute)
        s.wSecond = CShort(st.Second)
        s.wMilliseconds = CShort(st.Millisecond)

        Dim ret As Integer = SetSystemTime(s)
        ' A zero return means failure, and the Win32 error code is logged in hex.
        If ret = 0 Then 'Err!!
            Dim win32err As Integer = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
            Logger.WriteTrace("Info", "SetSystemTime failed({0:X8})", win32err)
        Else
            Logger.WriteTrace("Info", "SetSystemTime (UTC={0:yyyy/MM/dd HH:mm:ss}, JST={1:yyyy/MM/dd HH:mm:ss})", st, time)
        End If
    End Sub

    ''' <summary>
    ''' Returns the check digit for a digit string using weights 3 and 1, with 3 on the rightmost
    ''' digit. w starts True for odd lengths so that the alternation ends on weight 3. Example: "12"
    ''' gives 1×1 + 2×3 = 7, and (10 − 7) mod 10 = 3, so the result is "3".
    ''' </summary>
    Public Shared Function GetJanCheckDigit(ByVal input As String) As String
        Dim w As Boolean = ((input.Length And 1) = 1)
        Dim checkDigit As Integer = 0
        For Each ch As Char In input
            Dim digit As Integer = AscW(ch) - 48
            If w Then
                digit *= 3
                w = False
            Else
                w = True
            End If
            checkDigit += digit
        Next
        ' The outer Mod 10 turns a sum that is already a multiple of 10 into digit 0 rather than
        ' 10.
        Return ChrW(48 + ((10 - (checkDigit Mod 10)) Mod 10))
    End Function

    ''' <summary>
    ''' Weights run 1, 2, 1, 2 from the left, and doubled digits are added whole. Example: "12"
    ''' gives 1 + 4 = 5, and (10 − 5) mod 10 = 5, so the result is "5".
    ''' </summary>
    Public Shared Function GetSparesortCheckDigit(ByVal input As String) As String
        Dim w As Boolean = True
        Dim checkDigit As Integer = 0
        For Each ch As Char In input
            Dim digit As Integer = AscW(ch) - 48
            If w Then
                w = False
            Else
                digit *= 2
                w = True
            End If
            checkDigit += digit
        Next
        Return ChrW(48 + ((10 - (checkDigit Mod 10)) Mod 10))
    End Function

    ''' <summary>ファイルの内容を安全に書き換える</summary>
    ''' <param name="filename">書き換え対象ファイル名</param>
    ''' <param name="data">書き込む文字列</param>
    Public Shared Sub SafeWriteFile(ByVal filename As String, ByVal data As String)
        ' The temp and backup files share the target's name with .tmp and .bak extensions, e.g.
        ' data.txt gives data.tmp and data.bak.
        Dim tmpname As String = Path.ChangeExtension(filename, ".tmp")
        Dim bakname As String = Path.ChangeExtension(filename, ".bak")
        Dim datab As Byte() = Text.Encoding.Default.GetBytes(data)

        ' WriteThrough and closing the stream before the swap mean the new content is fully
        ' written before the target is touched.
        Using s As New FileStream(tmpname, FileMode.Create, FileAccess.Write, FileShare.None, 4096, FileOptions.WriteThrough)
            s.Write(datab, 0, datab.Length)
        End Using

        If File.Exists(filename) Then
            ' File.Replace puts the new file in place and keeps the previous content as the .bak
            ' file. A first write simply renames the temp file.
            File.Replace(tmpname, filename, bakname)
        Else
            File.Move(tmpname, filename)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the check passes or does not apply, 81 for a system type mismatch, 82 when
    ''' the host version is below 1.2, and 100 when the call throws. The message box appears only
    ''' when errorwin is True. The failure is logged either way.
    ''' </summary>
    Public Shared Function VersionCheck(c As PMHost.PMHostServiceClient, errorwin As Boolean) As Integer
        Dim ret As Integer = 0
        Try
            Dim ver As PMHost.VersionInfo = c.GetVersion()
            If ver IsNot Nothing Then
                ' Only these system types are checked. For any other type, or a Nothing reply, the
                ' result stays 0.
                If SystemType.IsKARAOKE OrElse SystemType.IsSPARESORT OrElse SystemType.IsHOTEL Then
                    Dim errmsg As String = ""
                    If ver.SystemType <> My.Settings.SystemType Then
                        ret = 81
                        errmsg = "システムタイプが一致していません。"
                    ElseIf ver.PMHostVersion < 1.2 Then
                        ret = 82
                        errmsg = "バージョンエラー" & vbNewLine & "PMHostのバージョンを" & (1.2).ToString("F1") & "以上にしてください。"
                    End If
                    If ret <> 0 Then
                        If errorwin Then
                            MessageBox.Show(errmsg, "バージョンチェック", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                        Logger.WriteTrace("VersionCheck", errmsg)
                    Else
                        Logger.WriteTrace("VersionCheck", "Type:{0} PMHostVersion{1}", ver.SystemType, ver.PMHostVersion)
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteTrace("VersionCheck", ex.ToString())
            ret = 100
        End Try
        Return ret
    End Function
    
    ''' <summary>
    ''' Runs action once on the dispatcher thread after the given delay. The timer stops itself
    ''' before invoking, so the tick never repeats.
    ''' </summary>
    Public Shared Sub ExeTimer(milliseconds As Integer, action As Action)
        Dim timer As New System.Windows.Threading.DispatcherTimer()
        timer.Interval = TimeSpan.FromMilliseconds(milliseconds)
        AddHandler timer.Tick, Sub(s As Object, e As EventArgs)
                                   timer.Stop()
                                   action.Invoke()
                               End Sub
        timer.Start()
    End Sub

	'Iniで設定した言語に応じて音声ファイルのPathを変更する
	Public Shared Sub ChangeWavPath(ByVal lang As String)
		' Any other language value leaves WavPath unchanged.
		Select Case lang
			Case "ja-JP"
				WavPath = AppPath & "wav\"
			Case "en-US"
				WavPath = AppPath & "wav\en\"
			Case "ko-KR"
				WavPath = AppPath & "wav\ko\"
			Case "zh-CN"
				WavPath = AppPath & "wav\zh\"
        End Select
	End Sub

    '拡張コマンドが含まれているレシートデータの変換処理
    Public Shared Function TranslateReceiptData(ByVal data As String) As String
        ' Converts ESC-prefixed printer commands into brace tags, indents every line by five
        ' spaces and ends the text with a cut. Tags such as {BD} and {LF} pass through unchanged.
        Dim TempList As New List(Of String) _
            From {}
        Dim indent As String = "     "
        Dim TranData As String = ""


        TranData = data.Replace(Chr(&H1B) & "|bC", "{BD}")                              'ボールド
        TranData = TranData.Replace(Chr(&H1B) & "|uC", "{UL}")                          'アンダーライン
        TranData = TranData.Replace(Chr(&H1B) & "|rvC", "{}")                           '反転印字未実装
        TranData = TranData.Replace(Chr(&H1B) & "|1C", "{}")                            '文字サイズ未搭載
        TranData = TranData.Replace(Chr(&H1B) & "|2C", "{H2}")                          '文字縦倍角
        TranData = TranData.Replace(Chr(&H1B) & "|3C", "{V2}")                          '文字横倍角
        TranData = TranData.Replace(Chr(&H1B) & "|4C", "{VH2}")                         '文字縦横倍角
        TranData = TranData.Replace(Chr(&H1B) & "|lF", "{LF}")                          '改行コマンド
        TranData = TranData.Replace(Chr(&H1B) & "|sP", "{CUT}")                         '紙送りカット
        TranData = TranData.Replace(Chr(&H1B) & "|N", "{}")                             '標準改行
        TranData = TranData.Replace("{LS25}", "{LINESPACING:25}      ")                 '行間25
        TranData = TranData.Replace("{LS30}", "{FEED1}{LINESPACING:30}")                '行間30

        ' Indentation is applied after the tag replacements so the next two fixes can find the
        ' indent in front of those tags.
        TranData = indent & TranData.Replace(vbNewLine, vbNewLine & indent)

        ' The final {CUT} is appended after indenting, so it gets no indent of its own.
        TranData += "{CUT}"

        ' Lines that start with a CODE39 barcode lose their indent.
        TranData = TranData.Replace("     {CODE39:", "{CODE39:")
        ' For LINESPACING:25, the indent moves from before the tag to after it.
        TranData = TranData.Replace("     {LINESPACING:25}", "{LINESPACING:25}     ")


        ' The log records the input as received, not the converted text.
        Logger.WriteTrace("SELNOTIA", "p:{0}", data)
        Return TranData
    End Function
End Class

Module Extensions
' プリンタのコマンド文字列に使う ESC 文字
Public Const vbEsc As String = ChrW(27)

''' <summary>
''' Inclusive at both ends, e.g. 5.IsRange(1, 5) is True. It works for any IComparable such as
''' numbers, dates or strings.
''' </summary>
<System.Runtime.CompilerServices.Extension()>
Public Function IsRange(Of T As IComparable)(ByVal val As T, ByVal fromValue As T, ByVal toValue As T) As Boolean
    ' low <= val <= high
    If 0 <= val.CompareTo(fromValue) AndAlso val.CompareTo(toValue) <= 0 Then
        Return True
    Else
        Return False
    End If
End Function
End Module
