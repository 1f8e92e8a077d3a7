''' <summary>
''' Holds the room course list read from the ROOMCOURSE.LST CSV file, and answers whether a course
''' is open at the current day and business time and for a given room type. Reload reads the file
''' again only when its write time changes or business-type selection is on, and it must run before
''' GetAll or FromCode, which read the shared list. Load fills column 10 into TypeNumber or PlanCD
''' depending on that setting, and splits column 11 into course data and the room type list used by
''' IsAvailableFor.
''' </summary>
Public Class RoomCourse
    Public ID As Integer
    Public Name As String
    Public Weekdays As Integer
    Public TimeFrom As Integer
    Public TimeTo As Integer
    Public InputTime As Boolean
    Public Selectable As Boolean
    Public MinTime As TimeSpan
    Public MaxTime As TimeSpan
    Public TimeStep As TimeSpan
    Public PlanCD As Integer

    Public CourseData As String
    Public RoomTypeData As String
    Public TypeNumber As Integer

    Private Shared Courses As List(Of RoomCourse)
    Private Shared TIMESTAMP As Date
    Public Const LSTFILE As String = ".\MAS\ROOMCOURSE.LST"
    Public Const MASTYPE As String = "ROOMCORS"

    Public Shared Sub Reload()
        Dim ts As Date = System.IO.File.GetLastWriteTime(LSTFILE)
        ' A missing file gives a very early write time, so the year test fails and Load still
        ' runs; the first call always loads because TIMESTAMP starts at its default value.
        If ts.Year > 2000 AndAlso ts = TIMESTAMP AndAlso My.Settings.SelectBusinessType = False Then
            Return
        End If

        Load()
        TIMESTAMP = ts
    End Sub

    Public Function IsEnabled() As Boolean
        Dim now As Date = Date.Now
        Dim nowmin As Integer = DataManager.GetInstance().GetBusinessTime()
        ' Bit n of Weekdays stands for DayOfWeek n: Sunday tests bit 1 and Saturday tests bit 64.
        ' Load sets every bit, so this test never rejects a loaded course.
        If (Weekdays And CInt(2 ^ now.DayOfWeek)) = 0 Then Return False

        If nowmin < TimeFrom Then Return False

        If nowmin > TimeTo AndAlso nowmin > TimeTo - 2400 Then Return False
        Return True
    End Function

    Public Shared Function GetAll() As IEnumerable(Of RoomCourse)
        Return Courses
    End Function

    Public Shared Function FromCode(code As Integer) As RoomCourse
        ' Returns Nothing when no course has the given ID.
        Return (From ct As RoomCourse In Courses Where ct.ID = code).FirstOrDefault
    End Function

    Private Shared Sub Load()
        Dim lst As New List(Of RoomCourse)
        Using csv As New CsvReader(Util.TryOpenFile(LSTFILE, 5))
            While csv.Read
                Dim ct As New RoomCourse
                ct.ID = csv.GetAt(Of Integer)(0)
                ct.Selectable = csv.GetAt(1) = "1"
                ct.Name = csv.GetAt(2)
                ct.TimeFrom = csv.GetAt(Of Integer)(3)
                ct.TimeTo = csv.GetAt(Of Integer)(4)
                ' Column 5 is not read.
                ct.Weekdays = Integer.MaxValue

                ct.InputTime = (csv.GetAt(6) = "1")
                ct.MinTime = Util.ParseMagicTimespan(csv.GetAt(7))
                ct.MaxTime = Util.ParseMagicTimespan(csv.GetAt(8))
                ct.TimeStep = Util.ParseMagicTimespan(csv.GetAt(9))

                If My.Settings.SelectBusinessType Then
                    ct.TypeNumber = csv.GetAt(Of Integer)(10)
                    ct.CourseData = ""
                    ct.RoomTypeData = ""
                Else
                    ct.PlanCD = csv.GetAt(Of Integer)(10)

                    Dim data As String = csv.GetAt(11)
                    ' Splits at the first "T": "1,2,T3,T5" gives CourseData "1,2" and RoomTypeData
                    ' "T3,T5".
                    If data.IndexOf("T") >= 0 Then
                        ct.CourseData = data.Substring(0, data.IndexOf("T")).TrimEnd(",")
                        ct.RoomTypeData = data.Substring(data.IndexOf("T"))
                    Else
                        ct.CourseData = data
                        ct.RoomTypeData = ""
                    End If
                End If

                lst.Add(ct)
            End While
        End Using

        ' The list is fully built before it replaces Courses, so readers never see a half-filled
        ' list.
        Courses = lst
    End Sub

    Public Function IsAvailableFor(type As Integer) As Boolean
        ' A course with no room type list is open to every type; otherwise IsAvailableFor(5) with
        ' "T3,T5" matches "T5" and returns True.
        If RoomTypeData = "" Then
            Return True
        End If

        Dim spe() As String
        spe = RoomTypeData.Split(",")

        If spe.Any(Function(s) s = "T" & type.ToString) Then
            Return True
        Else
            Return False
        End If

    End Function
End Class
