' Produces numbered codes with a check digit. A code is the hour stamp "MMddHH", a "1", the
' terminal ID, a four-digit sequence number and a final check digit. The sequence starts again
' from zero on the first call of each new day. After every call the date and the next sequence
' number are written to GateCheckCode.seq, which the shared constructor reads back so numbering
' carries on after a restart.
Imports System.Text

Public Class GateCheckCode

    Private Shared SequenceNo As Integer
    Private Shared LastDate As Date
    Private Const LOGFILE As String = ".\GateCheckCode.seq"

    Shared Sub New()
        LoadNumber()
    End Sub

    Public Shared Function GetNextVal() As String
        Dim builder = New StringBuilder()
        Dim nowDateTime = Date.Now

        If LastDate.Date <> nowDateTime.Date Then
            SequenceNo = 0
        End If

        LastDate = nowDateTime.Date
        ' "D1" and "D4" set only minimum widths, so a terminal ID above 9 or a sequence above 9999
        ' makes the code longer.
        builder.Append(nowDateTime.ToString("MMddHH"))
        builder.Append("1")
        builder.Append(My.Settings.TerminalID.ToString("D1"))
        builder.Append(SequenceNo.ToString("D4"))
        SequenceNo += 1

        Dim number = builder.ToString()
        ' Digit values are weighted 1, 3, 1, 3 and so on from the left, then summed modulo 10. For
        ' "111111111111" the sum is 6×1 + 6×3 = 24, giving 4, and the line below appends 6.
        Dim verifyDigit = (number.Select(Function(c, i) (AscW(c) - AscW("0"c)) * (If(i Mod 2 = 0, 1, 3))).Sum Mod 10)
        builder.Append(((10 - verifyDigit) Mod 10).ToString())
        ' Saved after the increment, so the file holds the next number to hand out.
        SaveNumber()

        Return builder.ToString()
    End Function

    Private Shared Sub LoadNumber()
        If Not IO.File.Exists(LOGFILE) Then
            LastDate = Date.MinValue
            SequenceNo = 0
            Exit Sub
        End If

        ' Up to five attempts. An IOException retries at once, while a parse or any other failure
        ' stops retrying, and the code then starts at zero and logs the failure.
        For i = 1 To 5
            Try
                Dim elements = System.IO.File.ReadAllText(LOGFILE).Split(","c)

                Try
                    LastDate = Date.ParseExact(elements(0), "yyyyMMdd", Nothing)
                    SequenceNo = Integer.Parse(elements(1))
                    Exit Sub
                Catch ex As Exception
                    '正常に読み込まれてここを通る場合は例外処理を行わない
                    Exit For
                End Try
            Catch ex As IO.IOException
                'リトライの必要性は低いと思われるため例外は空で受ける
            Catch ex As Exception
                Exit For
            End Try
        Next

        LastDate = Date.MinValue
        SequenceNo = 0
        Logger.WriteTrace("GCC", "Failed to load sequence number.")
    End Sub

    Private Shared Sub SaveNumber()
        ' Up to five attempts with 100 ms between them. If all fail, the in-memory values stay as
        ' they are and only a trace line is written.
        For i = 1 To 5
            Try
                IO.File.WriteAllText(LOGFILE, LastDate.ToString("yyyyMMdd") & "," & SequenceNo.ToString())
            Catch ex As Exception
                Threading.Thread.Sleep(100)
                Continue For
            End Try

            Exit Sub
        Next

        Logger.WriteTrace("GCC", "Failed to save sequence number.")
    End Sub
End Class
