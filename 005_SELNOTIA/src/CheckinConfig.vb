' Holds the check-in screen settings as shared fields loaded from a CSV list file, and uses them
' to answer time-restriction questions for members and guest types. Reload is the entry point: it
' delegates to CheckinConfigEx when the extended list exists, otherwise it calls Load only when
' the list's write time changes, and it swallows any failure so the last loaded values stay in
' place. Load maps each CSV row to fields by the row's first column. The three Check methods
' compare those fields with the business time from DataManager on one hhmm scale, where an end
' above 2400 marks a window that runs past midnight.
Imports System.IO
Public Class CheckinConfig

    ''' <summary>
    ''' InputGuestName is the only flag that defaults to True; the other fields start as False, zero
    ''' or Nothing until Load assigns them.
    ''' </summary>
    Public Shared InputGuestName As Boolean = True
    Public Shared GuestTypeName1 As String
    Public Shared GuestTypeName2 As String
    Public Shared GuestTypeName3 As String
    Public Shared GuestTypeName4 As String
    Public Shared UseGuestType1 As Boolean
    Public Shared UseGuestType2 As Boolean
    Public Shared UseGuestType3 As Boolean
    Public Shared UseGuestType4 As Boolean

    Public Shared OptionName1 As String
    Public Shared OptionName2 As String
    Public Shared OptionName3 As String
    Public Shared OptionName4 As String
    Public Shared UseOption1 As Boolean
    Public Shared UseOption2 As Boolean
    Public Shared UseOption3 As Boolean
    Public Shared UseOption4 As Boolean

    Public Shared InputNumOfGuest As Boolean
    Public Shared InputMember As Boolean
    Public Shared InputCoupon As Boolean
    Public Shared InputCourse As Boolean
    Public Shared InputOption As Boolean

    ''' <summary>
    ''' Age, start and end values come from the RTIME row; an age of 0 turns that restriction off in
    ''' CheckTimeRestriction.
    ''' </summary>
    Public Shared TimeRestrictionAge1 As Integer
    Public Shared TimeRestrictionEnd1 As Integer
    Public Shared TimeRestrictionStart1 As Integer
    Public Shared TimeRestrictionAge2 As Integer
    Public Shared TimeRestrictionEnd2 As Integer
    Public Shared TimeRestrictionStart2 As Integer
    ''' <summary>
    ''' Per guest type, 1 selects restriction set 1, 0 means none, and any other value selects set
    ''' 2; Load does not assign these.
    ''' </summary>
    Public Shared TimeRestrictionGest1 As Integer
    Public Shared TimeRestrictionGest2 As Integer
    Public Shared TimeRestrictionGest3 As Integer
    Public Shared TimeRestrictionGest4 As Integer
    Public Shared BusinessHoursFrom As Integer
    Public Shared BusinessHoursTo As Integer
    Public Shared Open24hours As Boolean
    Public Shared RoomMap As Boolean
    Public Shared ExitTimeHidden As Boolean
    Public Shared ApplyMemberOption1 As Boolean
    Public Shared ApplyMemberOption2 As Boolean
    Public Shared ApplyMemberOption3 As Boolean
    Public Shared ApplyMemberOption4 As Boolean

    ''' <summary>
    ''' These are the barred-window starts used by the Check methods, and Load does not assign them
    ''' either.
    ''' </summary>
    Public Shared TimeRestrictionCheckinStop1 As Integer
    Public Shared TimeRestrictionCheckinStop2 As Integer

    ''' <summary>
    ''' This is the write time of the list as last loaded; its default matches no real file time, so
    ''' the first Reload with the file present loads it.
    ''' </summary>
    Private Shared TIMESTAMP As DateTime

    Public Const LSTFILE As String = ".\MAS\CHECKIN.LST"
    Public Const MASTYPE As String = "CHECKIN"

    Public Shared Sub Reload()
        Try
            If File.Exists(".\MAS\CHECKIN_EX.LST") Then
                CheckinConfigEx.Reload()
            Else
                ' GetLastWriteTime gives a 1601 date for a missing file, so the year test forces a
                ' Load whose failure is swallowed below; TIMESTAMP changes only after Load
                ' returns, so a failed load is retried on the next call.
                Dim WriteTime As DateTime = File.GetLastWriteTime(LSTFILE)
                If WriteTime.Year <= 2000 OrElse WriteTime <> TIMESTAMP Then
                    Load()
                    TIMESTAMP = WriteTime
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    Public Shared Sub Load()
        ' Rows are handled one by one, so a field whose row is absent keeps its value from an
        ' earlier load, and a repeated row leaves the later row's values.
        Using csv As New CsvReader(Util.TryOpenFile(LSTFILE, 5))

            While csv.Read()
                '<Parameter Name>,<Available="1" | Unavailable="0">,<Restriction>

                Dim paramName As String = csv.GetAt(0)
                Dim available As String = csv.GetAt(1)

                ' Names match regardless of case, and several settings accept two spellings that
                ' jump to the same handler; an unmatched name reaches Continue While and is
                ' ignored.
                Select Case paramName.ToUpper()
                    Case "KKUBUN" : GoTo KKUBUN
                    Case "GTYPES" : GoTo KKUBUN
                    Case "NINZUU" : GoTo NINZUU
                    Case "GUESTS" : GoTo NINZUU
                    Case "WARIBIKI" : GoTo WARIBIKI
                    Case "COUPON" : GoTo WARIBIKI
                    Case "KAIIN" : GoTo KAIIN
                    Case "MEMBER" : GoTo KAIIN
                    Case "COURSE" : GoTo COURSE
                    Case "GNAME" : GoTo GNAME
                    Case "RTIME" : GoTo RTIME
                    Case "OPTION" : GoTo OPTIONS

                End Select

                Continue While

