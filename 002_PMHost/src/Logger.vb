' Appends timestamped lines to a log file named by day of month, under a shared lock so calls from
' any thread write one at a time. Any failure while logging is swallowed, so callers never see an
' exception from here. The formatted overload only builds the message and passes it to the plain
' one.
Imports System.IO
Imports System.Text

Public Class Logger
    ''' <summary>
    ''' ログファイル記録用同期オブジェクト
    ''' </summary>
    Private Shared _Sync As New Object()

    Private Shared _LogDir As String = "C:\Magic\SUPERSTAR\KARAOKE\"

    ''' <summary>
    ''' Runs once before first use; if the fixed directory is missing, logs go in the folder of the
    ''' executing assembly.
    ''' </summary>
    Shared Sub New()
        If Not System.IO.Directory.Exists(_LogDir) Then
            _LogDir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        End If
    End Sub

    ''' <summary>
    ''' ログ記録関数
    ''' </summary>
    Public Shared Sub Write(ByVal msg As String)
        Dim sw As StreamWriter = Nothing
        SyncLock _Sync
            Try
                Dim logfilepath = Path.Combine(_LogDir, "PMHOST_" & DateTime.Now.ToString("dd") & ".log")
                If File.Exists(logfilepath) Then
                    ' Names repeat each month, so a file not written today is a leftover: on the
                    ' 5th, a PMHOST_05.log last written in a previous month is deleted and started
                    ' again.
                    If Not File.GetLastWriteTime(logfilepath).Date = DateTime.Today Then
                        File.Delete(logfilepath)
                    End If
                End If
                sw = New StreamWriter(logfilepath, True, Encoding.GetEncoding("Shift_JIS"))
                sw.Write(DateTime.Now.ToString("[yyyy-MM-dd HH:mm:ss],"))
                sw.WriteLine(msg)
            Catch ex As Exception
                ' 例外が発生した場合は,ログ処理は継続させる
            Finally
                If sw IsNot Nothing Then
                    sw.Close()
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' ログ記録関数(フォーマット対応)
    ''' </summary>
    Public Shared Sub Write(ByVal msg As String, ByVal ParamArray args As Object())
        Write(String.Format(msg, args))
    End Sub
End Class
