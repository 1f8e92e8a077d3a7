' Loads clerk records from a CSV list file into a shared list and an index by ID, reloading only
' when the file's write time changes. FindCode looks clerks up in the index.
Imports System.Math

Public Class Clerk
    Public ID As Integer
    Public Name As String

    Public Passcode As String
    Public Expiry As Date

    Private Shared List As List(Of Clerk)                   ''//不使用時もしくはエラー時に使用
    Private Shared Index As Dictionary(Of Integer, Clerk)   ''//通常時に利用

    Private Shared TIMESTAMP As Date
    Public Const LSTFILE = ".\MAS\" & MASTYPE & ".LST"
    Public Const MASTYPE = "TANTO"

    Public Shared Sub Reload()
        Dim time As Date = IO.File.GetLastWriteTime(LSTFILE)
        If time.Year <= 2000 OrElse time <> TIMESTAMP Then
            Load()
            TIMESTAMP = time
        End If
    End Sub

    Public Shared Sub Load()
        Dim l As New List(Of Clerk)
        Dim d As New Dictionary(Of Integer, Clerk)

        Using f = New CsvReader(Util.TryOpenFile(LSTFILE, 5))
            While f.Read
                ' A row whose first cell is "#" ends the read, and every row after it is ignored.
                If f.GetAt(0) = "#" Then
                    Exit While
                End If
                Dim c As New Clerk
                c.ID = f.GetAt(Of Integer)(0)
                c.Name = f.GetAt(1)
                Dim p2 = f.GetAt(2).Trim
                ' Each pair of hex digits forms one byte, which is subtracted from 255 to give one
                ' character; an odd trailing digit is dropped by the integer division.
                c.Passcode = New String((From i In Enumerable.Range(0, p2.Length \ 2) Select ChrW(255 - Convert.ToByte(p2.Substring(i * 2, 2), 16))).ToArray)
                Dim exp = f.GetAt(Of Integer)(3)                        ''期限数を日付に()
                If exp > 0 Then c.Expiry = Date.MinValue.AddDays(exp - 1) ''有効期限　0なら永久有効
                l.Add(c)
                ' For a repeated ID, the index keeps the later row while the list holds both.
                d(c.ID) = c
            End While
        End Using
        List = l
        Index = d
    End Sub

    Public Shared Function FindCode(ByVal code As Integer) As Clerk
        Dim ret As Clerk = Nothing
        ' Before any Load the index is Nothing; the null-conditional call then yields Nothing,
        ' which If turns into False, so the lookup returns Nothing instead of throwing.
        If If(Index?.TryGetValue(code, ret), False) Then
            Return ret
        Else
            Return Nothing
        End If
    End Function

End Class
