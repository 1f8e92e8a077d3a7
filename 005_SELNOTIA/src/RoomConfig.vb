''' <summary>
''' Holds check-in rooms read from a CSV list file into a shared list, with lookups by ID, by ID and
''' business type, and by number. Reload re-reads the file when its write time changes, and on every
''' call while the SelectBusinessType setting is on. Only while that setting is on are the type
''' number and business type columns read; otherwise they stay 0 and 1.
''' </summary>
Public Class RoomConfig
    Public ID As Integer
    Public Number As String
    Public Name As String
    Public Min As Integer
    Public Max As Integer

    Public TypeNumber As Integer
    Public BusinessType As Integer = 1

    Private Shared Rooms As List(Of RoomConfig)
    Private Shared TIMESTAMP As Date
    Public Const LSTFILE = ".\MAS\CHECKINROOMS.LST"
    Public Const MASTYPE = "CIROOMS"

    Public Shared Sub Reload()
        Dim time As Date = IO.File.GetLastWriteTime(LSTFILE)
        If time.Year <= 2000 OrElse time <> TIMESTAMP OrElse My.Settings.SelectBusinessType Then
            Load()
            TIMESTAMP = time
        End If
    End Sub

    Public Shared Sub Load()
        Dim l As New List(Of RoomConfig)

        Using f = New CsvReader(Util.TryOpenFile(LSTFILE, 5))
            While f.Read
                Dim r As New RoomConfig
                r.ID = f.GetAt(Of Integer)(0)
                r.Number = f.GetAt(1)
                r.Name = f.GetAt(2)
                r.Min = f.GetAt(Of Integer)(3)
                r.Max = f.GetAt(Of Integer)(4)
                If My.Settings.SelectBusinessType Then
                    r.TypeNumber = f.GetAt(Of Integer)(5)
                    r.BusinessType = f.GetAt(Of Integer)(6)
                End If
                l.Add(r)
            End While
        End Using
        Rooms = l
    End Sub

    Public Shared Function GetAll() As IEnumerable(Of RoomConfig)
        Return Rooms
    End Function

    Public Shared Function FromCode(ByVal code As Integer) As RoomConfig
        Return (From r As RoomConfig In Rooms Where r.ID = code).FirstOrDefault
    End Function

    Public Shared Function FromCode(ByVal code As Integer, ByVal businesstype As Integer) As RoomConfig
        Return (From r As RoomConfig In Rooms Where r.ID = code AndAlso r.BusinessType = businesstype).FirstOrDefault
    End Function
    Public Shared Function FromNumber(ByVal number As Integer) As RoomConfig
        ' Number is a string converted with CInt for each row, so a non-numeric number throws
        ' InvalidCastException during the search; the first match wins.
        Return (From r As RoomConfig In Rooms Where CInt(r.Number) = number).FirstOrDefault
    End Function

    Public Shared Function GeTypeNumber(number As Integer) As Integer
        ' When no room has this number, FirstOrDefault gives Nothing and reading TypeNumber throws
        ' NullReferenceException.
        Return (From r As RoomConfig In Rooms Where CInt(r.Number) = number).FirstOrDefault.TypeNumber
    End Function

End Class
