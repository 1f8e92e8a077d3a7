' Appends timestamped, tagged lines to a log file beside the executable, one file per day of the
' month. A single shared lock serializes writers, so lines from concurrent calls do not
' interleave.
Imports System.IO
Imports System.Text

Public Class Logger
    Private Shared _Sync As New Object
    Private Shared _Logdir As String = My.Application.Info.DirectoryPath & "\"

    'ログ出力処理
    Public Shared Sub Write(ByVal tag As String, ByVal message As String, ByVal ParamArray args() As Object)
        Dim sw As StreamWriter = Nothing
        SyncLock (_Sync)
            Try
                ' The name holds only the day of month, so it recurs monthly: MineRel_05.log
                ' serves every 5th.
                Dim logFile As String = Path.Combine(_Logdir, "MineRel_" + DateTime.Now.ToString("dd") + ".log")

                ' A file last written on another day holds an older date with the same day number,
                ' so it is deleted and today starts fresh.
                If File.Exists(logFile) Then
                    If (File.GetLastWriteTime(logFile).Date <> Date.Today) Then 'ファイル更新日付チェック
                        File.Delete(logFile) 'ファイル削除
                    End If
                End If

                sw = New StreamWriter(logFile, True, Encoding.GetEncoding("Shift_JIS"))
                sw.Write(DateTime.Now.ToString("[yyyy-MM-dd HH:mm:ss],"))
                sw.Write("[" & tag & "],")
                ' The message is a composite format string filled from args, so literal braces
                ' must be doubled; if formatting throws, the timestamp and tag are already written
                ' and the error is swallowed.
                sw.WriteLine(String.Format(message, args))
            Catch ex As Exception
            Finally
                If sw IsNot Nothing Then sw.Close()
            End Try
        End SyncLock
    End Sub

End Class