' Columns 1 to 4 hold guest type names, not a flag; a blank or missing column (GetAt returns an
' empty string past the end) turns that type off, so "GTYPES,Adult,Child" enables types 1 and 2
' only.
KKUBUN:         GuestTypeName1 = csv.GetAt(1).Trim
                UseGuestType1 = (GuestTypeName1 <> "")
                GuestTypeName2 = csv.GetAt(2).Trim
                UseGuestType2 = (GuestTypeName2 <> "")
                GuestTypeName3 = csv.GetAt(3).Trim
                UseGuestType3 = (GuestTypeName3 <> "")
                GuestTypeName4 = csv.GetAt(4).Trim
                UseGuestType4 = (GuestTypeName4 <> "")
                Continue While

' Only the exact text "1" enables an input; " 1" or "true" disables it.
NINZUU:         InputNumOfGuest = (available = "1")
                Continue While

WARIBIKI:       InputCoupon = (available = "1")
                Continue While

KAIIN:          InputMember = (available = "1")
                Continue While

COURSE:         InputCourse = (available = "1")
                Continue While

GNAME:          InputGuestName = (available = "1")
                Continue While

' TryParse writes 0 when it fails, so a blank or non-numeric column resets the value to 0 instead
' of keeping the old one.
RTIME:          Integer.TryParse(csv.GetAt(1), TimeRestrictionAge1)
                Integer.TryParse(csv.GetAt(2), TimeRestrictionStart1)
                Integer.TryParse(csv.GetAt(3), TimeRestrictionEnd1)
                Integer.TryParse(csv.GetAt(4), TimeRestrictionAge2)
                Integer.TryParse(csv.GetAt(5), TimeRestrictionStart2)
                Integer.TryParse(csv.GetAt(6), TimeRestrictionEnd2)
                Continue While

