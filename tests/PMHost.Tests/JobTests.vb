Imports System.Net.Sockets
Imports System.Text
Imports SELNOTIA.PMHost

''' <summary>
''' キオスクのクライアントクラスで、起動中の PMHost の WCF エンドポイントからジョブを通す。
''' 結果はバックオフィス代用 (stubs/BackOffice, backoffice.xml) の状態から決まる。端末 ID はテストごとに別。
''' </summary>
<Collection("PMHost")>
Public Class JobTests
    ''' <summary>
    ''' Shared RunningHost that xUnit passes to every test of the PMHost collection. Tests read its
    ''' work folder and back office log through it, and stop or restart its back office.
    ''' </summary>
    Private ReadOnly H As RunningHost

    Public Sub New(ByVal h As RunningHost)
        Me.H = h
    End Sub

    ''' <summary>
    ''' Builds a one-element payment list with method 1, which these tests use for cash. Received
    ''' minus changed is the amount actually taken: Cash(3000, 600) takes 2400.
    ''' </summary>
    Private Shared Function Cash(ByVal received As Integer, ByVal changed As Integer) As PaymentDetails()
        Return {New PaymentDetails With {.PaymentMethod = 1, .ReceivedAmount = received, .ChangedAmount = changed}}
    End Function

    ' 部屋カードで精算: 照会 → 現金で確定 (明細と伝票番号) → 領収書
    <Fact>
    Public Sub CheckoutByRoomCardWithCashAndRyoshusho()
        Using c = Host.Client(11)
            ' The bill is looked up by room number "201", with coupon ID "C100" as the last
            ' argument. The expected totals follow from 1500 room plus 1000 food, which is 2500,
            ' less the coupon's 100, which gives 2400 billed.
            Dim ri = c.RequestCheckout2("201", True, False, Nothing, 0, "", 0, "", 0, "C100")
            Assert.Equal(0, ri.ResultCode)
            Assert.Equal("鈴木一郎", ri.GuestName)
            Assert.Equal(1500, ri.TotalRoomCharge)      ' 60分 1000 + 延長 500
            Assert.Equal(1000, ri.TotalFoodCharge)
            Assert.Equal(2400, ri.BilledAmount)         ' クーポン 100円引き
            Assert.Equal("生ビール", ri.Items.Single().Name)
            ' A commit paying 2000 against the 2400 bill is answered with 41. The bill stays open,
            ' since the next commit on the same session succeeds.
            Assert.Equal(41, c.CommitCheckout(1, Nothing, Cash(2000, 0)).ResultCode)
            ' 3000 received with 600 change leaves exactly the 2400 billed.
            Dim pr = c.CommitCheckout(1, Nothing, Cash(3000, 600))
            Assert.Equal(0, pr.ResultCode)
            Assert.Matches("合計 +2,400", pr.ReceiptData)
            Assert.Contains("伝票番号 " & pr.SlipNo, pr.ReceiptData)
            Assert.True(pr.CanIssueRyoshusho)
            ' The room turns vacant only after the commit has gone through, so the test polls the
            ' room list instead of reading it once before issuing the receipt.
            Host.Wait(Function() c.GetRoomList().Single(Function(r) r.Number = 201).Status = 0, "room 201 vacant")
            Dim ry = c.RequestIssueRyoshusho(pr.SlipNo)
            ' 218 equals 2400 × 10 ÷ 110 with the fraction dropped.
            Assert.Equal(218, ry.TaxAmount)
            Assert.Equal("鈴木一郎 様", ry.ToName)
            ' A second issue for the same slip number is refused with 42.
            Assert.Equal(42, c.RequestIssueRyoshusho(pr.SlipNo).ResultCode)
        End Using
    End Sub

    ' 精算時に読んだクーポン (QR): 明細取得 (ProcType 4) で値引きが見え、OK (ProcType 1) で同じクーポンを ID で当てる。期限切れは 6
    <Fact>
    Public Sub CouponScannedAtCheckout()
        Using c = Host.Client(24)
            ' ProcType 4 with the scanned text "QR-C100" only reads the bill. The coupon code and
            ' ID it returns are passed back on the ProcType 1 call, which must give the same
            ' billed amount.
            Dim ri = c.RequestCheckout2("205", True, False, Nothing, 0, "QR-C100", 0, "", 4, "")
            Assert.Equal(0, ri.ResultCode)
            Assert.Equal((10, "C100", 100), (ri.CouponCode, ri.CouponID, ri.TotalDiscount))
            Assert.Equal(ri.TotalAmount - 100, ri.BilledAmount)
            Assert.False(ri.NonMember)
            Assert.Equal(ri.BilledAmount, c.RequestCheckout2("205", False, False, Nothing, ri.CouponCode, "", 0, "", 1, ri.CouponID).BilledAmount)
            Assert.Equal(6, c.RequestCheckout2("205", False, False, Nothing, 0, "QR-C999", 0, "", 4, "").ResultCode)
            ' Cancelling leaves room 205 occupied, which StoreAndRoomInformation and ErrorPaths
            ' rely on.
            Assert.Equal(0, c.CancelCheckout().ResultCode)
        End Using
    End Sub

    ' 会員カードで照会 (ポイント利用) してから取消: 取消後は確定できない
    <Fact>
    Public Sub CancelCheckoutDropsTheBill()
        Using c = Host.Client(12)
            ' A member card number is accepted in place of a room number and resolves to room 203.
            ' 2900 total minus 1000 points gives the 1900 billed.
            Dim ri = c.RequestCheckout2("10000203", True, True, Nothing, 0, "", 0, "", 0, Nothing)
            Assert.Equal("203", ri.RoomNumber)
            Assert.Equal(2900, ri.TotalAmount)
            Assert.Equal(1000, ri.PointUse)
            Assert.Equal(1900, ri.BilledAmount)
            Assert.Equal(0, c.CancelCheckout().ResultCode)
            ' After the cancel the session has no bill, so a commit of the full 1900 is answered
            ' with 40.
            Assert.Equal(40, c.CommitCheckout(1, Nothing, Cash(1900, 0)).ResultCode)
        End Using
    End Sub

    ' 旧来のカード精算: QueryCardInfo → BeginCheckout → Payment → EndCheckout
    <Fact>
    Public Sub CardCheckoutSequence()
        Using c = Host.Client(13)
            ' An 11-digit number is rejected with 4. Member 10000102 gets 2, the same code that
            ' card 10000202 returns at the end, after its own checkout.
            Assert.Equal(4, c.QueryCardInfo("12345678901").ResultCode)
            Assert.Equal(2, c.QueryCardInfo("10000102").ResultCode)
            Dim ci = c.QueryCardInfo("10000202")
            Assert.Equal("高橋二郎", ci.GuestName)
            Assert.False(ci.CanUsePoint)
            Assert.Equal(2500, ci.TotalCharge)
            ' BeginCheckout and Payment carry no card number: they act on the card read by the
            ' QueryCardInfo just before them in this session, so the calls must stay in this
            ' order.
            Dim ri = c.BeginCheckout(False)
            Assert.Equal("202", ri.RoomNumber)
            Assert.Equal(2500, ri.BilledAmount)
            Dim pr = c.Payment(1)
            Assert.Equal(0, pr.ResultCode)
            Assert.True(pr.SlipNo > 0)
            Assert.Equal(0, c.EndCheckout().ResultCode)
            Assert.Equal(2, c.QueryCardInfo("10000202").ResultCode)
        End Using
    End Sub

    ' チェックイン: 部屋の確保 → 確定、確保の取消
    <Fact>
    Public Sub CheckinRequestCommitAndAbort()
        ' Two clients are needed to show that a room held by one is refused to the other.
        Using c = Host.Client(14), other = Host.Client(15)
            ' The vacant count is taken before the checkin so that the drop by exactly one can be
            ' checked.
            Dim vacant = c.GetStoreInfo().VacantRooms
            Assert.Equal(0, c.RequestCheckin(101).ResultCode)
            Assert.Equal(2, other.RequestCheckin(101).ResultCode)
            ' Course 1 yields a one-hour stay, so check-out time is check-in time plus one hour.
            Dim info As New CheckinInfo With {.RoomNumber = "101", .RoomCourseID = 1, .MemberCode = "10000101", .TotalNumberOfGuests = 2, .NumberOfGuestType1 = 2}
            Dim r = c.CommitCheckinC(info)
            Assert.Equal("101号室", r.RoomName)
            Assert.Equal(TimeSpan.FromHours(1), r.StayingTime)
            Assert.Equal(TimeSpan.FromHours(1), r.CheckoutTime - r.CheckinTime)
            Host.Wait(Function() c.GetStoreInfo().VacantRooms = vacant - 1, "vacant rooms")
            ' Committing the same room again once it is occupied is answered with 2.
            Assert.Equal(2, c.CommitCheckinC(info).ResultCode)
            Assert.Equal(0, c.RequestCheckin(104).ResultCode)
            Assert.Equal(0, c.AbortCheckin().ResultCode)
            ' Once the first client aborts its hold on room 104, the other client can take it.
            Assert.Equal(0, other.RequestCheckin(104).ResultCode)
        End Using
    End Sub

    <Fact>
    Public Sub MultiCheckinChecksInEveryRoom()
        Using c = Host.Client(14)
            ' Both rooms are checked in by one call and the results come back in request order.
            ' Course 2 gives 180 minutes and course 1 gives 60.
            Dim rs = c.MultiCheckin({New CheckinInfo With {.RoomNumber = "102", .RoomCourseID = 2, .TotalNumberOfGuests = 1},
                                     New CheckinInfo With {.RoomNumber = "103", .RoomCourseID = 1, .TotalNumberOfGuests = 3}})
            Assert.Equal({"102", "103"}, rs.Select(Function(r) r.RoomNo))
            Assert.Equal({180.0, 60.0}, rs.Select(Function(r) r.StayingTime.TotalMinutes))
            ' Room 102 is now occupied, so a second checkin for it returns a single result with
            ' code 2.
            Assert.Equal(2, c.MultiCheckin({New CheckinInfo With {.RoomNumber = "102", .RoomCourseID = 1}}).Single().ResultCode)
        End Using
    End Sub

    ' 会員照会と IC カード照会
    <Fact>
    Public Sub VerifyMemberAndICCard()
        Using c = Host.Client(19)
            Dim m = c.VerifyMember("10000101")
            Assert.Equal("山田太郎", m.Name)
            Assert.True(m.IsValid)
            Assert.Equal("M", m.Gender)
            ' Member 10000103 is found but not valid. An unknown code is answered with 1 instead.
            Assert.False(c.VerifyMember("10000103").IsValid)
            Assert.Equal(1, c.VerifyMember("99999999").ResultCode)
            Assert.Equal("山田太郎", c.VerifyICCard("UID0101", "10000101").Info.GuestName)
            ' The card UID must match the member code given. The same UID with another member
            ' gives 4, and an unknown UID gives 1.
            Assert.Equal(4, c.VerifyICCard("UID0101", "10000102").ResultCode)
            Assert.Equal(1, c.VerifyICCard("UID9999", "10000101").ResultCode)
        End Using
    End Sub

    ' マスタとリソースファイル
    <Fact>
    Public Sub MastersAndResourceFiles()
        Using c = Host.Client(20)
            ' Code page 932 is Shift_JIS, the encoding the masters and the TCP messages use.
            Dim sjis As Encoding = Encoding.GetEncoding(932)
            Assert.Equal("1,一般" & vbCrLf & "2,会員" & vbCrLf, sjis.GetString(c.GetMaster("CHECKIN", False).Content))
            ' With the second argument True the master content comes gzip-compressed, so it is
            ' inflated before decoding.
            Using z As New IO.Compression.GZipStream(New MemoryStream(c.GetMaster("roomcors", True).Content), IO.Compression.CompressionMode.Decompress), r As New StreamReader(z, sjis)
                Assert.StartsWith("1,60分パック", r.ReadToEnd())
            End Using
            Assert.Equal(100, c.GetMaster("NOPE", False).ResultCode)
            ' The order of the file list is not relied on; the names are sorted before comparing.
            Assert.Equal({"101.jpg", "102.jpg"}, c.GetResourceFileList("ROOMIMGS").Item.Select(Function(i) i.Name).OrderBy(Function(n) n))
            ' The second byte of a JPEG file is D8 (start marker FF D8), which shows the image
            ' comes back as raw bytes.
            Assert.Equal(&HD8, c.GetResourceFile("ITEMIMGS", "3001.jpg").Content(1))
            ' A name that climbs out of the resource folder with ../ is refused with the same 100
            ' as an unknown master.
            Assert.Equal(100, c.GetResourceFile("CHECKIN", "../../MAGIC.INI").ResultCode)
        End Using
    End Sub

    ' 店舗と部屋の情報
    <Fact>
    Public Sub StoreAndRoomInformation()
        Using c = Host.Client(21)
            Dim v = c.GetVersion()
            Assert.Equal("KARAOKE", v.SystemType)
            Assert.Equal(1.95, v.MagicVersion)
            Assert.Equal(1.2, v.PMHostVersion)
            Assert.Equal(New Date(2026, 12, 15), c.GetBusinessDate())
            Assert.InRange(c.GetCurrentTime(), DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1))
            Dim rooms = c.GetRoomList()
            Assert.Equal(1, rooms.Single(Function(r) r.Number = 205).Status)
            Assert.Equal(0, rooms.Single(Function(r) r.Number = 110).Status)
            ' The store's vacant count must agree with the number of rooms whose status is 0.
            Assert.Equal(rooms.Count(Function(r) r.Status = 0), c.GetStoreInfo().VacantRooms)
            Dim ri = c.GetRoomInfo("205")
            Assert.Equal("渡辺五郎", ri.GuestName)
            Assert.Equal("10000205", ri.MemberCode)
            ' GetRoomInfo accepts a member code as well as a room number. Member 10000102 is
            ' answered with 2, and an unknown room with 1.
            Assert.Equal(2, c.GetRoomInfo("10000102").ResultCode)
            Assert.Equal(1, c.GetRoomInfo("777").ResultCode)
        End Using
    End Sub

    ' 日計と入出金 (入出金は続けて2回)
    <Fact>
    Public Sub DepositWithdrawalAndDailyClosing()
        Using c = Host.Client(16)
            ' Type 1 deposits 5000 and type 2 withdraws 4000. A further withdrawal of 2000, more
            ' than the 1000 now net deposited, is answered with 43.
            Assert.Equal(0, c.DepositAndWithdrawal(1, 5000).ResultCode)
            Assert.Equal(0, c.DepositAndWithdrawal(2, 4000).ResultCode)
            Assert.Equal(43, c.DepositAndWithdrawal(2, 2000).ResultCode)
            ' The closing totals repeat the movements above: 5000 in, 4000 out, and 1000 cash both
            ' expected and counted.
            Dim dci As New DailyClosingInfo With {.TotalSales = 0, .TotalDepositAmount = 5000, .TotalWithdrawAmount = 4000, .CollectCounts = "0", .ExpectedCashAmount = 1000, .ActualCashAmount = 1000, .ClerkID = 1}
            Assert.Equal(0, c.SendDailyClosingInfo(dci).ResultCode)
            ' Once the day is closed, a second closing and any further deposit are answered with
            ' 44.
            Assert.Equal(44, c.SendDailyClosingInfo(dci).ResultCode)
            Assert.Equal(44, c.DepositAndWithdrawal(1, 100).ResultCode)
        End Using
    End Sub

    ' 注文は部屋の明細に載る
    <Fact>
    Public Sub EntryOrderAddsToTheRoomBill()
        Using c = Host.Client(17)
            ' Price 1 for item 3002 is refused with 30. The same order object is then resent with
            ' price 400 and accepted.
            Dim order As New OrderData With {.RoomNumber = "206", .OrderID = 1, .Details = {New OrderDetail With {.ItemCode = 3002, .Amount = 2, .Price = 1}}}
            Assert.Equal(30, c.EntryOrder("206", order).ResultCode)
            order.Details(0).Price = 400
            Assert.Equal(0, c.EntryOrder("206", order).ResultCode)
            ' Two items at 400 give the 800 food charge on room 206's bill; the checkout is
            ' cancelled afterwards.
            Dim ri = c.RequestCheckout2("206", True, False, Nothing, 0, "", 0, "", 0, Nothing)
            Assert.Equal(800, ri.TotalFoodCharge)
            Assert.Equal(2, ri.Items.Single(Function(i) i.Name = "ポテト").Amount)
            Assert.Equal(0, c.CancelCheckout().ResultCode)
        End Using
    End Sub

    ' 転送端末 (TV)
    <Fact>
    Public Sub TvTerminalQuerySalesCancelAbort()
        Using c = Host.Client(18)
            ' Member 10000103, who is not valid in VerifyMemberAndICCard, is refused with 4.
            Assert.Equal(4, c.TV_QueryCheckin("10000103", True, 0, "", "").ResultCode)
            Assert.Equal(0, c.TV_QueryCheckin("10000101", True, 0, "", "http://127.0.0.1/x").ResultCode)
            ' The details add up to 500 + 400 = 900. A total of 1000 is therefore refused with 30,
            ' and the entry succeeds once the total is set to 900.
            Dim sales As New TV_SalesData With {.MemberCD = 10000101, .TotalAmount = 1000, .PaymentType = 1, .InsertedCash = 1000, .ChangeCash = 100,
                .Details = {New TV_SalesDetail With {.ItemCode = 3001, .Amount = 1, .Price = 500}, New TV_SalesDetail With {.ItemCode = 3002, .Amount = 1, .Price = 400}}}
            Assert.Equal(30, c.TV_EntrySales(sales).ResultCode)
            sales.TotalAmount = 900
            Dim si = c.TV_EntrySales(sales)
            Assert.Equal(10000101, si.MemberCD)
            Assert.Equal(9, si.PointGain)
            Assert.Equal(809, si.AvailablePoints)
            Assert.Equal(0, c.TV_CancelCheckin("10000101").ResultCode)
            ' A code with no checkin to cancel is answered with 1.
            Assert.Equal(1, c.TV_CancelCheckin("5").ResultCode)
            Assert.Equal(0, c.TV_AbortCheckin().ResultCode)
        End Using
    End Sub

    ' 端末状態は machines.csv に書かれ、mif はバックオフィスが取る
    <Fact>
    Public Sub UpdateTerminalStatusWritesMachinesCsv()
        Using c = Host.Client(0)
            ' The client is opened as terminal 0, but the status is filed under TerminalID 23.
            ' machines.csv gets lines of the form terminal, tag, value, and the back office log
            ' must show mif023.xml, with the ID zero-padded to three digits.
            c.UpdateTerminalStatus(New TerminalInfo With {.TerminalID = 23, .MoneyUnitStatus = "NORMAL", .MoneyUnitCounts = "1,2,3", .PrinterStatus = "OK"})
            Dim csv = File.ReadAllText(Path.Combine(H.Work, "machines.csv"))
            Assert.Contains("23,MNYS,NORMAL", csv)
            Assert.Contains("23,MNYC,1,2,3", csv)
            Host.Wait(Function() H.BackOfficeLog.ToString().Contains("mif023.xml <TerminalInfo>"), "mif taken")
        End Using
    End Sub

    ''' <summary>
    ''' TCP 端末の電文: ヘッダ 31 バイト (AppCode, 端末, IP, 伝票ID, シーケンス, 長さ16進) + Shift_JIS データ。
    ''' </summary>
    Private Shared Function Tcp(ByVal s As NetworkStream, ByVal id As Integer, ByVal data As String) As String
        ' Builds the 31-byte header as ASCII: 19 fixed characters, then id*100+1 in four digits at
        ' offset 19, then "0001", then the body's byte length as four hex digits at offset 27. For
        ' example, id 18 with body "10000204" ends in 1801 0001 0008.
        Dim sjis As Encoding = Encoding.GetEncoding(932)
        Dim body As Byte() = sjis.GetBytes(data)
        Dim pkt As Byte() = sjis.GetBytes(String.Format("2000050127000000050{0:0000}0001{1:X4}", id * 100 + 1, body.Length)).Concat(body).ToArray()
        s.Write(pkt, 0, pkt.Length)
        Dim head(30) As Byte, got As Integer
        ' NetworkStream.Read may return fewer bytes than asked, so both the header and the body
        ' are read in loops until they are complete.
        Do While got < 31 : got += s.Read(head, got, 31 - got) : Loop
        ' The reply carries id+10 in the same field: for request 18 (sent as 1801), the reply
        ' field divided by 100 must be 28.
        Assert.Equal(id + 10, CInt(Encoding.ASCII.GetString(head, 19, 4)) \ 100)
        ' VB array bounds are upper indexes, so the hex length minus one sizes the buffer to
        ' exactly that many bytes.
        Dim rest(Convert.ToInt32(Encoding.ASCII.GetString(head, 27, 4), 16) - 1) As Byte
        got = 0
        Do While got < rest.Length : got += s.Read(rest, got, rest.Length - got) : Loop
        Return sjis.GetString(rest)
    End Function

    ' TCP サーバ (Config.LocalPort): 時刻, カード照会, 精算, 支払, 終了, 取消
    <Fact>
    Public Sub TcpTerminalCheckout()
        Using cl As New TcpClient("127.0.0.1", Host.TcpPort), s = cl.GetStream()
            ' A 30-second read timeout makes a silent host fail the test with an exception instead
            ' of hanging it.
            s.ReadTimeout = 30000
            Assert.StartsWith("O" & Date.Now.ToString("yyyyMMdd"), Tcp(s, 11, ""))
            Assert.Equal("E004", Tcp(s, 18, "123"))
            Dim ci = Tcp(s, 18, "10000204")
            ' The reply is fixed-width: the name is padded with spaces, and the six characters
            ' from offset 38 hold "001000".
            Assert.StartsWith("O1伊藤四郎 ", ci)
            Assert.Equal("001000", ci.Substring(38, 6))
            ' The body is "1", the member code padded to 10, 52 spaces and "0", 64 characters in
            ' all. The reply names room 204.
            Assert.StartsWith("O3000204204号室", Tcp(s, 13, "1" & "10000204".PadRight(10) & New String(" "c, 52) & "0"))
            Dim pay = Tcp(s, 15, "00001")
            ' The eight characters from offset 14 of the payment reply hold a slip number, which
            ' must be positive.
            Assert.True(Integer.Parse(pay.Substring(14, 8)) > 0)
            Assert.Equal("O", Tcp(s, 17, ""))
            Assert.Equal("O", Tcp(s, 19, ""))
            ' After the end and cancel messages, the same card is answered with E002.
            Assert.Equal("E002", Tcp(s, 18, "10000204"))
        End Using
    End Sub

    ' 10 桁の会員コードは Integer を超えても業務システムへ送られ、その結果が返る
    <Fact>
    Public Sub TcpTenDigitMemberCode()
        Using cl As New TcpClient("127.0.0.1", Host.TcpPort), s = cl.GetStream()
            s.ReadTimeout = 30000
            ' 3000000001 is above Integer.MaxValue (2147483647) and already ten characters long,
            ' so it fills the member field of the id-13 body with no padding.
            Assert.Equal("E001", Tcp(s, 18, "3000000001"))
            Assert.Equal("E001", Tcp(s, 13, "1" & "3000000001" & New String(" "c, 52) & "0"))
        End Using
    End Sub

    ' エラー: セッションなし (9), バックオフィスの結果コードはそのまま, 受付なし (3, 30 秒待つ)
    <Fact>
    Public Sub ErrorPaths()
        Using c = Host.Client(0)
            ' Terminal 0 has not started a checkout here, so the cancel finds no session.
            Assert.Equal(9, c.CancelCheckout().ResultCode)
        End Using
        Using c = Host.Client(22)
            ' Coupon C999 makes the back office answer 6, and its message is passed through word
            ' for word.
            Dim ri = c.RequestCheckout2("205", True, False, Nothing, 0, "", 0, "", 0, "C999")
            Assert.Equal(6, ri.ResultCode)
            Assert.Equal("このクーポンは使用できません。", ri.ResultMessage)
            ' With the back office stopped, AbortCheckin is answered with 3. Finally restarts it
            ' so later tests in the collection find it running.
            H.StopBackOffice()
            Try
                Dim r = c.AbortCheckin()
                Assert.Equal(3, r.ResultCode)
                Assert.Equal("時間内に応答しませんでした。", r.ResultMessage)
            Finally
                H.StartBackOffice()
            End Try
        End Using
    End Sub
End Class
