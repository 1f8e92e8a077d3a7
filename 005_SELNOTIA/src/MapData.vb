' Describes room areas on a map: each entry holds a room number, a rectangle, a flag string and a
' room type read from CSV rows. MapData keeps one shared list that GetAll serves. Load fills it
' from ROOMMAP.LST, or MapDataEx.SetMapData swaps in one of the per-type lists that
' MapDataEx.Reload reads from files named ROOMMAP_ plus one character. MapDataEx.Load copies Min
' and Max from the matching RoomConfig, so rooms must be loaded first, and Reload must run before
' SetMapData.
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.VisualBasic.Devices

Public Class MapData
    Implements INotifyPropertyChanged
    Private Shared DataList As List(Of MapData)
    Private Shared TIMESTAMP As Date
    Public Const LSTFILE = ".\MAS\ROOMMAP.LST"
    Public Const MASTYPE = "CIMAP"
    Public Number As Integer
    Public Text As String ''not in file
    Public ReadOnly Property Caption As String
        Get
            Return Number.ToString
        End Get
    End Property
    Public Region As Rect
    Public Flags As String
    Public RoomType As Integer

    Public LastStat As PMHost.RoomStat ''not in file
    Public Min As Integer
    Public Max As Integer
    Private _IsActive As Boolean
    ''' <summary>
    ''' PropertyChanged is raised on every set, even when the value is unchanged.
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal value As Boolean)
            _IsActive = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsActive"))

        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Shared Sub Reload()
        Dim time As Date = IO.File.GetLastWriteTime(LSTFILE)
        If time.Year <= 2000 OrElse time <> TIMESTAMP Then
            Load()
            TIMESTAMP = time
        End If
    End Sub

    Public Shared Sub Load()
        Dim List As New List(Of MapData)
        ' Any read or parse error is logged and the rows read before it are kept, so a damaged
        ' file gives a shorter list instead of an exception.
        Try
            Using f = New CsvReader(Util.TryOpenFile(LSTFILE, 5))
                While f.Read
                    Dim m As New MapData
                    m.Number = f.GetAt(Of Integer)(0)
                    Dim x = f.GetAt(Of Integer)(1)
                    Dim y = f.GetAt(Of Integer)(2)
                    Dim w = f.GetAt(Of Integer)(3)
                    Dim h = f.GetAt(Of Integer)(4)
                    m.Region = New Rect(x, y, w, h)
                    m.Flags = f.GetAt(Of String)(5)
                    m.RoomType = f.GetAt(Of Integer)(6)
                    List.Add(m)
                End While
            End Using
        Catch ex As Exception
            Logger.WriteTrace("", ex.ToString)
        End Try
        DataList = List
    End Sub

    Public Shared Function GetAll() As IEnumerable(Of MapData)
        Return DataList
    End Function

    Public Shared Function GetAll(businesstype As Integer) As IEnumerable(Of MapData)
        ' businesstype is used as a position in RoomConfig's list, not matched against
        ' BusinessType. The room found there supplies the number to filter on, and the filtering
        ' runs only when the result is enumerated.
        Dim rc As RoomConfig = RoomConfig.GetAll()(businesstype)
        Return From mp As MapData In DataList Where mp.Number = CInt(rc.Number)
    End Function

    Public Function HasFlag(ByVal type As String) As Boolean
        ' This is a plain substring search: Flags "AB" gives True for both "B" and "AB", and a
        ' Nothing or empty Flags gives False.
        Return Flags <> "" AndAlso Flags.IndexOf(type) >= 0
    End Function

    Public Shared Sub SetMapData(ByVal list As List(Of MapData))
        DataList = list
    End Sub

End Class


Public Class MapDataEx

    Private Shared DataList As Dictionary(Of Integer, List(Of MapData))
    Private Shared TIMESTAMP As Date

    Public Shared Sub Reload()
        Dim files As String() = IO.Directory.GetFiles(".\MAS", "ROOMMAP_?.LST")
        Dim listdata As New Dictionary(Of Integer, List(Of MapData))
        Dim reloaded = False
        For Each file In files
            ' The key is the character before ".LST": for ROOMMAP_3.LST, Right gives "3.LST" and
            ' its first character, 3, becomes the key.
            Dim type = CInt(Microsoft.VisualBasic.Right(file, 5).Substring(0, 1))
            Dim mtime As Date = IO.File.GetLastWriteTime(file)
            ' Only the first listed file is compared, against the newest write time kept from the
            ' last load. Example: files stamped 10:00 and 11:00 leave TIMESTAMP at 11:00, so a
            ' first file stamped 10:00 does not match and every file is read again.
            If mtime.Year > 2000 AndAlso mtime = TIMESTAMP AndAlso Not reloaded Then
                Exit Sub
            End If
            reloaded = True
            listdata.Add(type, Load(file))
            If mtime > TIMESTAMP Then
                TIMESTAMP = mtime
            End If
        Next
        ' With no matching files, the map set becomes empty.
        DataList = listdata
    End Sub

    Public Shared Function Load(ByVal path As String) As List(Of MapData)
        Dim List As New List(Of MapData)
        Try
            Using f = New CsvReader(Util.TryOpenFile(path, 5))
                While f.Read
                    Dim m As New MapData
                    m.Number = f.GetAt(Of Integer)(0)
                    Dim x = f.GetAt(Of Integer)(1)
                    Dim y = f.GetAt(Of Integer)(2)
                    Dim w = f.GetAt(Of Integer)(3)
                    Dim h = f.GetAt(Of Integer)(4)
                    m.Region = New Rect(x, y, w, h)
                    m.Flags = f.GetAt(Of String)(5)
                    m.RoomType = f.GetAt(Of Integer)(6)

                    ' A room without a RoomConfig entry keeps Min and Max at 0.
                    Dim rc = RoomConfig.FromNumber(m.Number)
                    If rc IsNot Nothing Then
                        m.Min = rc.Min
                        m.Max = rc.Max
                    End If

                    List.Add(m)
                End While
            End Using
        Catch ex As Exception
            Logger.WriteTrace("", ex.ToString)
        End Try
        Return List
    End Function

    Public Shared Sub SetMapData(ByVal type As Integer)
        ' The list itself is handed to MapData, so both classes share it; a type with no file
        ' makes the indexer throw KeyNotFoundException.
        MapData.SetMapData(DataList(type))
    End Sub
End Class