OPTIONS:
                OptionName1 = csv.GetAt(1).Trim
                UseOption1 = (OptionName1 <> "")
                OptionName2 = csv.GetAt(2).Trim
                UseOption2 = (OptionName2 <> "")
                OptionName3 = csv.GetAt(3).Trim
                UseOption3 = (OptionName3 <> "")
                OptionName4 = csv.GetAt(4).Trim
                UseOption4 = (OptionName4 <> "")
                ' InputOption is true when at least one of the four option names is non-blank.
                InputOption = (UseOption1 OrElse UseOption2 OrElse UseOption3 OrElse UseOption4)
                Continue While

            End While

        End Using
    End Sub

    ''' <summary>
    ''' Returns True when the member's age currently bars check-in, and records on the shared
    ''' check-in info whether an age limit applies and when it starts. An age of -1 returns False
    ''' before the check-in info is touched, so Limit and LimitTime keep their earlier values.
    ''' </summary>
    Public Shared Function CheckTimeRestriction(memberage As Integer) As Boolean

        Dim NowMinutes As Integer = DataManager.GetInstance().GetBusinessTime()
        If TimeRestrictionAge1 > 0 Then Logger.WriteTrace("Member",
                                                          "  Restriction age1 {0}, time {1:D4}～{2:D4}",
                                                          TimeRestrictionAge1, TimeRestrictionCheckinStop1, TimeRestrictionEnd1)
        If TimeRestrictionAge2 > 0 Then Logger.WriteTrace("Member",
                                                          "  Restriction age2 {0}, time {1:D4}～{2:D4}",
                                                          TimeRestrictionAge2, TimeRestrictionCheckinStop2, TimeRestrictionEnd2)

        If memberage = -1 Then Return False

        Dim checkininfo = DataManager.GetInstance().CheckinInfo()

        ' A restriction applies when the member is younger than its age; with an age field of 0,
        ' only negative ages other than -1 would qualify.
        If memberage < TimeRestrictionAge1 OrElse memberage < TimeRestrictionAge2 Then
            Dim st As New List(Of Integer)
            If memberage < TimeRestrictionAge1 Then st.Add(TimeRestrictionStart1)
            If memberage < TimeRestrictionAge2 Then st.Add(TimeRestrictionStart2)
            checkininfo.Limit = True
            Dim currentTimeStr As String = DateTime.Now.ToShortDateString()
            ' LimitTime is the earliest start among the restrictions that apply, on today's date.
            ' For example, 2200 and 2300 give 22:00. A start of 2400 or more falls on the next
            ' day.
            Dim timeval As Integer = st.ToArray().Min()
            checkininfo.LimitTime = DateTime.Parse(currentTimeStr).AddHours(timeval \ 100).AddMinutes(timeval Mod 100)
        Else
            checkininfo.Limit = False
            checkininfo.LimitTime = Nothing
        End If

        ' The barred window runs from CheckinStop1 to End1, not from Start1. With stop 2200 and
        ' end 2500, a business time of 2230 is barred, 0030 is barred because 30 is not above 100,
        ' and 2130 is allowed; a time already past 2400, such as 2430, takes the plain range test
        ' and is barred too.
        If TimeRestrictionAge1 > 0 AndAlso memberage < TimeRestrictionAge1 Then
            If NowMinutes < 2400 AndAlso TimeRestrictionEnd1 > 2400 Then
                If Not (NowMinutes < TimeRestrictionCheckinStop1 AndAlso NowMinutes > TimeRestrictionEnd1 - 2400) Then
                    Logger.WriteTrace("Member", "TimeRestricted Age1")
                    Return True
                End If
            ElseIf NowMinutes >= TimeRestrictionCheckinStop1 AndAlso NowMinutes <= TimeRestrictionEnd1 Then
                Logger.WriteTrace("Member", "TimeRestricted Age1")
                Return True
            End If
        End If
        ' The second restriction gets the same test, and either restriction alone is enough to
        ' bar.
        If TimeRestrictionAge2 > 0 AndAlso memberage < TimeRestrictionAge2 Then
            If NowMinutes < 2400 AndAlso TimeRestrictionEnd2 > 2400 Then
                If Not (NowMinutes < TimeRestrictionCheckinStop2 AndAlso NowMinutes > TimeRestrictionEnd2 - 2400) Then
                    Logger.WriteTrace("Member", "TimeRestricted Age2")
                    Return True
                End If
            ElseIf NowMinutes >= TimeRestrictionCheckinStop2 AndAlso NowMinutes <= TimeRestrictionEnd2 Then
                Logger.WriteTrace("Member", "TimeRestricted Age2")
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Maps guest types 1 to 4 to their configured restriction set; any other type gives 0.
    ''' </summary>
    Protected Shared Function GuestTypeToRestrictionType(guesttype As Integer) As Integer

        Select Case guesttype
            Case 1 : Return TimeRestrictionGest1
            Case 2 : Return TimeRestrictionGest2
            Case 3 : Return TimeRestrictionGest3
            Case 4 : Return TimeRestrictionGest4
            Case Else : Return 0
        End Select

    End Function

    ''' <summary>
    ''' Returns True when the guest type may check in now, which is the opposite sense of
    ''' CheckTimeRestriction. Set 0 always passes, set 1 uses the first times and any other value
    ''' the second. With stop 2200 and end 2500, 2100 passes, while 2300, 2430 and 0030 fail; 0030
    ''' fails because 30 is not above 100.
    ''' </summary>
    Public Shared Function CheckGuestRestriction(guesttype As Integer) As Boolean

        Dim restrictiontype = GuestTypeToRestrictionType(guesttype)
        If restrictiontype = 0 Then Return True

        Dim NowMinutes As Integer = DataManager.GetInstance().GetBusinessTime()
        If restrictiontype = 1 Then
            Return (TimeRestrictionCheckinStop1 > NowMinutes OrElse NowMinutes > TimeRestrictionEnd1) AndAlso NowMinutes > TimeRestrictionEnd1 - 2400
        Else
            Return (TimeRestrictionCheckinStop2 > NowMinutes OrElse NowMinutes > TimeRestrictionEnd2) AndAlso NowMinutes > TimeRestrictionEnd2 - 2400
        End If

    End Function

    ''' <summary>
    ''' Gives the start of the guest type's restriction set, and 9959 when none applies, a value
    ''' above any hhmm start under 100 hours.
    ''' </summary>
    Public Shared Function CheckGuestTimeLimit(guesttype As Integer) As Integer

        Dim restrictiontype = GuestTypeToRestrictionType(guesttype)
        If restrictiontype = 0 Then Return 9959 ' 指定なしは早い方が早いチェックイン

        If restrictiontype = 1 Then
            Return TimeRestrictionStart1
        Else
            Return TimeRestrictionStart2
        End If

    End Function

End Class
