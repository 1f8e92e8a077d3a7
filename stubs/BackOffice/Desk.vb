' 店舗バックオフィス(ホストシステム)の代わり: 部屋・会員・商品・クーポン・伝票・端末の状態と、要求ごとの応答。
Imports System.Text

''' <summary>
''' ret ファイルの中身: ResultCode, Description と Data (平らな項目か、GuestNN / RoomNNNN のブロック)。
''' </summary>
Public Class Answer
    ''' <summary>
    ''' Code is 0 only for Answer.Ok(); every error answer carries one of Desk's ERROR_ constants
    ''' with a Japanese message.
    ''' </summary>
    Public Code As Integer
    Public Message As String
    ''' <summary>
    ''' Data is a list of pairs, not a dictionary, so items keep the order they were added in and a
    ''' key can repeat.
    ''' </summary>
    Public Data As New List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Blocks holds named groups such as Guest01 or Room0012, each with its own item list;
    ''' RequestCheckout and GetRoomStatus fill it when they answer for several rooms at once.
    ''' </summary>
    Public Blocks As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))

    Public Sub New(ByVal code As Integer, ByVal message As String)
        Me.Code = code
        Me.Message = message
    End Sub

    Public Shared Function Ok() As Answer
        Return New Answer(0, "正常終了")
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string and a Boolean into "True" or "False", so
    ''' callers can pass integers, Booleans or strings directly.
    ''' </summary>
    Public Sub Add(ByVal key As String, ByVal value As Object)
        Data.Add(New KeyValuePair(Of String, String)(key, Convert.ToString(value)))
    End Sub
End Class

Public Class Course
    Public ID As Integer
    Public Name As String
    Public Minutes As Integer
    Public Price As Integer
End Class

Public Class Member
    Public Code As String
    Public Name As String
    Public Gender As Integer
    Public Age As Integer
    Public Points As Integer
    Public Expires As Date
    Public UID As String
End Class

Public Class Item
    Public Code As String
    Public Name As String
    Public Price As Integer
    Public Kind As String
End Class

Public Class Coupon
    Public ID As String
    Public Code As Integer
    Public QR As String
    Public Name As String
    Public Discount As Integer
    Public Expires As Date
End Class

Public Class RoomItem
    Public Item As Item
    Public Amount As Integer
    Public Time As DateTime
End Class

Public Class Room
    Public No As Integer
    Public Name As String
    Public ExtendPrice As Integer
    Public Occupied As Boolean
    ''' <summary>
    ''' LockedBy holds the terminal ID that reserved the room through RequestCheckin, and 0 when no
    ''' terminal holds it; Occupy and Vacate both reset it to 0.
    ''' </summary>
    Public LockedBy As Integer
    Public Member As Member
    Public GuestName As String
    Public Course As Course
    Public Minutes As Integer
    Public Checkin As DateTime
    ''' <summary>
    ''' There are four head counts, one per guest type at index 0 to 3, and RoomAnswer, GetRoomInfo,
    ''' RoomStatus, ReceptionJoin and ReceptionLeave all read indexes 0 to 3.
    ''' </summary>
    Public Guests(3) As Integer
    Public Items As New List(Of RoomItem)
    ''' <summary>
    ''' Occupy copies this from NextGuestID. Reception puts it in the QR text, so it tells one stay
    ''' in a room apart from the next.
    ''' </summary>
    Public GuestID As Integer
    ''' <summary>
    ''' A non-empty code makes RoomStatus report AycdType 1 and an AycdEndTime.
    ''' </summary>
    Public AycdItemCode As String = ""

    ''' <summary>
    ''' Vacate keeps No, Name, ExtendPrice, Checkin and GuestID. It gives Guests a new array because
    ''' Occupy stores the caller's array by reference.
    ''' </summary>
    Public Sub Vacate()
        Occupied = False
        LockedBy = 0
        Member = Nothing
        GuestName = ""
        Course = Nothing
        Minutes = 0
        Guests = New Integer(3) {}
        Items.Clear()
        AycdItemCode = ""
    End Sub
End Class

''' <summary>
''' 精算中の内容(端末ごと): 部屋ごとの料金計算結果。
''' </summary>
Public Class Bill
    Public Room As Room
    Public Staying As Integer
    Public AmountRoom As Integer
    Public AmountFood As Integer
    Public AmountOther As Integer
    Public Discount As Integer
    Public PointsToUse As Integer
    Public Coupon As Coupon
    Public Member As Member

    Public ReadOnly Property Total As Integer
        Get
            Return AmountRoom + AmountFood + AmountOther
        End Get
    End Property
    ''' <summary>
    ''' Charge is Total minus the coupon discount and the points used. MakeBill caps both, so Charge
    ''' stays at zero or above.
    ''' </summary>
    Public ReadOnly Property Charge As Integer
        Get
            Return Total - Discount - PointsToUse
        End Get
    End Property
    Public ReadOnly Property Tax As Integer
        Get
            ' This is the tax already included at 10%, using integer division. For a charge of
            ' 3300 it gives 33000 \ 110 = 300, and for 1099 it gives 10990 \ 110 = 99.
            Return Charge * 10 \ 110
        End Get
    End Property
    Public ReadOnly Property Gained As Integer
        Get
            ' A member earns one point for each full 100 of Charge. A charge of 2550 earns 25
            ' points, and a bill with no member earns 0.
            Return If(Member Is Nothing, 0, Charge \ 100)
        End Get
    End Property
End Class

Public Class Checkout
    ''' <summary>
    ''' A checkout has one Bill for each room being settled. BeginCheckout and Checkout create one,
    ''' and RequestCheckout creates one for each room the card matches.
    ''' </summary>
    Public Bills As New List(Of Bill)
    ''' <summary>
    ''' Settle sets Paid. Payment and CommitCheckout refuse a paid checkout, and "cof" accepts only
    ''' a paid one.
    ''' </summary>
    Public Paid As Boolean
End Class

Public Class Slip
    Public No As Integer
    Public Amount As Integer
    Public Tax As Integer
    Public GuestName As String
    Public Issued As Boolean
End Class

Public Class TerminalState
    ''' <summary>
    ''' Cash is the running cash total for the terminal. Cash settlements and TvEntrySales add to
    ''' it, and DepositAndWithdrawal moves it up or down.
    ''' </summary>
    Public Cash As Integer
    Public Closed As Boolean
    ''' <summary>
    ''' TerminalStatus writes this field, and no other code here reads it.
    ''' </summary>
    Public Status As String = ""
End Class

