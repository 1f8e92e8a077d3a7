''' <summary>
''' Holds check-in settings for each numbered type, read from a CSV list file into a shared
''' dictionary keyed by the type number in each row's first column. Reload compares the file's last
''' write time with the time stored after the previous load and calls Load only when the time
''' changed or looks invalid. Load builds a fresh dictionary, swaps it in, and then refreshes the
''' per-type room maps through MapDataEx.Reload. SetConfig copies one type's values into the shared
''' CheckinConfig members. Load must have run before GetCheckinConfig, GetTypeNumAll, GetTypeCount
''' or SetConfig, because each of them reads the dictionary.
''' </summary>
Public Class CheckinConfigEx
    Private Shared TIMESTAMP As Date
    Private Shared CheckinConfigs As Dictionary(Of Integer, CheckinConfigEx)
    Public Const LSTFILE = ".\MAS\" & MASTYPE & ".LST"
    Public Const MASTYPE = "CHECKIN_EX"

    Public GuestTypeName1 As String
    Public GuestTypeName2 As String
    Public GuestTypeName3 As String
    Public GuestTypeName4 As String
    ''' <summary>
    ''' Load does not read each Use flag from its own column; it sets the flag from whether the
    ''' matching name is non-empty after trimming.
    ''' </summary>
    Public UseGuestType1 As Boolean
    Public UseGuestType2 As Boolean
    Public UseGuestType3 As Boolean
    Public UseGuestType4 As Boolean
    Public OptionName1 As String
    Public OptionName2 As String
    Public OptionName3 As String
    Public OptionName4 As String
    Public UseOption1 As Boolean
    Public UseOption2 As Boolean
    Public UseOption3 As Boolean
    Public UseOption4 As Boolean

    ''' <summary>
    ''' Each Input flag is True only when its column holds exactly "1", except InputOption, which
    ''' Load sets True when any of the four option names is set.
    ''' </summary>
    Public InputNumOfGuest As Boolean
    Public InputMember As Boolean
    Public InputCoupon As Boolean
    Public InputCourse As Boolean
    Public InputGuestName As Boolean = True ''//テーブル側で不正入力防止をしているため一律入力する
    Public InputOption As Boolean

    ''' <summary>
    ''' These values are stored exactly as parsed; a blank or non-numeric cell leaves 0 because
    ''' Integer.TryParse writes 0 on failure.
    ''' </summary>
    Public TimeRestrictionAge1 As Integer
    Public TimeRestrictionEnd1 As Integer
    Public TimeRestrictionStart1 As Integer
    Public TimeRestrictionAge2 As Integer
    Public TimeRestrictionEnd2 As Integer
    Public TimeRestrictionStart2 As Integer

    Public TimeRestrictionGest1 As Integer
    Public TimeRestrictionGest2 As Integer
    Public TimeRestrictionGest3 As Integer
    Public TimeRestrictionGest4 As Integer

    Public BusinessHoursFrom As Integer
    Public BusinessHoursTo As Integer
    Public Open24hours As Boolean
    Public RoomMap As Boolean

    Public ExitTimeHidden As Boolean
    Public ApplyMemberOption1 As Boolean
    Public ApplyMemberOption2 As Boolean
    Public ApplyMemberOption3 As Boolean
    Public ApplyMemberOption4 As Boolean

    Public TimeRestrictionCheckinStop1 As Integer
    Public TimeRestrictionCheckinStop2 As Integer

    Public Shared Sub Reload()
        ' GetLastWriteTime reports a year-1601 time for a missing file, so the year check forces a
        ' load in that case; TIMESTAMP starts at Date.MinValue, so the first call always loads.
        Dim time As Date = IO.File.GetLastWriteTime(LSTFILE)
        If time.Year <= 2000 OrElse time <> TIMESTAMP Then
            Load()
            ' The stamp is stored only after Load returns, so a load that throws keeps the old
            ' stamp and the next Reload tries again.
            TIMESTAMP = time
        End If
    End Sub

    Public Shared Sub Load()
        Dim d As New Dictionary(Of Integer, CheckinConfigEx)

        ' Columns are fixed positions: 0 is the type, 1 and 2 are not read, and 3 to 36 map to the
        ' fields in order.
        Using f = New CsvReader(Util.TryOpenFile(LSTFILE, 5))
            While f.Read
                Dim s As New CheckinConfigEx
                Dim n As Integer
                ' A non-numeric type cell leaves n at 0, so that row is stored under key 0.
                Integer.TryParse(f.GetAt(0), n) '//TYPE
                s.GuestTypeName1 = f.GetAt(3).Trim
                s.UseGuestType1 = s.GuestTypeName1 <> ""
                s.GuestTypeName2 = f.GetAt(4).Trim
                s.UseGuestType2 = s.GuestTypeName2 <> ""
                s.GuestTypeName3 = f.GetAt(5).Trim
                s.UseGuestType3 = s.GuestTypeName3 <> ""
                s.GuestTypeName4 = f.GetAt(6).Trim
                s.UseGuestType4 = s.GuestTypeName4 <> ""
                s.InputNumOfGuest = (f.GetAt(7) = "1")
                s.InputCoupon = (f.GetAt(8) = "1")
                s.InputMember = (f.GetAt(9) = "1")
                s.InputCourse = (f.GetAt(10) = "1")
                s.InputGuestName = (f.GetAt(11) = "1")
                s.OptionName1 = f.GetAt(12).Trim
                s.UseOption1 = s.OptionName1 <> ""
                s.OptionName2 = f.GetAt(13).Trim
                s.UseOption2 = s.OptionName2 <> ""
                s.OptionName3 = f.GetAt(14).Trim
                s.UseOption3 = s.OptionName3 <> ""
                s.OptionName4 = f.GetAt(15).Trim
                s.UseOption4 = s.OptionName4 <> ""
                ' Example: if only OptionName3 is set, UseOption3 is True and therefore
                ' InputOption is True.
                s.InputOption = s.UseOption1 OrElse s.UseOption2 OrElse s.UseOption3 OrElse s.UseOption4
                Integer.TryParse(f.GetAt(16), s.TimeRestrictionAge1)
                Integer.TryParse(f.GetAt(17), s.TimeRestrictionStart1)
                Integer.TryParse(f.GetAt(18), s.TimeRestrictionEnd1)
                Integer.TryParse(f.GetAt(19), s.TimeRestrictionAge2)
                Integer.TryParse(f.GetAt(20), s.TimeRestrictionStart2)
                Integer.TryParse(f.GetAt(21), s.TimeRestrictionEnd2)

                Integer.TryParse(f.GetAt(22), s.TimeRestrictionGest1)
                Integer.TryParse(f.GetAt(23), s.TimeRestrictionGest2)
                Integer.TryParse(f.GetAt(24), s.TimeRestrictionGest3)
                Integer.TryParse(f.GetAt(25), s.TimeRestrictionGest4)
                Integer.TryParse(f.GetAt(26), s.BusinessHoursFrom)
                Integer.TryParse(f.GetAt(27), s.BusinessHoursTo)
                s.Open24hours = (f.GetAt(28) = "1")
                s.RoomMap = (f.GetAt(29) = "1")
                s.ExitTimeHidden = (f.GetAt(30) = "1")
                s.ApplyMemberOption1 = (f.GetAt(31) = "1")
                s.ApplyMemberOption2 = (f.GetAt(32) = "1")
                s.ApplyMemberOption3 = (f.GetAt(33) = "1")
                s.ApplyMemberOption4 = (f.GetAt(34) = "1")
                Integer.TryParse(f.GetAt(35), s.TimeRestrictionCheckinStop1)
                Integer.TryParse(f.GetAt(36), s.TimeRestrictionCheckinStop2)

                ' Add throws ArgumentException on a repeated type number, which ends the load
                ' before the swap below and keeps the previous dictionary.
                d.Add(n, s)
            End While
        End Using
        ' One assignment replaces the old dictionary, so readers never see a half-filled set.
        CheckinConfigs = d
        MapDataEx.Reload()
    End Sub

    Public Shared Function GetCheckinConfig(ByVal type As Integer) As CheckinConfigEx
        ' Unknown types fall back to type 1: with keys 1 and 3, a request for 2 returns type 1's
        ' settings; if key 1 is also absent, the indexer throws KeyNotFoundException.
        Dim num As Integer = If(CheckinConfigs.ContainsKey(type), type, 1)
        Return CheckinConfigs(num)
    End Function

    Public Shared Function GetTypeNumAll() As Integer()
        ' The upper bound is Count - 1, so an empty dictionary gives a zero-length array; the
        ' order follows the dictionary's key enumeration.
        Dim ret(CheckinConfigs.Keys.Count - 1) As Integer
        CheckinConfigs.Keys.CopyTo(ret, 0)
        Return ret
    End Function

    Public Shared Function GetTypeCount() As Integer
        Return CheckinConfigs.Count
    End Function

    Public Shared Sub SetConfig(ByVal type As Integer)
        ' The lookup goes through GetCheckinConfig, so an unknown type copies type 1's values.
        Dim ce = CheckinConfigEx.GetCheckinConfig(type)
        ' Fields are copied one by one. A new field must be read in Load and copied here, or
        ' CheckinConfig keeps its previous value.
        CheckinConfig.GuestTypeName1 = ce.GuestTypeName1
        CheckinConfig.GuestTypeName2 = ce.GuestTypeName2
        CheckinConfig.GuestTypeName3 = ce.GuestTypeName3
        CheckinConfig.GuestTypeName4 = ce.GuestTypeName4
        CheckinConfig.UseGuestType1 = ce.UseGuestType1
        CheckinConfig.UseGuestType2 = ce.UseGuestType2
        CheckinConfig.UseGuestType3 = ce.UseGuestType3
        CheckinConfig.UseGuestType4 = ce.UseGuestType4
        CheckinConfig.OptionName1 = ce.OptionName1
        CheckinConfig.OptionName2 = ce.OptionName2
        CheckinConfig.OptionName3 = ce.OptionName3
        CheckinConfig.OptionName4 = ce.OptionName4
        CheckinConfig.UseOption1 = ce.UseOption1
        CheckinConfig.UseOption2 = ce.UseOption2
        CheckinConfig.UseOption3 = ce.UseOption3
        CheckinConfig.UseOption4 = ce.UseOption4

        CheckinConfig.InputNumOfGuest = ce.InputNumOfGuest
        CheckinConfig.InputMember = ce.InputMember
        CheckinConfig.InputCoupon = ce.InputCoupon
        CheckinConfig.InputCourse = ce.InputCourse
        CheckinConfig.InputGuestName = ce.InputGuestName
        CheckinConfig.InputOption = ce.InputOption
        CheckinConfig.TimeRestrictionAge1 = ce.TimeRestrictionAge1
        CheckinConfig.TimeRestrictionEnd1 = ce.TimeRestrictionEnd1
        CheckinConfig.TimeRestrictionStart1 = ce.TimeRestrictionStart1
        CheckinConfig.TimeRestrictionAge2 = ce.TimeRestrictionAge2
        CheckinConfig.TimeRestrictionEnd2 = ce.TimeRestrictionEnd2
        CheckinConfig.TimeRestrictionStart2 = ce.TimeRestrictionStart2

        CheckinConfig.TimeRestrictionGest1 = ce.TimeRestrictionGest1
        CheckinConfig.TimeRestrictionGest2 = ce.TimeRestrictionGest2
        CheckinConfig.TimeRestrictionGest3 = ce.TimeRestrictionGest3
        CheckinConfig.TimeRestrictionGest4 = ce.TimeRestrictionGest4

        CheckinConfig.BusinessHoursFrom = ce.BusinessHoursFrom
        CheckinConfig.BusinessHoursTo = ce.BusinessHoursTo
        CheckinConfig.Open24hours = ce.Open24hours
        CheckinConfig.RoomMap = ce.RoomMap

        CheckinConfig.ExitTimeHidden = ce.ExitTimeHidden
        CheckinConfig.ApplyMemberOption1 = ce.ApplyMemberOption1
        CheckinConfig.ApplyMemberOption2 = ce.ApplyMemberOption2
        CheckinConfig.ApplyMemberOption3 = ce.ApplyMemberOption3
        CheckinConfig.ApplyMemberOption4 = ce.ApplyMemberOption4
        CheckinConfig.TimeRestrictionCheckinStop1 = ce.TimeRestrictionCheckinStop1
        CheckinConfig.TimeRestrictionCheckinStop2 = ce.TimeRestrictionCheckinStop2
    End Sub
End Class
