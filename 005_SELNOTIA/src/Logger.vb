' Shared file logger that appends Shift_JIS text entries to one file family per purpose: LOG_,
' TRACE_, ERR_, ERRHIST_, MNY_ and MNYDEP_. Each name ends in the day of the month, so names are
' reused every month. A file whose last write fell on an earlier date is deleted before writing,
' so each file holds entries from a single date. All writers take the same lock, which serializes
' threads and keeps the stale-file check and the append together. Exceptions raised while writing
' are caught and dropped, so a logging failure loses the entry without reaching the caller.
Imports System.IO
Imports System.Text

Public Class Logger

    ''' <summary>
    ''' Single lock shared by every writer, so entries from concurrent threads never interleave
    ''' inside a file.
    ''' </summary>
    Private Shared _Sync As New Object
    ''' <summary>
    ''' Relative to the process's current directory; it stays ".\" until CheckLogDir succeeds in
    ''' switching it to ".\log\".
    ''' </summary>
    Private Shared _Logdir As String = ".\"

    ''' <summary>
    ''' Call before logging. A failed CreateDirectory is ignored, and the second Exists check
    ''' decides whether to switch, so on failure logs keep going to the working directory.
    ''' </summary>
    Public Shared Sub CheckLogDir()
        Dim logdir = ".\log\"

        If Not IO.Directory.Exists(logdir) Then
            Try
                IO.Directory.CreateDirectory(logdir)
            Catch ex As Exception

            End Try

        End If

        If IO.Directory.Exists(logdir) Then
            _Logdir = logdir
        End If

    End Sub

    ''' <summary>
    ''' The message passes through String.Format, so literal braces in it must be doubled as {{ and
    ''' }}.
    ''' </summary>
    Public Shared Sub Write(ByVal tag As String, ByVal message As String, ByVal ParamArray args As Object())
        Dim stream As IO.StreamWriter = Nothing
        SyncLock _Sync
            Try
                ' Example: on the 7th this is LOG_07.log. On the 7th of the next month the same
                ' file still has last month's write date, so it is deleted and started fresh.
                Dim logfile = Path.Combine(_Logdir, "LOG_" & Date.Now.ToString("dd") & ".log")
                If IO.File.Exists(logfile) Then
                    If IO.File.GetLastWriteTime(logfile).Date <> Date.Today Then
                        'いったん削除
                        IO.File.Delete(logfile)
                    End If
                End If
                stream = New IO.StreamWriter(logfile, True, System.Text.Encoding.GetEncoding("Shift_JIS"))
                stream.Write(Date.Now.ToString("[yyyy-MM-dd HH:mm:ss],"))
                stream.Write("[" & tag & "],")
                stream.WriteLine(String.Format(message, args))
            Catch ex As Exception
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Uses millisecond timestamps. It shares the TRACE_ file with WriteGCATLog, whose entries may
    ''' end without a newline.
    ''' </summary>
    Public Shared Sub WriteTrace(ByVal tag As String, ByVal message As String, ByVal ParamArray args As Object())
        Dim stream As IO.StreamWriter = Nothing
        SyncLock _Sync
            Try
				Dim logfile = Path.Combine(_Logdir, "TRACE_" & Date.Now.ToString("dd") & ".log")
				If IO.File.Exists(logfile) Then
                    If IO.File.GetLastWriteTime(logfile).Date <> Date.Today Then
                        'いったん削除
                        IO.File.Delete(logfile)
                    End If
                End If
                ' A last byte of 13 (CR) or 10 (LF) means the file already ends a line; any other
                ' byte means a WriteGCATLog entry was left open, so a CRLF is written first to
                ' start on a new line.
                Dim NeedCRLF As Boolean = False
                If IO.File.Exists(logfile) Then
                    ' Opened with FileShare.ReadWrite and disposed before the StreamWriter opens,
                    ' so both never hold the file at the same time here.
                    Using reader = New IO.FileStream(logfile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        If reader.Length > 0 Then
                            reader.Seek(-1, IO.SeekOrigin.End)
                            Dim last = reader.ReadByte
                            NeedCRLF = Not (last = 13 OrElse last = 10)
                        End If
                    End Using
                End If
				stream = New IO.StreamWriter(logfile, True, System.Text.Encoding.GetEncoding("Shift_JIS"))
                If NeedCRLF Then
                    stream.Write(vbCrLf)
                End If
                stream.Write(Date.Now.ToString("[yyyy-MM-dd HH:mm:ss.fff],"))
				stream.Write("[" & tag & "],")
				stream.WriteLine(String.Format(message, args))
            Catch ex As Exception
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes to the same TRACE_ file as WriteTrace. With append False it starts a new timestamped
    ''' entry but leaves the line open. With append True the text goes straight onto the current
    ''' line with no timestamp or tag. Example: ("X","recv:",False) followed by ("","OK",True) gives
    ''' "[..],[X],recv:OK" on one line, and the next WriteTrace adds a CRLF before its own entry.
    ''' </summary>
    Public Shared Sub WriteGCATLog(ByVal tag As String, ByVal message As String, ByVal append As Boolean, ByVal ParamArray args As Object())
        SyncLock _Sync
            Dim logfile = Path.Combine(_Logdir, "TRACE_" & Date.Now.ToString("dd") & ".log")
            Try
                If IO.File.Exists(logfile) Then
                    If IO.File.GetLastWriteTime(logfile).Date <> Date.Today Then
                        'いったん削除
                        IO.File.Delete(logfile)
                    End If
                End If
                Using stream = New IO.StreamWriter(logfile, True, Encoding.GetEncoding("Shift_JIS"))
                    ' With no args the message is written verbatim, so braces need no escaping in
                    ' that case.
                    Dim msg As String = If(args Is Nothing OrElse args.Length = 0, message, String.Format(message, args))
                    If append Then
                        stream.Write(msg)
                    Else
                        Dim NeedCRLF As Boolean = False
                        If IO.File.Exists(logfile) Then
                            ' The file exists at this point because the writer opened above
                            ' created it. Nothing has been written through that writer yet, so the
                            ' byte read here is the last one from earlier entries. ReadWrite
                            ' sharing lets this reader open alongside the writer.
                            Using reader = New IO.FileStream(logfile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                                If reader.Length > 0 Then
                                    reader.Seek(-1, IO.SeekOrigin.End)
                                    Dim last = reader.ReadByte
                                    NeedCRLF = Not (last = 13 OrElse last = 10)
                                End If
                            End Using
                        End If
                        If NeedCRLF Then
                            stream.Write(vbCrLf)
                        End If
                        stream.Write(Date.Now.ToString("[yyyy-MM-dd HH:mm:ss.fff],"))
                        stream.Write("[" & tag & "],")
                        stream.Write(msg)
                    End If

                End Using
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes only the given message and the exception's stack trace, each on its own line. The
    ''' exception message itself is not written. The message is not formatted, so braces are kept as
    ''' they are.
    ''' </summary>
    Public Shared Sub LogWorkerError(ByVal message As String, ByVal ex As Exception)
        Dim stream As IO.StreamWriter = Nothing
        SyncLock _Sync
            Try
                Dim logfile = Path.Combine(_Logdir, "ERR_" & Date.Now.ToString("dd") & ".log")
                If IO.File.Exists(logfile) Then
                    If IO.File.GetLastWriteTime(logfile).Date <> Date.Today Then
                        'いったん削除
                        IO.File.Delete(logfile)
                    End If
                End If
                stream = New IO.StreamWriter(logfile, True, System.Text.Encoding.GetEncoding("Shift_JIS"))
                stream.Write(Date.Now.ToString("[yyyy-MM-dd HH:mm:ss],"))
                stream.WriteLine(message)
                stream.WriteLine(ex.StackTrace)
            Catch ex2 As Exception

            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each record is one line: timestamp, trimmed code, then the message with its line breaks
    ''' flattened.
    ''' </summary>
    Public Shared Sub LogErrorHistory(ByVal code As String, ByVal message As String, ByVal ParamArray args As Object())
        Dim stream As IO.StreamWriter = Nothing
        SyncLock _Sync
            Try
                Dim logfile = Path.Combine(_Logdir, "ERRHIST_" & Date.Now.ToString("dd") & ".log")
                If IO.File.Exists(logfile) Then
                    If IO.File.GetLastWriteTime(logfile).Date <> Date.Today Then
                        'いったん削除
                        IO.File.Delete(logfile)
                    End If
                End If
                stream = New IO.StreamWriter(logfile, True, System.Text.Encoding.GetEncoding("Shift_JIS"))
                stream.Write(Date.Now.ToString("[yyyy-MM-dd HH:mm:ss],"))
                stream.Write(code.Trim() & ",")
                Dim msg As String = message
                ' CRLF is replaced before CR and LF, so "a" & vbCrLf & "b" becomes "a b" with one
                ' space, not two. Breaks inside the args are not touched, because formatting
                ' happens afterwards.
                Dim list = {vbCrLf, vbCr, vbLf}
                For Each c In list
                    msg = msg.Replace(c, " ")
                Next
                ' The terminating CRLF is added before String.Format, so it ends the record even
                ' when args supply text.
                msg &= vbCrLf
                stream.Write(String.Format(msg, args))
            Catch ex As Exception

            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same layout as Write, but goes to the MNY_ file.
    ''' </summary>
    Public Shared Sub LogMoneyUnitActivity(ByVal tag As String, ByVal message As String, ByVal ParamArray args As Object())
        Dim stream As IO.StreamWriter = Nothing
        SyncLock _Sync
            Try
                Dim logfile = Path.Combine(_Logdir, "MNY_" & Date.Now.ToString("dd") & ".log")
                If IO.File.Exists(logfile) Then
                    If IO.File.GetLastWriteTime(logfile).Date <> Date.Today Then
                        'いったん削除
                        IO.File.Delete(logfile)
                    End If
                End If
                stream = New IO.StreamWriter(logfile, True, System.Text.Encoding.GetEncoding("Shift_JIS"))
                stream.Write(Date.Now.ToString("[yyyy-MM-dd HH:mm:ss],"))
                stream.Write("[" & tag & "],")
                stream.WriteLine(String.Format(message, args))
            Catch ex As Exception
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' One line per call, holding the denomination counts from 1 up to 10000 in ascending order, as
    ''' text built by MoneyUnit.CountToString.
    ''' </summary>
    Public Shared Sub LogMoneyDeposit(ByVal counts As MoneyUnit.MoneyCountData)
        Dim stream As IO.StreamWriter = Nothing
        SyncLock _Sync
            Try
                Dim logfile = Path.Combine(_Logdir, "MNYDEP_" & Date.Now.ToString("dd") & ".log")
                If IO.File.Exists(logfile) Then
                    If IO.File.GetLastWriteTime(logfile).Date <> Date.Today Then
                        'いったん削除
                        IO.File.Delete(logfile)
                    End If
                End If
                stream = New IO.StreamWriter(logfile, True, System.Text.Encoding.GetEncoding("Shift_JIS"))
                stream.Write(Date.Now.ToString("[yyyy-MM-dd HH:mm:ss],"))
                stream.WriteLine(MoneyUnit.CountToString(counts.C1, counts.C5, counts.C10, counts.C50, counts.C100, counts.C500, counts.C1000, counts.C2000, counts.C5000, counts.C10000))
            Catch ex As Exception
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Path.GetFullPath resolves the relative directory against the current working directory at
    ''' the time of this call.
    ''' </summary>
    Public Shared Function GetLogDir() As String
        Return Path.GetFullPath(_Logdir)
    End Function
End Class
