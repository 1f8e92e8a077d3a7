' Keeps in-memory snapshots of the room list, the guest list with an IC-card index, and the
' business date, loaded from files in Config.WorkPath. The shared constructor reads the date
' before the rooms, because booking times in ROOMEX.LST are offsets from that date. A
' FileSystemWatcher reloads each snapshot when its file changes or is renamed into place. Each
' reader builds fresh collections and then replaces the shared reference, so GetAll and
' QueryICCard see either the old snapshot or the new one. A failed or malformed read leaves the
' previous data in place.
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class RoomManager

    Private Shared RoomList As List(Of RoomStat) = New List(Of RoomStat)

    ' 客情報 
    Private Shared GuestList As List(Of GuestInfo) = New List(Of GuestInfo)

    ''' <summary>
    ''' Keyed by the IC card UID. Only guests with a non-empty UID are added.
    ''' </summary>
    Private Shared GuestICIndex As Dictionary(Of String, GuestInfo) = New Dictionary(Of String, GuestInfo)

    Private Shared Watcher As FileSystemWatcher

    Private Shared BusinessDate As DateTime

    ' ROOMEX.LST を読む
    Private Shared ReadRoomEx As Boolean

    Shared Sub New()

        ' Watcher events arrive on thread-pool threads, so reloads can run while service calls are
        ' reading the lists; this is why readers swap references rather than edit the lists in
        ' place.
        Watcher = New FileSystemWatcher(Config.WorkPath)
        AddHandler Watcher.Changed, AddressOf WatchEvent
        AddHandler Watcher.Renamed, AddressOf WatchEvent
        Watcher.EnableRaisingEvents = True

        ' Must run before ReadRoomInfo, which adds booking times to BusinessDate.
        ReadBusinessDate()

        ReadRoomInfo()
        ReadGuestInfo()
    End Sub

    Private Shared Sub WatchEvent(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        ' Waits 100 ms before reading, so a file still being written is less likely to be read
        ' half-done.
        System.Threading.Thread.Sleep(100)
        ' The name is upper-cased, so letter case does not matter. For Renamed events, Name is the
        ' new name, so a file written elsewhere and renamed into place also triggers a reload.
        Select Case e.Name.ToUpper()
            Case "ROOMEX.LST"
                ' The flag is set here and never cleared. From now on ROOMEX.LST is the only
                ' source, and changes to ROOM.LST are ignored.
                ReadRoomEx = True
                ReadRoomInfo()
            Case "ROOM.LST"
                If ReadRoomEx = False Then
                    ReadRoomInfo()
                End If
            Case "VISITOR.XML"
                ReadGuestInfo()

            Case "DATE"
                ReadBusinessDate()

            Case Else

        End Select
    End Sub

    Public Shared Sub ReadRoomInfo()
        Dim sr As StreamReader = Nothing
        Dim line As String = Nothing
        Dim counter As Integer
        Dim list As List(Of RoomStat) = New List(Of RoomStat)
        Try
            ' Up to three open attempts, 100 ms apart. If all of them fail, sr stays Nothing and
            ' RoomList is left unchanged.
            For i As Integer = 1 To 3
                Try
                    sr = New StreamReader(New FileStream(Path.Combine(Config.WorkPath, If(ReadRoomEx, "ROOMEX.LST", "ROOM.LST")), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), System.Text.Encoding.Default, False)
                    Exit For
                Catch ioexp As IOException
                    If sr IsNot Nothing Then
                        sr.Close()
                        sr = Nothing
                    End If
                    System.Threading.Thread.Sleep(100)
                End Try
            Next
            ' A parse error on any line jumps to the Catch before the swap, so the whole file is
            ' discarded and the previous RoomList stays.
            If sr IsNot Nothing Then
                line = sr.ReadLine()
                ' Reading stops at end of file or at a line consisting only of "#".
                While line IsNot Nothing And line <> "#"
                    Dim fields As String() = line.Split(","c)
                    counter += 1
                    Dim stat As RoomStat = New RoomStat()
                    ' Code is the 1-based position of the line in the file, not the room number.
                    stat.Code = counter
                    stat.Number = Integer.Parse(fields(0))
                    stat.Status = Integer.Parse(fields(1))

                    ' 予約情報
                    If ReadRoomEx Then
                        ' Example ROOMEX line "305,0,1,1845": Number 305, Status 0, Booking True,
                        ' and BookingTime = BusinessDate + 18h45m. Any third field other than 1
                        ' means not booked.
                        stat.Booking = Int32.Parse(fields(2)) = 1
                        If stat.Booking Then
                            stat.BookingTime = BusinessDate + New TimeSpan(Integer.Parse(fields(3).Substring(0, 2)), Integer.Parse(fields(3).Substring(2, 2)), 0)
                        End If
                    End If

                    list.Add(stat)
                    line = sr.ReadLine()
                End While
            End If

            ' Atomic Swap
            If sr IsNot Nothing Then RoomList = list
        Catch ioex As IOException

        Catch exp As Exception
        Finally
            If sr IsNot Nothing Then
                sr.Close()
            End If
        End Try
    End Sub

    Public Shared Function GetAll() As RoomStat()
        ' Returns a copy, so callers cannot change the shared list.
        Return RoomList.ToArray()
    End Function

    Private Shared Sub ReadGuestInfo()
        Dim xmlPath As String = Path.Combine(Config.WorkPath, "visitor.xml")
        Dim XmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver, external DTDs and entities are not fetched while loading.
        XmlDoc.XmlResolver = Nothing
        If File.Exists(xmlPath) Then
            Try
                ' Up to three attempts, each preceded by a 100 ms pause. Only IOException is
                ' retried; other errors fall to the outer Catch, which drops the reload.
                For i As Integer = 1 To 3
                    Try
                        System.Threading.Thread.Sleep(100)
                        Using fs As FileStream = New FileStream(xmlPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            XmlDoc.Load(fs)
                        End Using
                        Exit For
                    Catch exp As IOException
                    End Try
                Next
                ' If every load failed, the document has no root and the existing lists are kept.
                If XmlDoc.DocumentElement Is Nothing Then Exit Sub

                Dim list As List(Of GuestInfo) = New List(Of GuestInfo)()
                Dim icIndex As Dictionary(Of String, GuestInfo) = New Dictionary(Of String, GuestInfo)

                For Each node As XmlNode In XmlDoc.SelectNodes("/VisitorList/Visitor")
                    Dim gi As GuestInfo

                    ' Code and Name must be present; a missing one throws, and the outer Catch
                    ' drops the whole reload. UID is optional through the ?. operator.
                    gi = New GuestInfo() With {
                        .Code = node.Attributes("Code").Value,
                        .GuestName = node.Attributes("Name").Value,
                        .ICCardID = node.Attributes("UID")?.Value
                    }
                    list.Add(gi)
                    ' In VB, Nothing <> "" is False, so a missing UID is skipped as well as an
                    ' empty one. If a UID appears twice, the later guest wins.
                    If gi.ICCardID <> "" Then
                        icIndex(gi.ICCardID) = gi
                    End If

                Next
                ' Atomic Swap
                GuestList = list
                GuestICIndex = icIndex
            Catch exp As Exception
            End Try
        End If

    End Sub

    Public Shared Function QueryICCard(ByVal iccardid As String) As GuestInfo
        Dim gi As GuestInfo = Nothing
        ' An exact, case-sensitive key match. An unknown card returns Nothing.
        If GuestICIndex.TryGetValue(iccardid, gi) Then
            Return gi
        End If
        Return Nothing
    End Function

    Private Shared Sub ReadBusinessDate()
        If File.Exists(Path.Combine(Config.WorkPath, "DATE")) Then

            Dim sr As StreamReader = Nothing
            Try
                Try
                    ' Only one open attempt, unlike the room and guest readers. If it or
                    ' Date.Parse (current culture, first line) fails, BusinessDate keeps its
                    ' previous value, which is DateTime.MinValue if never read.
                    sr = New StreamReader(New FileStream(Path.Combine(Config.WorkPath, "DATE"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Encoding.Default, False)
                Catch ioexp As IOException
                    If sr IsNot Nothing Then
                        sr.Close()
                        sr = Nothing
                    End If
                    System.Threading.Thread.Sleep(100)
                End Try
                If sr IsNot Nothing Then
                    BusinessDate = Date.Parse(sr.ReadLine())
                End If
            Catch ioexp As IOException
            Catch exp As Exception
            Finally
                If sr IsNot Nothing Then
                    sr.Close()
                End If
            End Try
        End If
    End Sub

    Public Shared Function GetBusinessDate() As DateTime
        Return BusinessDate
    End Function
End Class
