''' <summary>
''' Loads room types from ROOMTYPES.LST and keeps them in a shared list that GetAll returns; Reload
''' must run first. Each row's first three columns become ID, Name and PathData.
''' </summary>
Public Class RoomType
    Public ID As Integer
    Public Name As String
    Public PathData As String

    Private Shared AllTypes As List(Of RoomType)
    Private Shared TIMESTAMP As Date
    Public Const LSTFILE = ".\MAS\ROOMTYPES.LST"
    Public Const MASTYPE = "ROOMTYPE"

    Public Shared Sub Reload()
        Dim ts As Date = System.IO.File.GetLastWriteTime(LSTFILE)

        ' The file is read again only when its write time changes; a missing file always forces a
        ' load.
        If ts.Year > 2000 AndAlso ts = TIMESTAMP Then
            Return
        End If

        Load()

        TIMESTAMP = ts
    End Sub

    Public Shared Function GetAll() As IEnumerable(Of RoomType)
        Return AllTypes
    End Function

    Private Shared Sub Load()
        Dim lst As New List(Of RoomType)
        Using csv As New CsvReader(Util.TryOpenFile(LSTFILE, 5))
            csv.ColumnLimit = 3
            While csv.Read
                Dim rt As New RoomType
                rt.ID = csv.GetAt(Of Integer)(0)
                rt.Name = csv.GetAt(1)
                rt.PathData = csv.GetAt(2)

                lst.Add(rt)
            End While
        End Using

        AllTypes = lst
    End Sub

End Class
