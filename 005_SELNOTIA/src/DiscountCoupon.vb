''' <summary>
''' Loads discount coupons from a CSV list file into a shared list and an index keyed by trimmed
''' code, reloading when the file's write time changes. FromID searches the list by ID, and FindCode
''' searches the index by code. Both collections start empty, so lookups made before Load return
''' Nothing.
''' </summary>
Public Class DiscountCoupon
    Public ID As Integer
    Public Name As String
    Public Code As String
    Public Expiry As Date
    Public PointsRequired As Integer '' * 10P

    Public Disabled As Boolean
    Public Remarks As String

    Public ReadOnly Property DispName As String
        Get
            ' A Remarks value of Nothing also compares equal to "" here, so the name is shown.
            If Remarks = "" Then
                Return Name
            Else
                Return Remarks
            End If
        End Get
    End Property

    Private Shared List As New List(Of DiscountCoupon)                  ''//不使用時もしくはエラー時に使用
    Private Shared Index As New Dictionary(Of String, DiscountCoupon)   ''//通常時に利用

    Private Shared TIMESTAMP As Date
    Public Const LSTFILE = ".\MAS\" & MASTYPE & ".LST"
    Public Const MASTYPE = "DISCOUNT"

    Public Shared Sub Reload()
        Dim time As Date = IO.File.GetLastWriteTime(LSTFILE)
        If time.Year <= 2000 OrElse time <> TIMESTAMP Then
            Load()
            TIMESTAMP = time
        End If
    End Sub

    Public Shared Sub Load()
        Dim l As New List(Of DiscountCoupon)
        Dim d As New Dictionary(Of String, DiscountCoupon)

        Using f = New CsvReader(Util.TryOpenFile(LSTFILE, 5))
            While f.Read
                Dim c As New DiscountCoupon
                c.ID = f.GetAt(Of Integer)(0)
                c.Name = f.GetAt(1)
                c.Code = f.GetAt(2).Trim
                ' An unparsable date leaves Expiry at Date.MinValue.
                Date.TryParse(f.GetAt(3), c.Expiry) '' YYYY/MM/DD
                c.PointsRequired = f.GetAt(Of Integer)(4)
                c.Disabled = (f.GetAt(5) = "1")
                c.Remarks = f.GetAt(6)
                l.Add(c)
                ' For a repeated code, the index keeps the later row.
                d(c.Code) = c
            End While
        End Using
        List = l
        Index = d
    End Sub

    Public Shared Function FromID(ByVal id As Integer) As DiscountCoupon
        Dim c As DiscountCoupon = Nothing
        ' With NonDiscountFromID set, this always returns Nothing; otherwise SingleOrDefault
        ' throws InvalidOperationException if two coupons share the ID.
        If Not My.Settings.NonDiscountFromID Then
            c = (From s As DiscountCoupon In List Where s.ID = id).SingleOrDefault
        End If

        Return c
    End Function

    Public Shared Function FindCode(ByVal code As String) As DiscountCoupon
        Dim ret As DiscountCoupon = Nothing
        ' Matching is exact and case-sensitive, and the argument is not trimmed the way stored
        ' codes are; a Nothing code makes TryGetValue throw ArgumentNullException.
        If Index.TryGetValue(code, ret) Then
            Return ret
        Else
            Return Nothing
        End If
    End Function

End Class