Public Class Desk
    ' 呼び出し側(PMHost)と同じ意味の結果コード
    Const ERROR_UNREGISTERED_CARD = 1
    Const ERROR_ROOM_UNAVAILABLE = 2
    Const ERROR_INVALID_CARD = 4
    Const ERROR_COUPON_ERROR = 6
    Const ERROR_REQUIRED = 12
    Const ERROR_ORDER_INVALID_DETAIL = 30
    ' このバックオフィス独自の結果コード
    Const ERROR_NO_CHECKOUT = 40
    Const ERROR_AMOUNT_MISMATCH = 41
    Const ERROR_ALREADY_ISSUED = 42
    Const ERROR_SHORT_OF_CASH = 43
    Const ERROR_CLOSED = 44

    Private ReadOnly WorkPath As String
    ''' <summary>
    ''' Code page 932 is Shift_JIS. It is used for the master .LST files, the KAIKEI receipt text
    ''' and the reception slips.
    ''' </summary>
    Private ReadOnly SJIS As Encoding = Encoding.GetEncoding(932)
    Private ReadOnly Data As XmlDocument
    Private StoreName As String
    Private BusinessDate As Date
    ''' <summary>
    ''' The counters start from attributes on the data file's root element and only grow in memory.
    ''' The XmlDocument is only read in this class, so the numbers start over each time a Desk is
    ''' created.
    ''' </summary>
    Private NextSlipNo, NextReceiptNo, NextRyoshushoNo, NextGuestID As Integer
    Private ReadOnly Courses As New Dictionary(Of Integer, Course)
    ''' <summary>
    ''' A SortedDictionary keeps the rooms in ascending number order, so ROOM.LST and the all-rooms
    ''' GetRoomStatus list them that way.
    ''' </summary>
    Private ReadOnly Rooms As New SortedDictionary(Of Integer, Room)
    Private ReadOnly Members As New List(Of Member)
    Private ReadOnly Items As New List(Of Item)
    Private ReadOnly Coupons As New List(Of Coupon)
    Private ReadOnly Terminals As New Dictionary(Of Integer, TerminalState)
    ''' <summary>
    ''' Each terminal has at most one pending checkout. A new coi, coc or cor from the same terminal
    ''' replaces the old one without warning.
    ''' </summary>
    Private ReadOnly Checkouts As New Dictionary(Of Integer, Checkout)
    ''' <summary>
    ''' TvQuery sets the entry for a terminal, and TvEntrySales, "tvc" and "tva" remove it.
    ''' </summary>
    Private ReadOnly TvMembers As New Dictionary(Of Integer, Member)
    ''' <summary>
    ''' Slips are kept by slip number so that IssueRyoshusho can find a settled slip later and allow
    ''' one receipt per slip.
    ''' </summary>
    Private ReadOnly Slips As New Dictionary(Of Integer, Slip)

    Public Sub New(ByVal workPath As String, ByVal datafile As String)
        Me.WorkPath = workPath
        ' With XmlResolver set to Nothing, the document loads without fetching any external DTD or
        ' entity.
        Data = New XmlDocument With {.XmlResolver = Nothing}
        Data.Load(datafile)
        Dim r As XmlElement = Data.DocumentElement
        StoreName = r.GetAttribute("StoreName")
        ' Every attribute read below with CInt or ParseExact must be present and in the right
        ' format. CInt("") or a date that does not match throws, and the constructor fails.
        BusinessDate = Date.ParseExact(r.GetAttribute("BusinessDate"), "yyyy/MM/dd", Nothing)
        NextSlipNo = CInt(r.GetAttribute("NextSlipNo"))
        NextReceiptNo = CInt(r.GetAttribute("NextReceiptNo"))
        NextRyoshushoNo = CInt(r.GetAttribute("NextRyoshushoNo"))
        NextGuestID = CInt(r.GetAttribute("NextGuestID"))
        ' Courses, members and items must be loaded before rooms, because a room that is already
        ' occupied looks up its course, member and items by code. A repeated Course ID keeps the
        ' last one.
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Courses/Course")
            Courses(CInt(e.GetAttribute("ID"))) = New Course With {.ID = CInt(e.GetAttribute("ID")), .Name = e.GetAttribute("Name"), .Minutes = CInt(e.GetAttribute("Minutes")), .Price = CInt(e.GetAttribute("Price"))}
        Next
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Members/Member")
            Members.Add(New Member With {.Code = e.GetAttribute("Code"), .Name = e.GetAttribute("Name"), .Gender = CInt(e.GetAttribute("Gender")), .Age = CInt(e.GetAttribute("Age")),
                        .Points = CInt(e.GetAttribute("Points")), .Expires = Date.ParseExact(e.GetAttribute("Expires"), "yyyyMMdd", Nothing), .UID = e.GetAttribute("UID")})
        Next
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Items/Item")
            Items.Add(New Item With {.Code = e.GetAttribute("Code"), .Name = e.GetAttribute("Name"), .Price = CInt(e.GetAttribute("Price")), .Kind = e.GetAttribute("Kind")})
        Next
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Coupons/Coupon")
            Coupons.Add(New Coupon With {.ID = e.GetAttribute("ID"), .Code = CInt(e.GetAttribute("Code")), .QR = e.GetAttribute("QR"), .Name = e.GetAttribute("Name"),
                        .Discount = CInt(e.GetAttribute("Discount")), .Expires = Date.ParseExact(e.GetAttribute("Expires"), "yyyyMMdd", Nothing)})
        Next
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Terminals/Terminal")
            Terminals(CInt(e.GetAttribute("ID"))) = New TerminalState With {.Cash = CInt(e.GetAttribute("Cash"))}
        Next
        ' A Room element with a Member attribute starts out occupied. It also needs Course,
        ' MinutesAgo and Guests attributes.
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Rooms/Room")
            Dim rm As New Room With {.No = CInt(e.GetAttribute("No")), .Name = e.GetAttribute("Name"), .ExtendPrice = CInt(e.GetAttribute("ExtendPrice"))}
            Rooms(rm.No) = rm
            If e.HasAttribute("Member") Then
                ' 起動時点で利用中の部屋: MinutesAgo 分前に入室
                Dim c As Course = Courses(CInt(e.GetAttribute("Course")))
                ' Guests should hold four comma-separated counts, because other methods index the
                ' array from 0 to 3. Occupy drops the seconds from the check-in time and uses up
                ' one NextGuestID for each such room.
                Occupy(rm, FindMember(e.GetAttribute("Member")), Nothing, c, c.Minutes, DateTime.Now.AddMinutes(-CInt(e.GetAttribute("MinutesAgo"))),
                       e.GetAttribute("Guests").Split(","c).Select(Function(s) CInt(s)).ToArray())
                If e.HasAttribute("Items") Then
                    ' Items is a space-separated list of code:amount pairs, such as "A01:2 B05:1".
                    ' Each code must match an item, or MakeBill later fails when it reads
                    ' x.Item.Kind.
                    For Each it In e.GetAttribute("Items").Split(" "c)
                        Dim w() As String = it.Split(":"c)
                        rm.Items.Add(New RoomItem With {.Item = FindItem(w(0)), .Amount = CInt(w(1)), .Time = rm.Checkin})
                    Next
                End If
            End If
        Next
    End Sub

#Region "作業フォルダの静的ファイル"

    ''' <summary>
    ''' PMHost が自分で読むファイル: DATE, ROOM.LST, visitor.xml, マスタ(.LST), 画像フォルダ。
    ''' </summary>
    Public Sub LayStaticFiles()
        File.WriteAllText(Path.Combine(WorkPath, "DATE"), BusinessDate.ToString("yyyy/MM/dd") & vbCrLf)
        WriteRoomList()
        Dim v As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<VisitorList>" & vbCrLf)
        ' Only members with a non-empty UID are written to visitor.xml.
        For Each m In Members.Where(Function(x) x.UID <> "")
            v.AppendFormat("  <Visitor Code=""{0}"" Name=""{1}"" UID=""{2}"" />" & vbCrLf, m.Code, m.Name, m.UID)
        Next
        v.Append("</VisitorList>" & vbCrLf)
        ' The file is written as UTF-8 without a byte order mark, which matches the encoding
        ' declared in its first line.
        File.WriteAllText(Path.Combine(WorkPath, "visitor.xml"), v.ToString(), New UTF8Encoding(False))
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Masters/Master")
            ' XML parsing turns line ends inside the master text into LF. Replacing LF with CRLF
            ' therefore gives CRLF lines whatever the data file used.
            File.WriteAllText(Path.Combine(WorkPath, e.GetAttribute("Name")), e.InnerText.Replace(vbLf, vbCrLf) & vbCrLf, SJIS)
        Next
        For Each e As XmlElement In Data.SelectNodes("/BackOffice/Images/Image")
            Dim dir As String = Path.Combine(WorkPath, e.GetAttribute("Folder"))
            Directory.CreateDirectory(dir)
            ' 最小の JPEG (SOI, APP0, EOI) に名前を入れる
            Dim body As Byte() = Encoding.ASCII.GetBytes(e.GetAttribute("Name"))
            ' The two bytes after the APP0 marker are the big-endian segment length, which counts
            ' itself as 2 plus the name bytes. A 10-byte name gives 0, 12. A name longer than 253
            ' ASCII bytes makes CByte throw.
            Dim jpg As New List(Of Byte)({&HFF, &HD8, &HFF, &HE0, 0, CByte(body.Length + 2)})
            jpg.AddRange(body)
            jpg.AddRange({&HFF, &HD9})
            File.WriteAllBytes(Path.Combine(dir, e.GetAttribute("Name")), jpg.ToArray())
        Next
    End Sub

    ''' <summary>
    ''' ROOM.LST: 部屋番号,状態(0=空室 1=利用中) を1行ずつ、最後に #。
    ''' </summary>
    Private Sub WriteRoomList()
        Dim sb As New StringBuilder
        ' This runs again after every check-in, settlement and emptied room, so ROOM.LST follows
        ' the in-memory occupancy.
        For Each rm In Rooms.Values
            sb.AppendFormat("{0},{1}" & vbCrLf, rm.No, If(rm.Occupied, 1, 0))
        Next
        sb.Append("#" & vbCrLf)
        File.WriteAllText(Path.Combine(WorkPath, "ROOM.LST"), sb.ToString(), Encoding.ASCII)
    End Sub

#End Region

