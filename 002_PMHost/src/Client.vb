Imports System.Text
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports System.Xml

''' <summary>
''' Serves one terminal socket on its own thread. Each request packet becomes an XML request file in
''' Config.WorkPath, and the thread waits for an acceptance file and then a result file from another
''' process. The result is packed into a fixed-width reply and sent on the same socket.
''' </summary>
Public Class Client
    ''' <summary>
    ''' Numbers this client's exchange files with three digits (7 gives coi007.xml) and keys
    ''' CurrentMember; ThreadProc may replace it from each packet's SourceIP.
    ''' </summary>
    Private _ID As Integer
    Private _Worker As Thread
    Private _Socket As Socket
    ''' <summary>
    ''' Latest request; the Process methods read its Data and TerminalNo and echo its SequenceNo in
    ''' their replies.
    ''' </summary>
    Private _Packet As Packet

    ''' <summary>
    ''' Message type codes; a MessageID on the wire carries one of these times 100 plus a rolling
    ''' two-digit counter, see GetMessageID.
    ''' </summary>
    Private Const MESSAGEID_STATUSREQUEST As Integer = 20
    Private Const MESSAGEID_STATUSRESPONSE As Integer = 10
    Private Const MESSAGEID_TIMEREQUEST As Integer = 11
    Private Const MESSAGEID_TIMERESPONSE As Integer = 21
    Private Const MESSAGEID_CHECKINREQUEST As Integer = 12
    Private Const MESSAGEID_CHECKINRESPONSE As Integer = 22
    Private Const MESSAGEID_CHECKOUTREQUEST As Integer = 13
    Private Const MESSAGEID_CHECKOUTRESPONSE As Integer = 23
    Private Const MESSAGEID_PAYMENTREQUEST As Integer = 15
    Private Const MESSAGEID_PAYMENTRESPONSE As Integer = 25
    Private Const MESSAGEID_FINISHTRANSACTIONREQUEST As Integer = 17
    Private Const MESSAGEID_FINISHTRANSACTIONRESPONSE As Integer = 27
    Private Const MESSAGEID_CARDINFOREQUEST As Integer = 18
    Private Const MESSAGEID_CARDINFORESPONSE As Integer = 28
    Private Const MESSAGEID_CANCELOPERATIONREQUEST As Integer = 19
    Private Const MESSAGEID_CANCELOPERATIONRESPONSE As Integer = 29

    ''' <summary>
    ''' Shared by every client and advanced with Interlocked, so concurrent threads draw distinct
    ''' values.
    ''' </summary>
    Private Shared _MessageCounter As Integer
    Private Shared _SequenceCounter As Integer

    ''' <summary>
    ''' Milliseconds, applied as the socket's ReceiveTimeout.
    ''' </summary>
    Private Const TIMEOUT As Integer = 5000
    ''' <summary>
    ''' First character of every reply's Data: OK, or error followed by a three-digit status.
    ''' </summary>
    Private Const STATUS_OK As Char = "O"c
    Private Const STATUS_ERROR As Char = "E"c

    ''' <summary>
    ''' Exchange file name prefixes, each followed by the three-digit _ID; DeleteResultFile's prefix
    ''' list must stay in step with these plus "ret".
    ''' </summary>
    Private Const FID_CARDINFO As String = "coi"
    Private Const FID_CHECKOUT As String = "coc"
    Private Const FID_PAYMENT As String = "cop"
    Private Const FID_FINISH As String = "cof"
    Private Const FID_ABORT As String = "coa"

    ''' <summary>
    ''' Member code last seen per _ID, shared by all clients and guarded by SyncLock; card-info and
    ''' checkout requests set it, while payment, finish and cancel read it.
    ''' </summary>
    Private Shared CurrentMember As New Dictionary(Of Integer, Long)

    ''' <summary>
    ''' Mod binds tighter than +, so GetMessageID(22) with the counter reaching 137 gives 2200 + 37
    ''' = 2237; ThreadProc recovers the type with \ 100.
    ''' </summary>
    Shared Function GetMessageID(ByVal id As Integer) As Integer
        Return id * 100 + Interlocked.Increment(_MessageCounter) Mod 100
    End Function

    ''' <summary>
    ''' Wraps to 0 after 9999, so the value never exceeds four digits.
    ''' </summary>
    Shared Function GetSequenceNo() As Integer
        Return Interlocked.Increment(_SequenceCounter) Mod 10000
    End Function

    ''' <summary>
    ''' Throws KeyNotFoundException when nothing was recorded for id, so a payment, finish or cancel
    ''' before any card-info or checkout for that ID is logged by ThreadProc and gets no reply.
    ''' </summary>
    Private Shared Function GetCurrentMember(ByVal id As Integer) As Long
        SyncLock CurrentMember
            Return CurrentMember(id)
        End SyncLock
    End Function

    Private Shared Sub SetCurrentMember(ByVal id As Integer, ByVal memberCD As Long)
        SyncLock CurrentMember
            CurrentMember(id) = memberCD
        End SyncLock
    End Sub

    ''' <summary>
    ''' The timeout is set before the worker starts, so every Receive in ThreadProc is bounded.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal sock As Socket)
        _ID = id
        _Socket = sock
        sock.ReceiveTimeout = TIMEOUT
        _Worker = New Thread(AddressOf ThreadProc)
        _Worker.Start()
    End Sub

    ''' <summary>
    ''' Loops until disconnect or shutdown: it reads one whole packet, dispatches it to a handler
    ''' that replies synchronously, and cleans up this ID's exchange files around each pass.
    ''' </summary>
    Private Sub ThreadProc()
        Dim buf As Byte() = New Byte(1023) {}

        Do
            ' Clears leftover files for this ID before waiting, so a stale acceptance or result
            ' from an earlier exchange cannot be taken for a new one.
            DeleteResultFile()
            Try
                ' Waits up to 10,000 microseconds (10 ms) for data or a closed connection.
                If _Socket.Poll(10000, SelectMode.SelectRead) Then
                    Dim recvlen As Integer
                    Dim cur As Integer = 0
                    Try
                        While True
                            ' Appends after the bytes already read, since one packet may arrive
                            ' over several Receive calls.
                            recvlen = _Socket.Receive(buf, cur, buf.Length - cur, SocketFlags.None)
                            ' Zero bytes means the peer closed the connection, which ends the
                            ' worker thread.
                            If recvlen = 0 Then
                                Return
                            End If
                            cur += recvlen
                            If cur >= 2 Then
                                ' The first two bytes must match the fixed header; otherwise the
                                ' partial data is dropped and the next pass starts with cur back
                                ' at 0.
                                If buf(0) <> &H32S OrElse buf(1) <> &H30S Then
                                    Logger.Write("Bad Packet")
                                    Continue Do
                                End If
                            End If
                            ' The 31-byte header is complete here; its body length is four
                            ' hexadecimal characters at offset 27, so "0040" means 64 body bytes
                            ' and the packet is whole at 95 bytes.
                            If cur >= 31 Then
                                Dim mlen As Integer
                                Try
                                    mlen = Convert.ToInt32(System.Text.Encoding.Default.GetString(buf, 27, 4), 16)
                                    If cur >= mlen + 31 Then
                                        Exit While
                                    End If
                                Catch ex As Exception
                                    Logger.Write("Bad Length")
                                    Continue Do
                                End Try
                            End If
                        End While
                    Catch ex As TimeoutException
                        Logger.Write("Receive Timeout")
                        Continue Do
                    End Try

                    _Packet = New Packet(buf)
                    Try
                        ' Characters 9 to 11 of SourceIP become the ID, so the sender decides
                        ' which exchange files and CurrentMember entry this request uses; if
                        ' parsing fails, the previous ID stays.
                        _ID = Integer.Parse(_Packet.SourceIP.Substring(9, 3))
                    Catch ex As Exception

                    End Try

                    ' Integer division drops the counter digits, so 1842 \ 100 = 18 selects the
                    ' card-info handler; any other type gets no reply.
                    Select Case _Packet.MessageID \ 100
                        Case MESSAGEID_TIMEREQUEST
                            ProcessTimeRequest()
                        Case MESSAGEID_CARDINFOREQUEST
                            ProcessCardInfoRequest()
                        Case MESSAGEID_CHECKOUTREQUEST
                            ProcessCheckoutRequest()
                        Case MESSAGEID_PAYMENTREQUEST
                            ProcessPaymentRequest()
                        Case MESSAGEID_FINISHTRANSACTIONREQUEST
                            ProcessFinishRequest()
                        Case MESSAGEID_CANCELOPERATIONREQUEST
                            ProcessCancelRequest()
                        Case Else

                    End Select
                Else
                    ' With no data pending, the loop ends on disconnect or server shutdown;
                    ' otherwise it idles 100 ms before polling again.
                    If _Socket.Connected = False OrElse Server.Aborting Then
                        Exit Do
                    Else
                        Thread.Sleep(100)
                    End If
                End If

            Catch ex As SocketException
                ' 切断・接続失敗・タイムアウトで抜ける
                Exit Do

            Catch ex As Exception
                ' Any other error, such as a parse failure or a missing result key inside a
                ' handler, is logged and the loop continues, so that request goes unanswered.
                Logger.Write(ex.ToString())
            Finally
                ' Errors from this cleanup are swallowed so they cannot end the thread.
                Try
                    DeleteResultFile()
                Catch ex As Exception

                End Try

            End Try

        Loop
    End Sub

    Private Sub ProcessStatus()
        _Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Dim p As New Packet
        p.MessageID = GetMessageID(MESSAGEID_STATUSREQUEST)
        ' Unlike the replies, this message takes a fresh sequence number instead of echoing a
        ' request's.
        p.SequenceNo = GetSequenceNo()
        p.SourceIP = Util.GetIPAddressString

        _Socket.Send(p.ToByteArray)
    End Sub

    Private Sub ProcessTimeRequest()

        Dim p As New Packet
        p.MessageID = GetMessageID(MESSAGEID_TIMERESPONSE)
        p.SequenceNo = _Packet.SequenceNo
        p.SourceIP = Util.GetIPAddressString

        Dim n As Date = Date.Now
        ' DayOfWeek + 1 numbers Sunday 1 through Saturday 7, so on a Monday at 09:05:30 the data
        ' is O, the eight-digit date, then 2090530.
        p.Data = String.Format("{0}{1:yyyyMMdd}{2}{3:HHmmss}", STATUS_OK, n, n.DayOfWeek + 1, n)

        _Socket.Send(p.ToByteArray)
    End Sub

    Private Sub ProcessCardInfoRequest()
        Dim memberCD As Long
        ' Accepts only codes strictly between 10000000 and 9999999999; anything else, including
        ' non-numeric text, becomes 0 and is answered E004 without contacting the other process.
        If Long.TryParse(_Packet.Data, memberCD) AndAlso memberCD > 10000000 AndAlso memberCD < 9999999999 Then
            'OK
        Else
            memberCD = 0
        End If

        Dim st As Integer
        Dim msg As String = "", data As Dictionary(Of String, String) = Nothing
        Dim GuestName As String = "", TotalCharge As Integer, CanUsePoint As Boolean, GuestType As Integer, AvailablePoints As Integer, PointsToUse As Integer = 0
        Dim Expires As String = "        "

        If memberCD > 0 Then
            Dim indic As New Dictionary(Of String, String)
            indic.Add("MemberCD", memberCD.ToString)
            indic.Add("TerminalID", _Packet.TerminalNo.ToString)
            WriteXml(FID_CARDINFO, "BeginCheckout", indic)
            ' Recording the member lets later payment, finish and cancel requests for this ID use
            ' it without the code being sent again.
            SetCurrentMember(_ID, memberCD)

            ' A missing acceptance file or an unreadable or late result both report status 3.
            If Not WaitForAccept(FID_CARDINFO) Then
                st = 3
            ElseIf Not ReadResult(st, msg, data) Then
                st = 3
            Else
                ' A nonzero ResultCode passes through as the error status (12 becomes E012); on
                ' zero, every listed key must be present or the lookup throws.
                If st = 0 Then
                    GuestName = data("GuestName")
                    TotalCharge = Integer.Parse(data("TotalCharge"))
                    CanUsePoint = Boolean.Parse(data("CanUsePoint"))
                    GuestType = Integer.Parse(data("GuestType"))
                    AvailablePoints = Integer.Parse(data("AvailablePoints"))
                    Expires = data("Expires")
                    PointsToUse = Integer.Parse(data("PointsToUse"))
                End If
            End If
        Else
            st = 4
        End If

        Dim p As New Packet
        p.MessageID = GetMessageID(MESSAGEID_CARDINFORESPONSE)
        p.SequenceNo = _Packet.SequenceNo
        p.SourceIP = Util.GetIPAddressString

        If st = 0 Then
            Dim sb As New StringBuilder

            sb.Append(STATUS_OK)
            If CanUsePoint Then
                sb.Append("1")
            Else
                sb.Append("0")
            End If
            ' Each field has a fixed width, and numbers are assumed to fit their digit count;
            ' ToString("000000") writes more digits for larger values, which shifts later fields.
            sb.Append(Util.PadRightSJIS(GuestName, 40))
            ' The gross charge goes out unsigned; the signed net amount follows at the end.
            sb.Append(Math.Abs(TotalCharge).ToString("000000"))
            sb.Append(GuestType.ToString)
            sb.Append(AvailablePoints.ToString("000000"))
            sb.Append(PointsToUse.ToString("000000"))
            sb.Append(PointsToUse.ToString("000000"))
            sb.Append(Expires)
            ' Net charge after points: 5000 with 800 points gives "+004200", while 500 with 800
            ' points gives "-000300".
            TotalCharge -= PointsToUse
            If TotalCharge >= 0 Then
                sb.Append("+")
            Else
                sb.Append("-")
            End If
            sb.Append(Math.Abs(TotalCharge).ToString("000000"))

            p.Data = sb.ToString
        Else
            ' Error replies are E plus the status in three digits, so status 3 gives E003.
            p.Data = String.Format("{0}{1:000}", STATUS_ERROR, st)
        End If

        _Socket.Send(p.ToByteArray)
    End Sub

    Private Sub ProcessCheckoutRequest()
        ' Request Data is fixed-position: payment method at 0, member code in the next ten
        ' characters, point flag at 63; shorter data makes Substring throw and the request goes
        ' unanswered.
        Dim PaymentMethod As Integer = Integer.Parse(_Packet.Data.Substring(0, 1))
        Dim memberCD As Long = Long.Parse(_Packet.Data.Substring(1, 10).Trim)
        Dim UsePoint As Boolean = (_Packet.Data.Substring(63, 1) = "1")
        ' Taken from the request itself, replacing any member left by an earlier card-info request
        ' for this ID.
        SetCurrentMember(_ID, memberCD)

        Dim indic As New Dictionary(Of String, String)
        indic.Add("MemberCD", memberCD.ToString)
        indic.Add("UsePoint", UsePoint.ToString)
        indic.Add("TerminalID", _Packet.TerminalNo.ToString)
        WriteXml(FID_CHECKOUT, "Checkout", indic)

        Dim st As Integer
        Dim msg As String = ""
        Dim data As Dictionary(Of String, String) = Nothing
        Dim RoomNo As Integer, RoomName As String = "", GuestName As String = ""
        Dim CheckinDate As String = "", CheckoutDate As String = ""
        Dim CheckinTime As String = "", CheckoutTime As String = "", StayingTime As String = ""
        Dim NumberOfGuest1 As Integer, NumberOfGuest2 As Integer, NumberOfGuest3 As Integer, NumberOfGuest4 As Integer
        Dim TotalAmount As Integer, GuestType As Integer, AvailablePoints As Integer, PointsToUse As Integer, PointsGained As Integer, PointBalance As Integer
        Dim MemberExpires As String = ""
        Dim TotalCharge As Integer, Tax As Integer
        Dim Message1 As String = "", Message2 As String = ""
        Dim AmountRoom As Integer, AmountFood As Integer, AmountOther As Integer, AmountDiscount As Integer
        Dim lst As New List(Of String)

        If Not WaitForAccept(FID_CHECKOUT) Then
            st = 3
        ElseIf Not ReadResult(st, msg, data) Then
            st = 3
        Else
            If st = 0 Then
                RoomNo = Integer.Parse(data("RoomNo"))
                RoomName = data("RoomName")
                GuestName = data("GuestName")
                CheckinDate = data("CheckinDate")
                CheckoutDate = data("CheckoutDate")
                CheckinTime = data("CheckinTime")
                CheckoutTime = data("CheckoutTime")
                StayingTime = data("StayingTime")
                NumberOfGuest1 = Integer.Parse(data("NumberOfGuest1"))
                NumberOfGuest2 = Integer.Parse(data("NumberOfGuest2"))
                NumberOfGuest3 = Integer.Parse(data("NumberOfGuest3"))
                NumberOfGuest4 = Integer.Parse(data("NumberOfGuest4"))
                TotalAmount = Integer.Parse(data("TotalAmount"))
                GuestType = Integer.Parse(data("GuestType"))
                AvailablePoints = Integer.Parse(data("AvailablePoints"))
                PointsToUse = Integer.Parse(data("PointsToUse"))
                PointsGained = Integer.Parse(data("PointsGained"))
                PointBalance = Integer.Parse(data("PointBalance"))
                MemberExpires = data("MemberExpires")
                TotalCharge = Integer.Parse(data("TotalCharge"))
                Tax = Integer.Parse(data("Tax"))
                Message1 = data("Message1")
                Message2 = data("Message2")
                AmountRoom = Integer.Parse(data("AmountRoom"))
                AmountFood = Integer.Parse(data("AmountFood"))
                AmountOther = Integer.Parse(data("AmountOther"))
                AmountDiscount = Integer.Parse(data("AmountDiscount"))
                ' Only Item0 to Item99 are scanned, in that order, and only values containing a
                ' tab are kept; each must hold name, count and amount separated by tabs.
                For i As Integer = 0 To 99
                    Dim key As String = "Item" & i
                    If data.ContainsKey(key) Then
                        Dim val As String = data(key)
                        If val.IndexOf(ControlChars.Tab) >= 0 Then
                            lst.Add(val)
                        End If
                    End If
                Next
            End If
        End If

        Dim p As New Packet
        p.MessageID = GetMessageID(MESSAGEID_CHECKOUTRESPONSE)
        p.SequenceNo = _Packet.SequenceNo
        p.SourceIP = Util.GetIPAddressString

        If st = 0 Then
            Dim sb As New StringBuilder

            sb.Append(STATUS_OK)  ' OK
            sb.Append("3"c)  ' 3
            sb.Append("0"c)  ' 0
            sb.Append(RoomNo.ToString("00000"))  ' 5
            sb.Append(Util.PadRightSJIS(RoomName, 20))  ' 20
            sb.Append("000000000000")  ' 12
            sb.Append(Util.PadRightSJIS(GuestName, 40))    ' 40
            sb.Append(CheckinDate)  ' 8
            sb.Append(CheckoutDate)  '8
            sb.Append("00")    ' 2
            sb.Append(CheckinTime)  '4
            sb.Append(CheckoutTime)  '4
            sb.Append(StayingTime)  ' 2
            ' The total guest count is the sum of the four counts, written as two digits ahead of
            ' the individual counts.
            sb.Append((NumberOfGuest1 + NumberOfGuest2 + NumberOfGuest3 + NumberOfGuest4).ToString("00"))
            sb.Append(NumberOfGuest1.ToString("00"))
            sb.Append(NumberOfGuest2.ToString("00"))
            sb.Append(NumberOfGuest3.ToString("00"))
            sb.Append(NumberOfGuest4.ToString("00"))
            ' The point flag echoes the request, not the result.
            If UsePoint Then
                sb.Append("1")
            Else
                sb.Append("0")
            End If
            sb.Append(Math.Abs(TotalAmount).ToString("000000"))
            ' Appended with no fixed width, unlike the neighbouring numeric fields.
            sb.Append(GuestType)
            sb.Append(AvailablePoints.ToString("000000"))
            sb.Append(PointsToUse.ToString("000000"))
            sb.Append(PointsGained.ToString("000000"))
            sb.Append(PointBalance.ToString("000000"))
            sb.Append(MemberExpires)
            If TotalCharge >= 0 Then
                sb.Append("+")
            Else
                sb.Append("-")
            End If
            sb.Append(Math.Abs(TotalCharge).ToString("000000"))
            sb.Append(Tax.ToString("000000"))
            sb.Append(Util.PadRightSJIS(Message1, 40))
            sb.Append(New String(" "c, 40))
            sb.Append(Util.PadRightSJIS(Message2, 40))
            sb.Append(New String(" "c, 40))
            sb.Append("00")
            If AmountRoom >= 0 Then
                sb.Append("+")
            Else
                sb.Append("-")
            End If
            sb.Append(Math.Abs(AmountRoom).ToString("000000"))
            If AmountFood >= 0 Then
                sb.Append("+")
            Else
                sb.Append("-")
            End If
            sb.Append(Math.Abs(AmountFood).ToString("000000"))
            If AmountOther >= 0 Then
                sb.Append("+")
            Else
                sb.Append("-")
            End If
            sb.Append(Math.Abs(AmountOther).ToString("000000"))
            If AmountDiscount >= 0 Then
                sb.Append("+")
            Else
                sb.Append("-")
            End If
            sb.Append(Math.Abs(AmountDiscount).ToString("000000"))
            sb.Append(lst.Count.ToString("00"))

            ' Each kept item becomes a flag, a name in 24, 24 blanks, a signed two-digit count and
            ' a signed six-digit amount; "Beer<tab>2<tab>1200" gives 1, Beer padded, blanks, +02,
            ' +001200.
            For Each it In lst
                Dim fields() As String = it.Split(ControlChars.Tab)
                If fields(0).Trim = "" Then
                    sb.Append("0")
                Else
                    sb.Append("1")
                End If
                sb.Append(Util.PadRightSJIS(fields(0), 24))
                sb.Append(Util.PadRightSJIS(" ", 24))
                ' Count and amount must parse as integers, or the whole checkout reply is lost.
                Dim count As Integer = Integer.Parse(fields(1))
                Dim amount As Integer = Integer.Parse(fields(2))
                If count >= 0 Then
                    sb.Append("+")
                Else
                    sb.Append("-")
                End If
                sb.Append(Math.Abs(count).ToString("00"))
                If amount >= 0 Then
                    sb.Append("+")
                Else
                    sb.Append("-")
                End If
                sb.Append(Math.Abs(amount).ToString("000000"))
            Next
            p.Data = sb.ToString
        Else
            p.Data = String.Format("{0}{1:000}", STATUS_ERROR, st)
        End If

        _Socket.Send(p.ToByteArray)
    End Sub

    Private Sub ProcessPaymentRequest()

        Dim indic As New Dictionary(Of String, String)
        ' The member comes from the last card-info or checkout for this ID, not from this packet;
        ' the payment method is the single character at offset 4 of the request Data.
        indic.Add("MemberCD", GetCurrentMember(_ID).ToString)
        indic.Add("PaymentMethod", _Packet.Data.Substring(4, 1))
        indic.Add("TerminalID", _Packet.TerminalNo.ToString)
        WriteXml(FID_PAYMENT, "Payment", indic)

        Dim st As Integer
        Dim msg As String = "", data As Dictionary(Of String, String) = Nothing
        Dim SlipNo As Integer, GuestName As String = "", Message1 As String = "", Message2 As String = ""
        If Not WaitForAccept(FID_PAYMENT) Then
            st = 3
        ElseIf Not ReadResult(st, msg, data) Then
            st = 3
        Else
            If st = 0 Then
                SlipNo = Integer.Parse(data("SlipNo"))
                Message1 = data("Message1")
                Message2 = data("Message2")
                GuestName = data("GuestName")
            End If
        End If

        Dim p As New Packet
        p.MessageID = GetMessageID(MESSAGEID_PAYMENTRESPONSE)
        p.SequenceNo = _Packet.SequenceNo
        p.SourceIP = Util.GetIPAddressString

        ' Reply layout: OK, a 0, 12 blanks, an eight-digit slip number, the guest name in 20, then
        ' two message blocks, each a 0 followed by a 30-wide message and 30 blanks.
        If st = 0 Then
            Dim sb As New StringBuilder
            sb.Append(STATUS_OK)
            sb.Append("0"c)
            sb.Append(New String(" "c, 12))
            sb.Append(SlipNo.ToString("00000000"))
            sb.Append(Util.PadRightSJIS(GuestName, 20))
            sb.Append("0")
            sb.Append(Util.PadRightSJIS(Message1, 30))
            sb.Append(New String(" "c, 30))

            sb.Append("0")
            sb.Append(Util.PadRightSJIS(Message2, 30))
            sb.Append(New String(" "c, 30))
            p.Data = sb.ToString
        Else
            p.Data = String.Format("{0}{1:000}", STATUS_ERROR, st)
        End If

        _Socket.Send(p.ToByteArray)
    End Sub


    ''' <summary>
    ''' Asks the other process to finish the checkout for the recorded member and replies with the
    ''' status only; any result Data is ignored.
    ''' </summary>
    Private Sub ProcessFinishRequest()
        Dim indic As New Dictionary(Of String, String)
        indic.Add("MemberCD", GetCurrentMember(_ID).ToString)
        indic.Add("TerminalID", _Packet.TerminalNo.ToString)
        WriteXml(FID_FINISH, "FinishCheckout", indic)

        Dim st As Integer
        Dim msg As String = "", data As Dictionary(Of String, String) = Nothing
        If Not WaitForAccept(FID_FINISH) Then
            st = 3
        ElseIf Not ReadResult(st, msg, data) Then
            st = 3
        End If
        Dim p As New Packet
        p.MessageID = GetMessageID(MESSAGEID_FINISHTRANSACTIONRESPONSE)
        p.SequenceNo = _Packet.SequenceNo
        p.SourceIP = Util.GetIPAddressString
        If st = 0 Then
            p.Data = STATUS_OK
        Else
            p.Data = String.Format("{0}{1:000}", STATUS_ERROR, st)
        End If
        _Socket.Send(p.ToByteArray)
    End Sub

    ''' <summary>
    ''' Same exchange as ProcessFinishRequest, but with the abort prefix and the AbortCheckout root.
    ''' </summary>
    Private Sub ProcessCancelRequest()
        Dim indic As New Dictionary(Of String, String)
        indic.Add("MemberCD", GetCurrentMember(_ID).ToString)
        indic.Add("TerminalID", _Packet.TerminalNo.ToString)
        WriteXml(FID_ABORT, "AbortCheckout", indic)

        Dim st As Integer
        Dim msg As String = "", data As Dictionary(Of String, String) = Nothing
        If Not WaitForAccept(FID_ABORT) Then
            st = 3
        ElseIf Not ReadResult(st, msg, data) Then
            st = 3
        End If
        Dim p As New Packet
        p.MessageID = GetMessageID(MESSAGEID_CANCELOPERATIONRESPONSE)
        p.SequenceNo = _Packet.SequenceNo
        p.SourceIP = Util.GetIPAddressString
        If st = 0 Then
            p.Data = STATUS_OK
        Else
            p.Data = String.Format("{0}{1:000}", STATUS_ERROR, st)
        End If
        _Socket.Send(p.ToByteArray)
    End Sub

    ''' <summary>
    ''' Writes an abort request for the recorded member without waiting for acceptance or a result;
    ''' any error, such as no recorded member, is ignored.
    ''' </summary>
    Private Sub CancelCurrent()
        Try
            Dim indic As New Dictionary(Of String, String)
            indic.Add("MemberCD", GetCurrentMember(_ID).ToString)
            indic.Add("TerminalID", _Packet.TerminalNo.ToString)
            WriteXml(FID_ABORT, "AbortCheckout", indic)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Polls every 100 ms for up to 10 seconds for the acceptance file matching cmd and this ID,
    ''' such as coc007.acc; only the file's existence is checked.
    ''' </summary>
    Private Function WaitForAccept(ByVal cmd As String) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While Date.Now.Ticks <= deadline.Ticks
            If File.Exists(Path.Combine(Config.WorkPath, String.Format("{0}{1:000}.acc", cmd, _ID))) Then
                Return True
            End If
            Thread.Sleep(100)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Waits up to 10 seconds for ret plus the three-digit ID .xml, then fills status, msg and data
    ''' from its OrderResult element; True means a result was read, whatever its code.
    ''' </summary>
    Private Function ReadResult(ByRef status As Integer, ByRef msg As String, ByRef data As Dictionary(Of String, String)) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(10), r As Boolean

        Dim fn As String = Path.Combine(Config.WorkPath, String.Format("ret{0:000}.xml", _ID))
        While Date.Now.Ticks <= deadline.Ticks
            If File.Exists(fn) Then
                r = True
                Exit While
            End If
            Thread.Sleep(100)
        End While

        If r Then
            Dim doc As XmlDocument = New XmlDocument
            ' The file may still be open by its writer, so loading is tried four times, 100 ms
            ' apart; the fourth failure is rethrown to ThreadProc.
            For i As Integer = 0 To 3
                Try
                    doc.Load(fn)
                Catch ex As Exception
                    If i = 3 Then
                        Throw ex
                    End If
                    Thread.Sleep(100)
                    Continue For
                End Try
                Exit For
            Next

            ' A missing OrderResult root returns False with status 9000 and a timeout returns
            ' False with 8000; callers turn both into status 3.
            If doc.SelectSingleNode("/OrderResult") IsNot Nothing Then
                status = Integer.Parse(doc.SelectSingleNode("/OrderResult/ResultCode").InnerText)
                msg = doc.SelectSingleNode("/OrderResult/Description").InnerText
                Dim dataNode As XmlNode = doc.SelectSingleNode("/OrderResult/Data")
                data = New Dictionary(Of String, String)
                If dataNode IsNot Nothing Then
                    For Each nd As XmlNode In dataNode.ChildNodes
                        ' Each child of Data becomes a key; a repeated element name makes Add
                        ' throw.
                        data.Add(nd.Name, nd.InnerText)
                    Next
                End If
                Logger.Write(String.Format("{0}:{1}", status, msg))
                Return True
            Else
                status = 9000
                msg = "処理結果を取得できません。"
                data = Nothing
                Logger.Write(String.Format("{0}:{1}", status, msg))
                Return False
            End If
        Else
            status = 8000
            msg = "処理が時間内に完了しませんでした。"
            Logger.Write(String.Format("{0}:{1}", status, msg))
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes under a leading underscore and renames only when complete, so the other process never
    ''' sees a half-written request under its final name.
    ''' </summary>
    Private Sub WriteXml(ByVal filename As String, ByVal rootname As String, ByVal data As Dictionary(Of String, String))
        Using xw As New XmlTextWriter(Path.Combine(Config.WorkPath, String.Format("_{0}{1:000}.xml", filename, _ID)), System.Text.Encoding.UTF8)
            xw.WriteStartDocument()
            xw.WriteStartElement(rootname)
            For Each key In data.Keys
                xw.WriteStartElement(key)
                xw.WriteString(data(key))
                xw.WriteEndElement()
            Next
            xw.WriteEndElement()
        End Using
        ' File.Move throws if the target exists; DeleteResultFile at the start of each pass
        ' removes such files for this ID.
        File.Move(Path.Combine(Config.WorkPath, String.Format("_{0}{1:000}.xml", filename, _ID)),
                  Path.Combine(Config.WorkPath, String.Format("{0}{1:000}.xml", filename, _ID)))
    End Sub

    Private Sub DeleteResultFile()
        ' Deletes .xml and .acc files whose first three characters are an exchange prefix and
        ' whose next three equal this ID, such as ret007.xml for ID 7; names that fail to parse
        ' are skipped by the empty catch.
        For Each fi In New DirectoryInfo(Config.WorkPath).GetFiles
            Try
                If fi.Extension = ".xml" OrElse fi.Extension = ".acc" Then
                    If "coi coc cop cof coa ret".IndexOf(fi.Name.Substring(0, 3)) >= 0 Then
                        If CInt(fi.Name.Substring(3, 3)) = _ID Then
                            fi.Delete()
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

End Class