#Region "検索と状態変更"

    ''' <summary>
    ''' A blank or Nothing code gives Nothing. If no code matches exactly, the numbers are compared
    ''' instead, so "00012" finds the member whose code is "12".
    ''' </summary>
    Private Function FindMember(ByVal code As String) As Member
        Dim n As Long
        If code Is Nothing OrElse code.Trim = "" Then Return Nothing
        Dim m As Member = Members.FirstOrDefault(Function(x) x.Code = code)
        ' The fallback applies CLng to each member's code in turn until one matches, so a
        ' non-numeric code reached first throws InvalidCastException.
        If m Is Nothing AndAlso Long.TryParse(code, n) Then m = Members.FirstOrDefault(Function(x) CLng(x.Code) = n)
        Return m
    End Function

    ''' <summary>
    ''' This uses the same exact-then-numeric lookup as FindMember, with the same CLng rule, but it
    ''' has no check for a blank code.
    ''' </summary>
    Private Function FindItem(ByVal code As String) As Item
        Dim n As Long
        Dim it As Item = Items.FirstOrDefault(Function(x) x.Code = code)
        If it Is Nothing AndAlso Long.TryParse(code, n) Then it = Items.FirstOrDefault(Function(x) CLng(x.Code) = n)
        Return it
    End Function

    Private Function FindRoom(ByVal no As String) As Room
        Dim n As Integer
        Dim rm As Room = Nothing
        ' A room number that is not an integer, or that is unknown, gives Nothing.
        If Integer.TryParse(no, n) Then Rooms.TryGetValue(n, rm)
        Return rm
    End Function

    ''' <summary>
    ''' カード(部屋番号か会員番号)から利用中の部屋を探す。会員は複数の部屋を使っていることがある。
    ''' </summary>
    Private Function CardRooms(ByVal card As String) As List(Of Room)
        Dim rm As Room = FindRoom(card)
        ' The card is tried as a room number first, and it counts only if that room is occupied.
        ' For example, "101" with room 101 empty then falls through to a member whose code is 101.
        If rm IsNot Nothing AndAlso rm.Occupied Then Return New List(Of Room)({rm})
        Dim m As Member = FindMember(card)
        If m Is Nothing Then Return New List(Of Room)
        ' Rooms are matched by reference (Is m), so only rooms that hold this same Member object
        ' count. The result is in ascending room order.
        Return Rooms.Values.Where(Function(x) x.Occupied AndAlso x.Member Is m).ToList()
    End Function

    ''' <summary>
    ''' カードが分からなければ 1、分かるが利用中の部屋がなければ 2。
    ''' </summary>
    Private Function CardError(ByVal card As String) As Answer
        If FindRoom(card) Is Nothing AndAlso FindMember(card) Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する情報はありません。")
        Return New Answer(ERROR_ROOM_UNAVAILABLE, "ご利用中の部屋がありません。")
    End Function

    ''' <summary>
    ''' Occupy puts a room in use. It clears any lock and any earlier items, and it uses up the next
    ''' guest ID.
    ''' </summary>
    Private Sub Occupy(ByVal rm As Room, ByVal m As Member, ByVal name As String, ByVal c As Course, ByVal minutes As Integer, ByVal at As DateTime, ByVal guests() As Integer)
        rm.Occupied = True
        rm.LockedBy = 0
        rm.Member = m
        ' If a member is given and the name is empty, the member's name is used. Otherwise the
        ' given name is kept, and that can be Nothing when there is no member.
        rm.GuestName = If(m IsNot Nothing AndAlso (name Is Nothing OrElse name = ""), m.Name, name)
        rm.Course = c
        rm.Minutes = minutes
        ' The seconds are dropped, so check-in times and stay lengths are counted from the start
        ' of the minute.
        rm.Checkin = New DateTime(at.Year, at.Month, at.Day, at.Hour, at.Minute, 0)
        rm.Guests = guests
        rm.Items.Clear()
        rm.GuestID = NextGuestID
        NextGuestID += 1
    End Sub

    Private Function Terminal(ByVal id As Integer) As TerminalState
        ' A terminal ID that is not in the data file gets a new state the first time it is used,
        ' with Cash 0 and not closed.
        If Not Terminals.ContainsKey(id) Then Terminals(id) = New TerminalState
        Return Terminals(id)
    End Function

    ''' <summary>
    ''' 料金計算: コース料金 + 超過30分ごとの延長料金 + 注文。クーポン値引きとポイント利用を引く。
    ''' 会員は部屋の会員 (精算時に会員が示されればその会員)。used は同じ精算の先の部屋で使ったポイント。
    ''' </summary>
    Private Function MakeBill(ByVal rm As Room, ByVal usepoint As Boolean, ByVal pointamount As Integer, ByVal cp As Coupon, Optional ByVal m As Member = Nothing, Optional ByVal used As Integer = 0) As Bill
        ' If(m, rm.Member) uses the member shown at settlement when there is one, and otherwise
        ' the room's own member.
        Dim b As New Bill With {.Room = rm, .Coupon = cp, .Member = If(m, rm.Member)}
        ' The stay is counted in whole minutes, rounded down from the check-in minute to now.
        b.Staying = CInt(Math.Floor((DateTime.Now - rm.Checkin).TotalMinutes))
        Dim over As Integer = Math.Max(0, b.Staying - rm.Minutes)
        ' Each started 30 minutes over the course time costs one ExtendPrice. With a 60-minute
        ' course and a 95-minute stay, over is 35, Ceiling(35/30) is 2, and the extension is 2 ×
        ' ExtendPrice. A room with no course has a base price of 0.
        b.AmountRoom = If(rm.Course Is Nothing, 0, rm.Course.Price) + CInt(Math.Ceiling(over / 30.0)) * rm.ExtendPrice
        ' Only items whose Kind is exactly "Food" count as food. Every other kind goes into
        ' AmountOther.
        b.AmountFood = rm.Items.Where(Function(x) x.Item.Kind = "Food").Sum(Function(x) x.Item.Price * x.Amount)
        b.AmountOther = rm.Items.Where(Function(x) x.Item.Kind <> "Food").Sum(Function(x) x.Item.Price * x.Amount)
        ' The coupon discount is capped at Total, so Charge cannot go below zero because of the
        ' coupon.
        b.Discount = If(cp Is Nothing, 0, Math.Min(cp.Discount, b.Total))
        If usepoint AndAlso b.Member IsNot Nothing Then
            ' Points are capped by the member's balance minus the points earlier rooms in this
            ' checkout already used, and by what is left to pay. With 500 points, 200 used and
            ' 1000 left to pay, the bill uses 300.
            b.PointsToUse = Math.Min(b.Member.Points - used, b.Total - b.Discount)
            ' A positive PointUseAmount is a limit for the whole checkout. With 400 requested and
            ' 300 used by the first room, a second room can use at most 100.
            If pointamount > 0 Then b.PointsToUse = Math.Min(b.PointsToUse, pointamount - used)
        End If
        Return b
    End Function

    ''' <summary>
    ''' HHHMM gives three-digit hours followed by two-digit minutes. 125 minutes gives "00205" and
    ''' 1505 minutes gives "02505".
    ''' </summary>
    Private Shared Function HHHMM(ByVal minutes As Integer) As String
        Return (minutes \ 60).ToString("000") & (minutes Mod 60).ToString("00")
    End Function

    ''' <summary>
    ''' Only text that Boolean.TryParse accepts as true, such as "True" or "true", gives True. "1",
    ''' an empty string or a missing field gives False.
    ''' </summary>
    Private Shared Function Bool(ByVal s As String) As Boolean
        Dim b As Boolean
        Return Boolean.TryParse(s, b) AndAlso b
    End Function

    ''' <summary>
    ''' A missing key or a value that is not an integer gives 0, so callers cannot tell those cases
    ''' apart from an explicit 0.
    ''' </summary>
    Private Shared Function Int(ByVal d As Dictionary(Of String, String), ByVal key As String) As Integer
        Dim n As Integer
        If d.ContainsKey(key) Then Integer.TryParse(d(key), n)
        Return n
    End Function

    ''' <summary>
    ''' A missing key gives an empty string, so the "&lt;&gt; """ tests below treat missing and
    ''' empty fields the same way.
    ''' </summary>
    Private Shared Function Str(ByVal d As Dictionary(Of String, String), ByVal key As String) As String
        Return If(d.ContainsKey(key), d(key), "")
    End Function

    ''' <summary>
    ''' 会員が分からなければ 1、有効期限切れなら 4。使える会員なら Nothing。
    ''' </summary>
    Private Function MemberError(ByVal m As Member) As Answer
        If m Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する会員がありません。")
        ' A card is valid up to and including its expiry day. It is rejected only when Expires is
        ' strictly before the business date.
        If m.Expires < BusinessDate Then Return New Answer(ERROR_INVALID_CARD, "この会員カードは有効期限切れです。")
        Return Nothing
    End Function

    ''' <summary>
    ''' A coupon that was not found and an expired coupon both give the same ERROR_COUPON_ERROR
    ''' answer.
    ''' </summary>
    Private Function CouponError(ByVal cp As Coupon) As Answer
        If cp Is Nothing OrElse cp.Expires < BusinessDate Then Return New Answer(ERROR_COUPON_ERROR, "このクーポンは使用できません。")
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' TerminalStatus stores the terminal's money, count, printer and error fields joined by
    ''' slashes, for example "1/0/0/False", and sends back no answer.
    ''' </summary>
    Public Sub TerminalStatus(ByVal f As Dictionary(Of String, String))
        Terminal(Int(f, "TerminalID")).Status = String.Format("{0}/{1}/{2}/{3}", Str(f, "MoneyStat"), Str(f, "MoneyCount"), Str(f, "PrinterStat"), Str(f, "OnError"))
    End Sub

    ''' <summary>
    ''' 要求1件への応答。種別と根要素が合わない要求は受け付けない。
    ''' </summary>
    Public Function Reply(ByVal kind As String, ByVal root As String, ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        ' The table pairs each request kind with the only root element it accepts. "gri" is
        ' handled separately because it has two roots.
        Dim roots As New Dictionary(Of String, String) From {
            {"coi", "BeginCheckout"}, {"coc", "Checkout"}, {"cop", "Payment"}, {"cof", "FinishCheckout"}, {"coa", "AbortCheckout"},
            {"cor", "RequestCheckout"}, {"cco", "CommitCheckout"}, {"ccr", "RequestIssueRyoshusho"}, {"cir", "RequestCheckin"},
            {"cci", "CommitCheckin"}, {"mci", "MultiCheckin"}, {"vmm", "VerifyMember"}, {"cia", "AbortCheckin"}, {"dci", "DailyClosingInfo"},
            {"dwi", "DepositAndWithdrawal"}, {"eor", "EntryOrder"}, {"tvq", "QueryCheckin"}, {"tve", "EntrySales"}, {"tvc", "CancelCheckin"},
            {"tva", "AbortCheckin"}, {"ccp", "ValidateCoupon"}, {"cic", "CheckIn"}, {"cij", "Join"}, {"col", "Leave"}, {"gim", "GetItem"}}
        If kind = "gri" Then
            If root = "GetRoomInfo" Then Return GetRoomInfo(f)
            If root = "GetRoomStatus" Then Return GetRoomStatus(f)
        ElseIf roots(kind) = root Then
            Select Case kind
                Case "coi" : Return BeginCheckout(term, f)
                Case "coc" : Return Checkout(term, f)
                Case "cop" : Return Payment(term, f)
                Case "cof", "coa"
                    ' "cof" ends only a checkout that Payment has already paid, while "coa" drops
                    ' whatever this terminal has pending.
                    If kind = "cof" AndAlso Not (Checkouts.ContainsKey(term) AndAlso Checkouts(term).Paid) Then Return New Answer(ERROR_NO_CHECKOUT, "精算中の伝票がありません。")
                    Checkouts.Remove(term)
                    Return Answer.Ok()
                Case "cor" : Return RequestCheckout(term, f)
                Case "cco" : Return CommitCheckout(term, f)
                Case "ccr" : Return IssueRyoshusho(f)
                Case "cir" : Return RequestCheckin(term, f)
                Case "cci" : Return CommitCheckin(term, f)
                Case "mci" : Return MultiCheckin(term, f)
                Case "cia"
                    ' "cia" releases every room that this terminal reserved with "cir".
                    For Each rm In Rooms.Values.Where(Function(x) x.LockedBy = term)
                        rm.LockedBy = 0
                    Next
                    Return Answer.Ok()
                Case "vmm" : Return VerifyMember(f)
                Case "dci" : Return DailyClosing(term, f)
                Case "dwi" : Return DepositAndWithdrawal(term, f)
                Case "eor" : Return EntryOrder(f)
                Case "tvq" : Return TvQuery(term, f)
                Case "tve" : Return TvEntrySales(term, f)
                Case "tvc", "tva"
                    ' "tvc" needs a known card, while "tva" just clears the terminal's entry.
                    If kind = "tvc" AndAlso FindMember(Str(f, "CardCode")) Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する情報はありません。")
                    TvMembers.Remove(term)
                    Return Answer.Ok()
                Case "ccp" : Return ValidateCoupon(f)
                Case "cic" : Return ReceptionCheckin(term, f)
                Case "cij" : Return ReceptionJoin(term, f)
                Case "col" : Return ReceptionLeave(f)
                Case "gim" : Return GetItem(f)
            End Select
        End If
        Return New Answer(ERROR_REQUIRED, "要求の種類が不正です。")
    End Function

#Region "精算 (カード: coi/coc/cop/cof/coa, 部屋: cor/cco/ccr)"

    ''' <summary>
    ''' Card checkout starts from a member code. It needs a valid member and bills only the first
    ''' matching room.
    ''' </summary>
    Private Function BeginCheckout(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim m As Member = FindMember(Str(f, "MemberCD"))
        If MemberError(m) IsNot Nothing Then Return MemberError(m)
        ' The member code goes through CardRooms, which tries it as an occupied room number before
        ' it looks up the member's rooms.
        Dim rooms As List(Of Room) = CardRooms(m.Code)
        If rooms.Count = 0 Then Return New Answer(ERROR_ROOM_UNAVAILABLE, "ご利用中の部屋がありません。")
        Dim co As New Checkout
        ' The bill has no points and no coupon, and it replaces any checkout this terminal already
        ' had.
        co.Bills.Add(MakeBill(rooms(0), False, 0, Nothing))
        Checkouts(term) = co
        Dim a As Answer = Answer.Ok()
        a.Add("GuestName", rooms(0).GuestName)
        a.Add("CanUsePoint", (m.Points > 0).ToString())
        ' CLng drops leading zeros, so "00123" is sent as 123. A member code that is not numeric
        ' throws here.
        a.Add("MemberCD", CLng(m.Code))
        a.Add("TotalCharge", co.Bills(0).Charge)
        a.Add("AvailablePoints", m.Points)
        a.Add("GuestType", 1)
        a.Add("Expires", m.Expires.ToString("yyyyMMdd"))
        a.Add("PointsToUse", 0)
        Return a
    End Function

    Private Function Checkout(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim rooms As List(Of Room) = CardRooms(Str(f, "MemberCD"))
        If rooms.Count = 0 Then Return CardError(Str(f, "MemberCD"))
        Dim co As New Checkout
        ' UsePoint uses points only up to the member's balance, because pointamount is 0 and so
        ' there is no further limit.
        Dim b As Bill = MakeBill(rooms(0), Bool(Str(f, "UsePoint")), 0, Nothing)
        co.Bills.Add(b)
        Checkouts(term) = co
        ' withTime False leaves the timestamp off each Item line, as the RoomAnswer summary
        ' describes for BeginCheckout.
        Dim a As Answer = RoomAnswer(b, False)
        a.Add("GuestType", 1)
        ' This line requires the room to have a member. b.Room.Member is read directly.
        a.Add("MemberExpires", b.Room.Member.Expires.ToString("yyyyMMdd"))
        a.Add("Tax", b.Tax)
        Return a
    End Function

    ''' <summary>
    ''' 精算内容の項目 (PMHost の ReadRoomInfo / BeginCheckout が読む名前)。明細は 名前, 数量, 金額 [, 時刻 (ReadRoomInfo のみ)]。
    ''' </summary>
    Private Function RoomAnswer(ByVal b As Bill, Optional ByVal withTime As Boolean = True) As Answer
        Dim a As Answer = Answer.Ok()
        Dim rm As Room = b.Room
        Dim m As Member = b.Member
        Dim now As DateTime = DateTime.Now
        a.Add("RoomNo", rm.No)
        a.Add("RoomName", rm.Name)
        ' "m Is rm.Member" is also true when both are Nothing. In that case the room's guest name
        ' is used, and a member shown at checkout supplies its own name.
        a.Add("GuestName", If(m Is rm.Member, rm.GuestName, m.Name))
        a.Add("MemberCode", If(m Is Nothing, "", m.Code))
        a.Add("NonMember", (m Is Nothing).ToString())
        a.Add("CheckinDate", rm.Checkin.ToString("yyyyMMdd"))
        a.Add("CheckinTime", rm.Checkin.ToString("HHmmss"))
        a.Add("CheckoutDate", now.ToString("yyyyMMdd"))
        a.Add("CheckoutTime", now.ToString("HHmmss"))
        a.Add("StayingTime", HHHMM(b.Staying))
        For i = 0 To 3
            a.Add("NumberOfGuest" & (i + 1), rm.Guests(i))
        Next
        a.Add("AmountRoom", b.AmountRoom)
        a.Add("AmountFood", b.AmountFood)
        a.Add("AmountOther", b.AmountOther)
        a.Add("AmountDiscount", b.Discount)
        a.Add("TotalAmount", b.Total)
        a.Add("InsideTax", b.Tax)
        a.Add("TotalCharge", b.Charge)
        a.Add("AvailablePoints", If(m Is Nothing, 0, m.Points))
        a.Add("CanUsePoint", (m IsNot Nothing AndAlso m.Points > 0).ToString())
        a.Add("PointsToUse", b.PointsToUse)
        a.Add("PointsGained", b.Gained)
        ' The balance shown is the balance after settlement. For example, 500 − 300 + 25 = 225.
        ' The real balance changes only in Settle.
        a.Add("PointBalance", If(m Is Nothing, 0, m.Points - b.PointsToUse + b.Gained))
        If rm.Course IsNot Nothing Then
            a.Add("RoomCourseID", rm.Course.ID)
            a.Add("RoomCourseName", rm.Course.Name)
        End If
        If b.Coupon IsNot Nothing Then
            a.Add("CouponCode", b.Coupon.Code)
            a.Add("CouponName", b.Coupon.Name)
            a.Add("CouponID", b.Coupon.ID)
        End If
        a.Add("Message1", "ご利用ありがとうございました。")
        a.Add("Message2", StoreName)
        For i = 0 To rm.Items.Count - 1
            Dim it As RoomItem = rm.Items(i)
            ' Item keys start at Item0. Each value is made of tab-separated fields: name, quantity
            ' and line amount (price × quantity).
            a.Add("Item" & i, String.Join(vbTab, it.Item.Name, it.Amount, it.Item.Price * it.Amount) & If(withTime, vbTab & it.Time.ToString("yyyy/MM/dd HH:mm:ss"), ""))
        Next
        Return a
    End Function

    Private Function Payment(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim co As Checkout = Nothing
        ' Only an unpaid checkout that this terminal started can be paid.
        If Not Checkouts.TryGetValue(term, co) OrElse co.Paid Then Return New Answer(ERROR_NO_CHECKOUT, "精算中の伝票がありません。")
        Dim b As Bill = co.Bills(0)
        Dim a As Answer = Answer.Ok()
        a.Add("GuestName", b.Room.GuestName)
        ' PaymentMethod 1 means cash, which also adds the amount to the terminal's cash. Any other
        ' value settles without touching cash.
        Dim sl As Slip = Settle(term, co, Int(f, "PaymentMethod") = 1)
        a.Add("SlipNo", sl.No)
        ' Settle has already incremented NextReceiptNo, so subtracting 1 gives the receipt number
        ' just assigned.
        a.Add("ReceiptNo", NextReceiptNo - 1)
        a.Add("Message1", "ご利用ありがとうございました。")
        a.Add("Message2", StoreName)
        Return a
    End Function

    ''' <summary>
    ''' 精算確定: 伝票と領収番号を起こし、現金なら端末の在高に足し、ポイントを更新し、部屋を空ける。
    ''' </summary>
    Private Function Settle(ByVal term As Integer, ByVal co As Checkout, ByVal cash As Boolean) As Slip
        ' The slip totals every bill's Charge and Tax, and it takes the guest name from the first
        ' room only.
        Dim sl As New Slip With {.No = NextSlipNo, .Amount = co.Bills.Sum(Function(x) x.Charge), .Tax = co.Bills.Sum(Function(x) x.Tax), .GuestName = co.Bills(0).Room.GuestName}
        NextSlipNo += 1
        NextReceiptNo += 1
        Slips(sl.No) = sl
        ' Only a cash settlement adds to the terminal's cash, and it adds the full charge. Change
        ' is not tracked here.
        If cash Then Terminal(term).Cash += sl.Amount
        For Each b In co.Bills
            ' Each bill's member gains its Gained points and loses its PointsToUse points. When
            ' several bills share one Member object, the changes add up on that one object.
            If b.Member IsNot Nothing Then b.Member.Points += b.Gained - b.PointsToUse
            ' Vacate clears Items and resets the room, so anything that needs the room's lines or
            ' check-in data must read them before Settle is called.
            b.Room.Vacate()
        Next
        co.Paid = True
        ' ROOM.LST is rewritten so that the rooms just freed show as empty.
        WriteRoomList()
        Return sl
    End Function

    ''' <summary>
    ''' 精算照会: 示された会員 (MemberCode) とクーポン (CouponData の QR, CouponID, DiscountCD の順) を最初の部屋に当てる。
    ''' ProcType 3 (会員の確認) と 4 (クーポンの明細取得) は答えるだけで、精算中の内容は変えない。
    ''' </summary>
    Private Function RequestCheckout(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim card As String = Str(f, "CardCode")
        Dim rooms As List(Of Room) = CardRooms(card)
        If rooms.Count = 0 Then Return CardError(card)
        Dim m As Member = Nothing
        ' The member is optional. If one is given, it must exist and be valid, or the request
        ' fails before any coupon is checked.
        If Str(f, "MemberCode") <> "" Then
            m = FindMember(Str(f, "MemberCode"))
            If MemberError(m) IsNot Nothing Then Return MemberError(m)
        End If
        Dim cp As Coupon = Nothing
        ' Only the first non-empty one of CouponData, CouponID and DiscountCD is used. The others
        ' are ignored even if they are present.
        If Str(f, "CouponData") <> "" Then
            cp = Coupons.FirstOrDefault(Function(x) x.QR = Str(f, "CouponData"))
            If CouponError(cp) IsNot Nothing Then Return CouponError(cp)
        ElseIf Str(f, "CouponID") <> "" Then
            cp = Coupons.FirstOrDefault(Function(x) x.ID = Str(f, "CouponID"))
            If CouponError(cp) IsNot Nothing Then Return CouponError(cp)
        ElseIf Int(f, "DiscountCD") <> 0 Then
            cp = Coupons.FirstOrDefault(Function(x) x.Code = Int(f, "DiscountCD"))
            If CouponError(cp) IsNot Nothing Then Return CouponError(cp)
        End If
        Dim co As New Checkout
        For Each rm In rooms
            ' The shown member and the coupon apply only to the first room. co.Bills.Sum is
            ' evaluated before Add, so each room gets the points already used by earlier rooms as
            ' its used value.
            co.Bills.Add(MakeBill(rm, Bool(Str(f, "UsePoint")), Int(f, "PointUseAmount"), If(rm Is rooms(0), cp, Nothing), If(rm Is rooms(0), m, Nothing), co.Bills.Sum(Function(x) x.PointsToUse)))
        Next
        ' ProcType 3 and 4 only answer the query. Any other value stores the checkout, which
        ' replaces this terminal's pending one.
        If Int(f, "ProcType") <> 3 AndAlso Int(f, "ProcType") <> 4 Then Checkouts(term) = co
        ' A single room is answered as flat items. Several rooms become blocks named Guest01,
        ' Guest02 and so on, in ascending room order, taken from each RoomAnswer's Data.
        If co.Bills.Count = 1 Then Return RoomAnswer(co.Bills(0))
        Dim a As Answer = Answer.Ok()
        For i = 0 To co.Bills.Count - 1
            a.Blocks.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))("Guest" & (i + 1).ToString("D2"), RoomAnswer(co.Bills(i)).Data))
        Next
        Return a
    End Function

    Private Function CommitCheckout(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim co As Checkout = Nothing
        If Not Checkouts.TryGetValue(term, co) OrElse co.Paid Then Return New Answer(ERROR_NO_CHECKOUT, "精算中の伝票がありません。")
        Dim charge As Integer = co.Bills.Sum(Function(x) x.Charge)
        Dim method As Integer = Int(f, "PaymentMethod")
        ' Cash pays ReceivedCash minus ChangedCash, method 2 pays C_ChargeAmount, and any other
        ' method counts as paying exactly the charge. For example, 5000 received with 1700 change
        ' matches a charge of 3300.
        Dim paid As Integer = If(method = 1, Int(f, "ReceivedCash") - Int(f, "ChangedCash"), If(method = 2, Int(f, "C_ChargeAmount"), charge))
        ' A mismatch leaves the checkout pending, so the terminal can send CommitCheckout again.
        If paid <> charge Then Return New Answer(ERROR_AMOUNT_MISMATCH, String.Format("お支払金額({0})がご請求額({1})と一致しません。", paid, charge))
        ' The reported balance belongs to the first bill's member only.
        Dim m As Member = co.Bills(0).Member
        Dim used As Integer = co.Bills.Sum(Function(x) x.PointsToUse)
        Dim gained As Integer = co.Bills.Sum(Function(x) x.Gained)
        ' The receipt lines are built before Settle, because Settle vacates the rooms and clears
        ' their Items and check-in data.
        Dim lines As New List(Of String) From {StoreName, "ご利用明細"}
        For Each b In co.Bills
            lines.Add(String.Format("{0} {1:HH:mm}-{2:HH:mm}", b.Room.Name, b.Room.Checkin, DateTime.Now))
            lines.Add(String.Format("ルーム料金 {0,8:#,0}", b.AmountRoom))
            For Each it In b.Room.Items
                lines.Add(String.Format("{0} x{1} {2,8:#,0}", it.Item.Name, it.Amount, it.Item.Price * it.Amount))
            Next
            ' Discount is positive only when MakeBill had a coupon, so b.Coupon is set whenever
            ' this line runs.
            If b.Discount > 0 Then lines.Add(String.Format("{0} -{1:#,0}", b.Coupon.Name, b.Discount))
        Next
        lines.Add(String.Format("合計 {0,8:#,0}", charge))
        If method = 1 Then
            lines.Add(String.Format("お預り {0,8:#,0}", Int(f, "ReceivedCash")))
            lines.Add(String.Format("お釣り {0,8:#,0}", Int(f, "ChangedCash")))
        End If
        Dim sl As Slip = Settle(term, co, method = 1)
        ' Unlike Payment, this removes the checkout entry at once, so no "cof" is needed
        ' afterwards.
        Checkouts.Remove(term)
        lines.Add(String.Format("伝票番号 {0}", sl.No))
        ' The file name uses a two-digit terminal number. Terminal 3 writes KAIKEI_03.txt, and it
        ' overwrites the previous receipt of that terminal.
        File.WriteAllText(Path.Combine(WorkPath, String.Format("KAIKEI_{0:00}.txt", term)), String.Join(vbCrLf, lines) & vbCrLf, SJIS)
        Dim a As Answer = Answer.Ok()
        a.Add("SlipNo", sl.No)
        a.Add("Message1", "ご利用ありがとうございました。")
        a.Add("Message2", StoreName)
        a.Add("PointsUsed", used)
        a.Add("PointsGained", gained)
        a.Add("PointsBalance", If(m Is Nothing, 0, m.Points))
        a.Add("ReceiptNo", NextReceiptNo - 1)
        a.Add("CanIssueRyoshusho", 1)
        a.Add("ReceiptHeader1", StoreName)
        a.Add("ReceiptFooter1", "またのご来店をお待ちしております。")
        Return a
    End Function

    Private Function IssueRyoshusho(ByVal f As Dictionary(Of String, String)) As Answer
        Dim sl As Slip = Nothing
        If Not Slips.TryGetValue(Int(f, "SlipNo"), sl) Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する伝票がありません。")
        ' Each slip allows one receipt. Issued stays set for as long as this Desk exists.
        If sl.Issued Then Return New Answer(ERROR_ALREADY_ISSUED, "領収書は発行済みです。")
        sl.Issued = True
        Dim a As Answer = Answer.Ok()
        ' The receipt number is given out and then advanced, so numbers go up by one for each
        ' receipt issued.
        a.Add("RyoshushoNo", NextRyoshushoNo)
        NextRyoshushoNo += 1
        a.Add("TaxAmount", sl.Tax)
        a.Add("ToName", sl.GuestName & " 様")
        a.Add("Proviso", "ご利用料金として")
        a.Add("CorpName1", StoreName)
        Return a
    End Function

#End Region

#Region "チェックイン (cir/cci/mci/cia) と会員 (vmm)"

    Private Function RequestCheckin(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim rm As Room = FindRoom(Str(f, "RoomNo"))
        If rm Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する部屋がありません。")
        ' A room is refused if it is occupied or reserved by another terminal. The same terminal
        ' can request it again.
        If rm.Occupied OrElse (rm.LockedBy <> 0 AndAlso rm.LockedBy <> term) Then Return New Answer(ERROR_ROOM_UNAVAILABLE, "この部屋は利用できません。")
        ' The reservation lasts until "cia" releases it or Occupy resets it at check-in.
        rm.LockedBy = term
        Return Answer.Ok()
    End Function

    ''' <summary>
    ''' チェックイン1件の検査。問題がなければ Nothing。
    ''' </summary>
    Private Function CheckinError(ByVal term As Integer, ByVal rm As Room, ByVal member As String, ByVal course As Integer) As Answer
        If rm Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する部屋がありません。")
        If rm.Occupied OrElse (rm.LockedBy <> 0 AndAlso rm.LockedBy <> term) Then Return New Answer(ERROR_ROOM_UNAVAILABLE, "この部屋は利用できません。")
        ' An empty member code or "0" means a check-in without a member.
        If member <> "" AndAlso member <> "0" Then
            Dim m As Member = FindMember(member)
            If m Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する会員がありません。")
            If m.Expires < BusinessDate Then Return New Answer(ERROR_INVALID_CARD, "この会員カードは有効期限切れです。")
        End If
        ' Course 0 means no course, and any other value must be a loaded course ID.
        If course <> 0 AndAlso Not Courses.ContainsKey(course) Then Return New Answer(ERROR_REQUIRED, "コースが不正です。")
        Return Nothing
    End Function

    ''' <summary>
    ''' 入室: コース指定ならコースの時間、なければ Time (hhmm) の時間。返す項目は IDn_ を前に付けて複数件にも使う。
    ''' </summary>
    Private Sub CheckinRoom(ByVal a As Answer, ByVal prefix As String, ByVal rm As Room, ByVal f As Dictionary(Of String, String), ByVal p As String)
        Dim c As Course = Nothing
        ' An unknown or zero course leaves c as Nothing, and Time then sets the length of the
        ' stay.
        Courses.TryGetValue(Int(f, p & "Course"), c)
        Dim t As Integer = Int(f, p & "Time")
        ' Time is read as hhmm. 130 gives 1 × 60 + 30 = 90 minutes, and a missing Time gives 0.
        Dim minutes As Integer = If(c IsNot Nothing, c.Minutes, (t \ 100) * 60 + t Mod 100)
        Occupy(rm, FindMember(Str(f, p & "MemberCD")), Str(f, p & "GuestName"), c, minutes, DateTime.Now,
               {Int(f, p & "NumType1"), Int(f, p & "NumType2"), Int(f, p & "NumType3"), Int(f, p & "NumType4")})
        a.Add(prefix & "CheckinTime", rm.Checkin.ToString("yyyyMMddHHmm"))
        a.Add(prefix & "CheckoutTime", rm.Checkin.AddMinutes(minutes).ToString("yyyyMMddHHmm"))
        ' Hours are padded to two digits, so a stay of 100 hours or more gives a longer string.
        a.Add(prefix & "StayingTime", (minutes \ 60).ToString("00") & (minutes Mod 60).ToString("00"))
        a.Add(prefix & "RoomNo", rm.No)
        a.Add(prefix & "RoomName", rm.Name)
        a.Add(prefix & "GuestID", rm.GuestID)
        ' TotalGuest repeats the request's NumGuests value, not the sum of the four type counts.
        a.Add(prefix & "TotalGuest", Int(f, p & "NumGuests"))
    End Sub

    Private Function CommitCheckin(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim rm As Room = FindRoom(Str(f, "RoomNo"))
        ' The room needs no earlier "cir" reservation, because a LockedBy of 0 passes
        ' CheckinError.
        Dim err As Answer = CheckinError(term, rm, Str(f, "MemberCD"), Int(f, "Course"))
        If err IsNot Nothing Then Return err
        Dim a As Answer = Answer.Ok()
        CheckinRoom(a, "", rm, f, "")
        a.Add("ReceiptFooter1", StoreName)
        WriteRoomList()
        Return a
    End Function

    Private Function MultiCheckin(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim cnt As Integer = Int(f, "Count")
        If cnt < 1 Then Return New Answer(ERROR_REQUIRED, "件数が不正です。")
        ' Every entry is checked before any room is occupied, so one bad entry leaves every room
        ' unchanged.
        For i = 1 To cnt
            Dim err As Answer = CheckinError(term, FindRoom(Str(f, "ID" & i & "_RoomNo")), Str(f, "ID" & i & "_MemberCD"), Int(f, "ID" & i & "_Course"))
            If err IsNot Nothing Then Return err
        Next
        ' Duplicates are compared on the raw RoomNo text, after each entry has passed its own
        ' checks.
        If Enumerable.Range(1, cnt).Select(Function(i) Str(f, "ID" & i & "_RoomNo")).Distinct().Count() <> cnt Then Return New Answer(ERROR_ROOM_UNAVAILABLE, "同じ部屋が重複しています。")
        Dim a As Answer = Answer.Ok()
        a.Add("Count", cnt)
        ' Each entry's answer keys and request fields share the prefix IDn_, for example
        ' ID2_RoomNo.
        For i = 1 To cnt
            CheckinRoom(a, "ID" & i & "_", FindRoom(Str(f, "ID" & i & "_RoomNo")), f, "ID" & i & "_")
        Next
        a.Add("ReceiptFooter1", StoreName)
        WriteRoomList()
        Return a
    End Function

    Private Function VerifyMember(ByVal f As Dictionary(Of String, String)) As Answer
        Dim m As Member = FindMember(Str(f, "CardNumber"))
        If m Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する会員がありません。")
        Dim a As Answer = Answer.Ok()
        a.Add("Name", m.Name)
        ' IsValid uses the same rule as MemberError: a card is valid through its expiry day.
        a.Add("IsValid", (m.Expires >= BusinessDate).ToString())
        a.Add("Gender", m.Gender)
        a.Add("Age", m.Age)
        a.Add("ServerTime", DateTime.Now.ToString("yyyyMMddHHmmss"))
        ' NeedsExtension is True for cards that expire within 30 days of the business date, and
        ' for cards already expired.
        a.Add("NeedsExtension", (m.Expires < BusinessDate.AddDays(30)).ToString())
        Return a
    End Function

    Private Function GetRoomInfo(ByVal f As Dictionary(Of String, String)) As Answer
        Dim rooms As List(Of Room) = CardRooms(Str(f, "CardCode"))
        If rooms.Count = 0 Then Return CardError(Str(f, "CardCode"))
        ' Only the first matching room is reported, which is the lowest-numbered room when a
        ' member holds several.
        Dim rm As Room = rooms(0)
        Dim a As Answer = Answer.Ok()
        a.Add("RoomNumber", rm.No)
        a.Add("GuestName", rm.GuestName)
        a.Add("MemberCode", If(rm.Member Is Nothing, "", rm.Member.Code))
        a.Add("CheckinDate", rm.Checkin.ToString("yyyyMMdd"))
        a.Add("CheckinTime", rm.Checkin.ToString("HHmmss"))
        ' The stay is counted the same way as MakeBill's Staying, in whole minutes rounded down
        ' since check-in.
        a.Add("StayingTime", HHHMM(CInt(Math.Floor((DateTime.Now - rm.Checkin).TotalMinutes))))
        For i = 0 To 3
            a.Add("NumberOfGuest" & (i + 1), rm.Guests(i))
        Next
        If rm.Member IsNot Nothing Then
            a.Add("AvailablePoints", rm.Member.Points)
            a.Add("MemberType", 1)
            a.Add("MemberAge", rm.Member.Age)
        End If
        Return a
    End Function

#End Region

#Region "日計と入出金 (dci/dwi)、注文 (eor)、転送端末 (tvq/tve/tvc/tva)"

    Private Function DailyClosing(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim t As TerminalState = Terminal(term)
        ' A terminal can close only once, and this class has no request that reopens it.
        If t.Closed Then Return New Answer(ERROR_CLOSED, "本日の締めは済んでいます。")
        t.Closed = True
        Return Answer.Ok()
    End Function

    ''' <summary>
    ''' Type 1 = 入金, 2 = 出金。出金は端末の在高まで。締めの後は受け付けない。
    ''' </summary>
    Private Function DepositAndWithdrawal(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim t As TerminalState = Terminal(term)
        Dim amount As Integer = Int(f, "Amount")
        Dim type As Integer = Int(f, "Type")
        ' The request's content is checked before the closed state, so a bad request gets
        ' ERROR_REQUIRED even after closing.
        If amount <= 0 OrElse (type <> 1 AndAlso type <> 2) Then Return New Answer(ERROR_REQUIRED, "入出金の内容が不正です。")
        If t.Closed Then Return New Answer(ERROR_CLOSED, "本日の締めは済んでいます。")
        ' A withdrawal can empty the cash but cannot make it negative. With 10000 in cash,
        ' withdrawing 12000 gives ERROR_SHORT_OF_CASH.
        If type = 2 AndAlso amount > t.Cash Then Return New Answer(ERROR_SHORT_OF_CASH, String.Format("出金額が在高({0})を超えています。", t.Cash))
        t.Cash += If(type = 1, amount, -amount)
        Return Answer.Ok()
    End Function

    Private Function EntryOrder(ByVal f As Dictionary(Of String, String)) As Answer
        Dim rm As Room = FindRoom(Str(f, "Room"))
        ' An occupied room given in Room is used first, and otherwise the first room the CardCode
        ' matches.
        If rm Is Nothing OrElse Not rm.Occupied Then
            Dim rooms As List(Of Room) = CardRooms(Str(f, "CardCode"))
            If rooms.Count = 0 Then Return CardError(Str(f, "CardCode"))
            rm = rooms(0)
        End If
        Dim cnt As Integer = Int(f, "Count")
        Dim add As New List(Of RoomItem)
        For i = 1 To cnt
            Dim it As Item = FindItem(Str(f, "SD" & i & "_ItemCode"))
            ' Each line must name a known item at exactly its master price, with a positive
            ' amount. The first bad line rejects the whole order.
            If it Is Nothing OrElse Int(f, "SD" & i & "_Price") <> it.Price OrElse Int(f, "SD" & i & "_Amount") <= 0 Then Return New Answer(ERROR_ORDER_INVALID_DETAIL, String.Format("注文{0}行目が不正です。", i))
            add.Add(New RoomItem With {.Item = it, .Amount = Int(f, "SD" & i & "_Amount"), .Time = DateTime.Now})
        Next
        ' Lines are collected first and added only when every line is valid. A Count of 0 or a
        ' missing Count is refused here.
        If add.Count = 0 Then Return New Answer(ERROR_ORDER_INVALID_DETAIL, "注文がありません。")
        rm.Items.AddRange(add)
        Return Answer.Ok()
    End Function

    Private Function TvQuery(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim m As Member = FindMember(Str(f, "CardCode"))
        If m Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する会員がありません。")
        If m.Expires < BusinessDate Then Return New Answer(ERROR_INVALID_CARD, "この会員カードは有効期限切れです。")
        ' Coupons are only checked here. Neither coupon is stored or applied to anything.
        If Str(f, "CouponData") <> "" AndAlso CouponError(Coupons.FirstOrDefault(Function(x) x.QR = Str(f, "CouponData"))) IsNot Nothing Then Return New Answer(ERROR_COUPON_ERROR, "このクーポンは使用できません。")
        If Int(f, "DiscountCD") <> 0 AndAlso CouponError(Coupons.FirstOrDefault(Function(x) x.Code = Int(f, "DiscountCD"))) IsNot Nothing Then Return New Answer(ERROR_COUPON_ERROR, "このクーポンは使用できません。")
        ' The member is kept for this terminal, but TvEntrySales looks the member up again from
        ' MemberCD and does not read this entry.
        TvMembers(term) = m
        Return Answer.Ok()
    End Function

    ''' <summary>
    ''' The sale needs a known member but does not check expiry, unlike TvQuery.
    ''' </summary>
    Private Function TvEntrySales(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim m As Member = FindMember(Str(f, "MemberCD"))
        If m Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する会員がありません。")
        Dim total As Integer = 0
        For i = 1 To Int(f, "Count")
            Dim it As Item = FindItem(Str(f, "SD" & i & "_ItemCode"))
            If it Is Nothing OrElse Int(f, "SD" & i & "_Price") <> it.Price Then Return New Answer(ERROR_ORDER_INVALID_DETAIL, String.Format("明細{0}行目が不正です。", i))
            total += it.Price * Int(f, "SD" & i & "_Amount")
        Next
        ' The request's TotalAmount must equal the sum of price × amount over the lines.
        If total <> Int(f, "TotalAmount") Then Return New Answer(ERROR_ORDER_INVALID_DETAIL, String.Format("合計({0})が明細と一致しません。", Int(f, "TotalAmount")))
        If Int(f, "PaymentType") = 1 Then
            ' For a cash sale, inserted minus change must equal the total before it is added to
            ' the terminal's cash.
            If Int(f, "InsertedCash") - Int(f, "ChangeCash") <> total Then Return New Answer(ERROR_AMOUNT_MISMATCH, "お預り金額が一致しません。")
            Terminal(term).Cash += total
        End If
        ' The member earns one point for each full 100 of the sale, so 1250 earns 12 points.
        m.Points += total \ 100
        TvMembers.Remove(term)
        Dim a As Answer = Answer.Ok()
        a.Add("MemberCD", CLng(m.Code))
        a.Add("PointGain", total \ 100)
        a.Add("AvailablePoints", m.Points)
        Return a
    End Function

#End Region

#Region "受付 (AlreLor: ccp/cic/cij/col/gri/gim)"

    ''' <summary>
    ''' A coupon is validated by its QR text only. A member code is optional and is checked only for
    ''' existence.
    ''' </summary>
    Private Function ValidateCoupon(ByVal f As Dictionary(Of String, String)) As Answer
        Dim cp As Coupon = Coupons.FirstOrDefault(Function(x) x.QR = Str(f, "CouponQR"))
        If CouponError(cp) IsNot Nothing Then Return CouponError(cp)
        If Str(f, "MemberCode") <> "" AndAlso FindMember(Str(f, "MemberCode")) Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する会員がありません。")
        Dim a As Answer = Answer.Ok()
        a.Add("CouponCode", cp.Code)
        a.Add("CouponName", cp.Name)
        Return a
    End Function

    ''' <summary>
    ''' 受付票: ReceptionReceipt1_/2_&lt;端末&gt;.txt (Shift_JIS) と、それを示す ReceptionQR。
    ''' </summary>
    Private Function Reception(ByVal term As Integer, ByVal rm As Room) As Answer
        Dim a As Answer = Answer.Ok()
        ' The QR text is R, then the room number padded to four digits, then GuestID. Room 12 with
        ' GuestID 345 gives "R0012345".
        Dim qr As String = String.Format("R{0:D4}{1}", rm.No, rm.GuestID)
        Dim head As New List(Of String) From {StoreName, "受付票", rm.Name, String.Format("入室 {0:yyyy/MM/dd HH:mm}", rm.Checkin)}
        ' The planned leave time is check-in plus the booked minutes, and the count is the sum of
        ' all four guest types.
        Dim tail As New List(Of String) From {String.Format("退室予定 {0:HH:mm}", rm.Checkin.AddMinutes(rm.Minutes)), String.Format("人数 {0}", rm.Guests.Sum()), qr}
        File.WriteAllText(Path.Combine(WorkPath, String.Format("ReceptionReceipt1_{0:000}.txt", term)), String.Join(vbCrLf, head) & vbCrLf, SJIS)
        File.WriteAllText(Path.Combine(WorkPath, String.Format("ReceptionReceipt2_{0:000}.txt", term)), String.Join(vbCrLf, tail) & vbCrLf, SJIS)
        a.Add("ReceptionQR", qr)
        Return a
    End Function

    Private Function ReceptionCheckin(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim rm As Room = FindRoom(Str(f, "RoomNumber"))
        Dim err As Answer = CheckinError(term, rm, Str(f, "MemberCode"), Int(f, "Course"))
        If err IsNot Nothing Then Return err
        Dim c As Course = Nothing
        Courses.TryGetValue(Int(f, "Course"), c)
        ' A positive UsageMinutes overrides the course length. With neither, the stay length is 0.
        Dim minutes As Integer = If(Int(f, "UsageMinutes") > 0, Int(f, "UsageMinutes"), If(c Is Nothing, 0, c.Minutes))
        Occupy(rm, FindMember(Str(f, "MemberCode")), Str(f, "MemberName"), c, minutes, DateTime.Now,
               {Int(f, "Type1Number"), Int(f, "Type2Number"), Int(f, "Type3Number"), Int(f, "Type4Number")})
        ' This replaces the AycdItemCode that Occupy leaves in place, even with an empty value.
        rm.AycdItemCode = Str(f, "AycdItemCode")
        WriteRoomList()
        Return Reception(term, rm)
    End Function

    Private Function ReceptionJoin(ByVal term As Integer, ByVal f As Dictionary(Of String, String)) As Answer
        Dim rm As Room = FindRoom(Str(f, "RoomNumber"))
        If rm Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する部屋がありません。")
        If Not rm.Occupied Then Return New Answer(ERROR_ROOM_UNAVAILABLE, "ご利用中の部屋ではありません。")
        ' New guests are added to the counts of the current stay. GuestID is unchanged, so the
        ' slip shows the same QR as at check-in.
        For i = 0 To 3
            rm.Guests(i) += Int(f, "Type" & (i + 1) & "Number")
        Next
        ' An empty AycdItemCode keeps the existing code.
        If Str(f, "AycdItemCode") <> "" Then rm.AycdItemCode = Str(f, "AycdItemCode")
        Return Reception(term, rm)
    End Function

    Private Function ReceptionLeave(ByVal f As Dictionary(Of String, String)) As Answer
        Dim rm As Room = FindRoom(Str(f, "RoomNumber"))
        If rm Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する部屋がありません。")
        If Not rm.Occupied Then Return New Answer(ERROR_ROOM_UNAVAILABLE, "ご利用中の部屋ではありません。")
        ' All four counts are checked before any is subtracted, so a refused request changes
        ' nothing.
        For i = 0 To 3
            If Int(f, "Type" & (i + 1) & "Number") > rm.Guests(i) Then Return New Answer(ERROR_REQUIRED, "退室人数が在室人数を超えています。")
        Next
        For i = 0 To 3
            rm.Guests(i) -= Int(f, "Type" & (i + 1) & "Number")
        Next
        ' The room is vacated only when the last guest leaves, and ROOM.LST is rewritten then.
        If rm.Guests.Sum() = 0 Then
            rm.Vacate()
            WriteRoomList()
        End If
        Return Answer.Ok()
    End Function

    Private Function RoomStatus(ByVal rm As Room) As List(Of KeyValuePair(Of String, String))
        Dim a As Answer = Answer.Ok()
        ' Twelve zeros fill the yyyyMMddHHmm fields when there is no time to report.
        Dim none As String = "000000000000"
        a.Add("Status", If(rm.Occupied, 1, 0))
        a.Add("EntryTime", If(rm.Occupied, rm.Checkin.ToString("yyyyMMddHHmm"), none))
        a.Add("UsageMinutes", rm.Minutes)
        a.Add("ExitTime", If(rm.Occupied, rm.Checkin.AddMinutes(rm.Minutes).ToString("yyyyMMddHHmm"), none))
        For i = 0 To 3
            a.Add("Type" & (i + 1) & "Number", rm.Guests(i))
        Next
        a.Add("Course", If(rm.Course Is Nothing, 0, rm.Course.ID))
        ' RoomStatus uses an Answer only to reuse Add's conversions, and it returns just its item
        ' list.
        a.Add("AycdType", If(rm.AycdItemCode = "", "0", "1"))
        ' The AYCD end time is the same as ExitTime, check-in plus the booked minutes.
        a.Add("AycdEndTime", If(rm.AycdItemCode = "", none, rm.Checkin.AddMinutes(rm.Minutes).ToString("yyyyMMddHHmm")))
        Return a.Data
    End Function

    ''' <summary>
    ''' 部屋番号なし(または 0)なら全室を Room&lt;4桁&gt; のブロックで、あればその部屋だけを平らに返す。
    ''' </summary>
    Private Function GetRoomStatus(ByVal f As Dictionary(Of String, String)) As Answer
        Dim a As Answer = Answer.Ok()
        ' A RoomNumber that is missing, 0 or not numeric all make Int give 0, so each of them
        ' lists every room as a block named like Room0012.
        If Int(f, "RoomNumber") = 0 Then
            For Each rm In Rooms.Values
                a.Blocks.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))("Room" & rm.No.ToString("D4"), RoomStatus(rm)))
            Next
            Return a
        End If
        Dim r As Room = FindRoom(Str(f, "RoomNumber"))
        If r Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する部屋がありません。")
        ' A single room is answered as flat items, with no block.
        a.Data = RoomStatus(r)
        Return a
    End Function

    Private Function GetItem(ByVal f As Dictionary(Of String, String)) As Answer
        Dim it As Item = FindItem(Str(f, "ItemCode"))
        If it Is Nothing Then Return New Answer(ERROR_UNREGISTERED_CARD, "該当する商品がありません。")
        Dim a As Answer = Answer.Ok()
        ' The answer gives the master's own code, so a request for "007" that matches item "7"
        ' returns "7".
        a.Add("ItemCode", it.Code)
        a.Add("ItemName", it.Name)
        a.Add("Price", it.Price)
        Return a
    End Function

#End Region

End Class
