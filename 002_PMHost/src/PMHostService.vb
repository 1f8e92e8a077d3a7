''' <summary>
''' Serves kiosk terminal calls over a WCF contract by passing each request to another process
''' through files in Config.WorkPath. Most operations build a key/value dictionary and write it as
''' XML named after a three-letter function code and the zero-padded terminal ID. They then wait up
''' to 30 seconds for a matching .acc file and up to 60 seconds more for retNNN.xml, and map its
''' ResultCode, Description and Data into the returned object. RequestSession, or
''' UpdateTerminalStatus when no session exists, must run first to set _TInfo. QueryCardInfo,
''' RequestCheckout, RequestCheckout2 and GetRoomInfo set _KeyCode for the later checkout calls.
''' </summary>
<System.ServiceModel.ServiceBehavior(UseSynchronizationContext:=False, IncludeExceptionDetailInFaults:=True)>
Public Class PMHostService
    Implements IPMHostService

    ''' <summary>
    ''' Newest last-write time seen so far across the master list files checked by CheckMasterDate.
    ''' It is only assigned when a newer time appears, so it never moves backwards, and GetStoreInfo
    ''' reports it.
    ''' </summary>
    Private _MasterDate As DateTime
    Private _Occupied As Boolean

    ''' <summary>
    ''' ResultCode values this class sets itself, with 0 meaning success. Nonzero codes read from a
    ''' result file are passed through unchanged, so clients can also see values outside this list.
    ''' </summary>
    Private Const ERROR_UNREGISTERED_CARD = 1
    Private Const ERROR_ROOM_UNAVAILABLE = 2
    Private Const ERROR_OPERATION_TIMEOUT = 3
    Private Const ERROR_INVALID_CARD = 4
    Private Const ERROR_OES_ERROR = 5
    Private Const ERROR_COUPON_ERROR = 6
    Private Const ERROR_LOCKED = 7
    Private Const ERROR_BAD_CARD = 8
    Private Const ERROR_BAD_SESSION = 9
    Private Const ERROR_RENTALITEM_EXISTS = 11
    Private Const ERROR_REQUIRED = 12
    Private Const ERROR_MEMBER_ALREADY = 20
    Private Const ERROR_ORDER_INVALID_DETAIL = 30
    Private Const ERROR_UNREGISTERED_TABLE = 31
    Private Const ERROR_FILE_UNDEFINED = 100
    Private Const ERROR_FILE_UNAVAILABLE = 101

    ''' <summary>
    ''' Three-letter function codes. Each becomes the prefix of a request file
    ''' '{code}{terminal:000}.xml' and of its acceptance file '{code}{terminal:000}.acc'. For
    ''' terminal 5, FID_CARDINFO gives coi005.xml and coi005.acc.
    ''' </summary>
    Private Const FID_CARDINFO = "coi"
    Private Const FID_CHECKOUT = "coc"
    Private Const FID_PAYMENT = "cop"
    Private Const FID_FINISH = "cof"
    Private Const FID_ABORT = "coa"
    Private Const FID_TINFO = "mif"
    Private Const FID_REQCO = "cor"
    Private Const FID_COMCO = "cco"
    Private Const FID_RYOSHUSHO = "ccr"
    Private Const FID_REQUESTCI = "cir"
    Private Const FID_COMMITCI = "cci"
    Private Const FID_MULTICI = "mci"
    Private Const FID_VERIFYMEM = "vmm"
    Private Const FID_ABORTCI = "cia"
    Private Const FID_CLOSINGINFO = "dci"
    Private Const FID_DEPOSITANDWITHDRAWAL = "dwi"
    Private Const FID_GETRI = "gri"
    Private Const FID_ENTRYORDER = "eor"

    ''' <summary>
    ''' Codes for the TV_ operations. They use the same file naming as the codes above and are
    ''' listed in AllTypes, so their files are cleaned up too.
    ''' </summary>
    Private Const FID_TV_QUERY = "tvq"
    Private Const FID_TV_ENTRY = "tve"
    Private Const FID_TV_CANCEL_QUERY = "tvc"
    Private Const FID_TV_ABORT = "tva"

    ''' <summary>
    ''' Space-separated list that DeleteResultFile searches with IndexOf to decide which files
    ''' belong to the exchange. 'ret' is included so the result file retNNN.xml is removed as well.
    ''' A new function code must be added here too, or its stale files are never cleared.
    ''' </summary>
    Private Shared AllTypes As String = String.Join(" ", {FID_CARDINFO, FID_CHECKOUT, FID_PAYMENT, FID_FINISH, FID_ABORT, FID_TINFO, FID_REQCO, FID_COMCO, FID_REQUESTCI, FID_COMMITCI, FID_MULTICI, FID_VERIFYMEM, FID_ABORTCI, FID_CLOSINGINFO, FID_DEPOSITANDWITHDRAWAL, FID_GETRI, FID_ENTRYORDER, FID_RYOSHUSHO, FID_TV_QUERY, FID_TV_ENTRY, FID_TV_CANCEL_QUERY, FID_TV_ABORT, "ret"})

    ''' <summary>
    ''' Member code that BeginCheckout, CancelCheckout, EndCheckout and Payment send as MemberCD.
    ''' QueryCardInfo fills it from KeyMemberCD or the card. RequestCheckout, RequestCheckout2 and
    ''' GetRoomInfo fill it from the card via Long.TryParse, where a non-numeric card leaves it at
    ''' 0.
    ''' </summary>
    Private _KeyCode As Long
    ''' <summary>
    ''' Terminal of the current session; Nothing means no session. Its ID goes into every
    ''' per-terminal file name. Methods that check it answer ERROR_BAD_SESSION without touching the
    ''' work folder.
    ''' </summary>
    Private _TInfo As TerminalInfo

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Opens a session only for IDs 1 through 999, the range that fits the three-digit padding in
    ''' file names that DeleteResultFile parses back. Any other ID clears the session, so later
    ''' calls that check _TInfo report ERROR_BAD_SESSION.
    ''' </summary>
    Public Sub RequestSession(ByVal term As TerminalInfo) Implements IPMHostService.RequestSession
        If term.TerminalID > 0 AndAlso term.TerminalID < 1000 Then
            _TInfo = term
        Else
            _TInfo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Looks up a member card. It validates the input locally, sends MemberCD and TerminalID under
    ''' a BeginCheckout root, and on success fills guest name, charge, point data and member code
    ''' from the result. It also sets _KeyCode, which the following checkout calls send back.
    ''' </summary>
    Public Function QueryCardInfo(ByVal carddata As String) As CardInfo Implements IPMHostService.QueryCardInfo
        Dim ret As New CardInfo

        If _TInfo Is Nothing Then
            ret.ResultCode = ERROR_BAD_SESSION
            ret.ResultMessage = "今は受付できません。"

            Logger.Write("QueryCardInfo")
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        ' Refused before any file is written. VB string comparison treats Nothing as equal to "",
        ' so a null card ends here too. With MemberCodeLength 8, a 9-character card is refused and
        ' an 8-character one goes on.
        If carddata = "" OrElse carddata.Length > My.Settings.MemberCodeLength Then
            ret.ResultCode = ERROR_INVALID_CARD
            ret.ResultMessage = "この会員カードは使用できません。"

            Logger.Write("QueryCardInfo({0}, {1})", _TInfo.TerminalID, carddata)
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("MemberCD", carddata)
        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

        ' WriteXml first removes this terminal's leftover request, acceptance and result files, so
        ' the waits below only see files produced for this request.
        WriteXml(FID_CARDINFO, "BeginCheckout", wdata)

        Logger.Write("QueryCardInfo({0}, {1})", _TInfo.TerminalID, carddata)

        ' Two-stage wait: the other side first acknowledges with an .acc file within 30 seconds,
        ' then writes the result within a further 60 seconds. Both timeouts surface as
        ' ERROR_OPERATION_TIMEOUT, but with different messages, so the log shows which stage
        ' stalled.
        If Not WaitForAccept(FID_CARDINFO) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim rmsg As String = ""
        Dim rdata As Dictionary(Of String, String) = Nothing
        Dim rlist As List(Of Dictionary(Of String, String)) = Nothing
        Dim rstate As Integer

        If Not ReadResult(rstate, rmsg, rdata, rlist) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に処理が完了しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        ' A nonzero ResultCode from the result file is returned as is, with its Description as the
        ' message.
        If rstate <> 0 Then
            ret.ResultCode = rstate
            ret.ResultMessage = rmsg

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        ' Item throws KeyNotFoundException when GuestName, CanUsePoint or MemberCD is missing.
        ' This method has no Try, so such an error leaves the service as a WCF fault that carries
        ' exception detail, because of the ServiceBehavior setting.
        ret.GuestName = rdata.Item("GuestName")
        ret.TotalCharge = rdata.TryGetInt("TotalCharge", 0)
        ret.CanUsePoint = Boolean.Parse(rdata.Item("CanUsePoint"))
        ret.MemberCD = Long.Parse(rdata.Item("MemberCD"))
        ret.AvailablePoints = rdata.TryGetInt("AvailablePoints", 0)

        ' KeyMemberCD, when present, replaces the scanned card as the code for the rest of the
        ' checkout. Otherwise the card text itself must parse as a Long.
        If rdata.ContainsKey("KeyMemberCD") Then
            _KeyCode = Long.Parse(rdata.Item("KeyMemberCD"))
        Else
            _KeyCode = Long.Parse(carddata)
        End If

        ret.ResultCode = 0
        ret.ResultMessage = "処理が完了しました。"

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Starts checkout for the member in _KeyCode, so a call that sets _KeyCode must have succeeded
    ''' first. On success it turns the flat result data into a RoomInfo with stay times, guest
    ''' counts, amounts, tax breakdown and order lines.
    ''' </summary>
    Public Function BeginCheckout(ByVal usepoint As Boolean) As RoomInfo Implements IPMHostService.BeginCheckout
        Dim ret As New RoomInfo

        If _TInfo Is Nothing Then
            ret.ResultCode = ERROR_BAD_SESSION
            ret.ResultMessage = "今は受付できません。"

            Logger.Write("BeginCheckout")
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("MemberCD", _KeyCode.ToString)
        wdata.Add("UsePoint", usepoint.ToString)
        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

        WriteXml(FID_CHECKOUT, "Checkout", wdata)

        Logger.Write("BeginCheckout({0}, {1})", _TInfo.TerminalID, usepoint)

        If Not WaitForAccept(FID_CHECKOUT) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim rmsg As String = ""
        Dim rdata As Dictionary(Of String, String) = Nothing
        Dim rlist As List(Of Dictionary(Of String, String)) = Nothing
        Dim rstate As Integer

        If Not ReadResult(rstate, rmsg, rdata, rlist) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に処理が完了しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        If rstate <> 0 Then
            ret.ResultCode = rstate
            ret.ResultMessage = rmsg

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        ' RoomInfoへのパース
        ret.RoomNumber = rdata.Item("RoomNo")
        ret.RoomName = rdata.Item("RoomName")
        ret.GuestName = rdata.Item("GuestName")

        ' Date and time of day arrive as separate fields, are parsed with exact formats and are
        ' then combined. A CheckinTime of 143005 adds 14:30:05 to midnight of CheckinDate. Any
        ' field that fails to parse throws out of this method.
        Dim idate As DateTime = DateTime.ParseExact(rdata.Item("CheckinDate"), "yyyyMMdd", Nothing)
        Dim odate As DateTime = DateTime.ParseExact(rdata.Item("CheckoutDate"), "yyyyMMdd", Nothing)
        Dim itime As DateTime = DateTime.ParseExact(rdata.Item("CheckinTime"), "HHmmss", Nothing)
        Dim otime As DateTime = DateTime.ParseExact(rdata.Item("CheckoutTime"), "HHmmss", Nothing)
        Dim stime As String = rdata.Item("StayingTime")

        ret.CheckIn = idate.Add(New TimeSpan(itime.Hour, itime.Minute, itime.Second))
        ret.CheckOut = odate.Add(New TimeSpan(otime.Hour, otime.Minute, otime.Second))
        ' StayingTime has five digits: three for hours and two for minutes. "01230" gives 12 h 30
        ' min. "03015" gives 30 h 15 min, which TimeSpan normalizes to one day 6:15.
        ret.TimeStayed = New TimeSpan(Integer.Parse(stime.Substring(0, 3)), Integer.Parse(stime.Substring(3, 2)), 0)
        ret.NumberOfGuestType1 = rdata.TryGetInt("NumberOfGuest1", 0)
        ret.NumberOfGuestType2 = rdata.TryGetInt("NumberOfGuest2", 0)
        ret.NumberOfGuestType3 = rdata.TryGetInt("NumberOfGuest3", 0)
        ret.NumberOfGuestType4 = rdata.TryGetInt("NumberOfGuest4", 0)

        ret.TotalAmount = rdata.TryGetInt("TotalAmount", 0)
        ret.PointAvailable = rdata.TryGetInt("AvailablePoints", 0)
        ret.PointUse = rdata.TryGetInt("PointsToUse", 0)
        ret.PointGain = rdata.TryGetInt("PointsGained", 0)
        ret.PointBalance = rdata.TryGetInt("PointBalance", 0)
        ret.BilledAmount = rdata.TryGetInt("TotalCharge", 0)
        ret.InsideTax = rdata.TryGetInt("InsideTax", 0)
        ret.OutsideTax = rdata.TryGetInt("OutsideTax", 0)
        ret.Message1 = rdata.Item("Message1")
        ret.Message2 = rdata.Item("Message2")

        ret.TotalRoomCharge = rdata.TryGetInt("AmountRoom", 0)
        ret.TotalFoodCharge = rdata.TryGetInt("AmountFood", 0)
        ret.TotalOtherCharge = rdata.TryGetInt("AmountOther", 0)

        ' The reduced-tax block is read only when the result carries EnabledReducedTax. Without
        ' that key every field in it is set to zero.
        If rdata.ContainsKey("EnabledReducedTax") Then
            ret.EnabledReducedTax = rdata.TryGetBool("EnabledReducedTax", False)
            ret.NormalTaxRate = rdata.TryGetInt("NormalTaxRate", 0)
            ret.NormalTaxTargetAmount = rdata.TryGetInt("NormalTaxTargetAmount", 0)
            ret.NormalInsideTax = rdata.TryGetInt("NormalInsideTax", 0)
            ret.NormalOutsideTax = rdata.TryGetInt("NormalOutsideTax", 0)
            ret.ReducedTaxRate = rdata.TryGetInt("ReducedTaxRate", 0)
            ret.ReducedTaxTargetAmount = rdata.TryGetInt("ReducedTaxTargetAmount", 0)
            ret.ReducedInsideTax = rdata.TryGetInt("ReducedInsideTax", 0)
            ret.ReducedOutsideTax = rdata.TryGetInt("ReducedOutsideTax", 0)
        Else
            ret.EnabledReducedTax = False
            ret.NormalTaxRate = 0
            ret.NormalTaxTargetAmount = 0
            ret.NormalInsideTax = 0
            ret.NormalOutsideTax = 0
            ret.ReducedTaxRate = 0
            ret.ReducedTaxTargetAmount = 0
            ret.ReducedInsideTax = 0
            ret.ReducedOutsideTax = 0
        End If

        ' OrderItemsへのパース
        Dim items As New List(Of OrderItem)
        ' Order lines arrive as keys Item0 through Item99. Missing keys and values without a tab
        ' are skipped, so numbering may have gaps and at most 100 lines are read.
        Dim idx As Integer = 0

        Do
            Dim itemKey As String = "Item" & idx

            If rdata.ContainsKey(itemKey) Then
                Dim value As String = rdata.Item(itemKey)

                If value.IndexOf(ControlChars.Tab) >= 0 Then
                    ' Tab-separated columns: name, Amount, Price, then optionally TaxType and
                    ' ApplyReducedTax. "Tea<TAB>2<TAB>300" yields Name Tea, Amount 2, Price 300,
                    ' TaxType 0 and ApplyReducedTax False.
                    Dim itemdata As String() = value.Split(ControlChars.Tab)
                    Dim item As New OrderItem

                    item.Name = itemdata(0)
                    item.Amount = Integer.Parse(itemdata(1))
                    item.Price = Integer.Parse(itemdata(2))

                    ' TaxType and ApplyReducedTax are read from columns 3 and 4 together, so a
                    ' line with tax data must carry both.
                    If itemdata.Length > 3 Then
                        item.TaxType = Integer.Parse(itemdata(3))
                        item.ApplyReducedTax = Boolean.Parse(itemdata(4))
                    Else
                        item.TaxType = 0
                        item.ApplyReducedTax = False
                    End If

                    items.Add(item)
                End If
            End If

            idx += 1
        Loop Until idx > 99

        ret.Items = items.ToArray

        ret.ResultCode = 0
        ret.ResultMessage = "処理が完了しました。"

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Sends AbortCheckout for the member in _KeyCode and reports only success or failure; no data
    ''' from the result is used.
    ''' </summary>
    Public Function CancelCheckout() As ServiceResult Implements IPMHostService.CancelCheckout
        Dim ret As New ServiceResult

        If _TInfo Is Nothing Then
            ret.ResultCode = ERROR_BAD_SESSION
            ret.ResultMessage = "今は受付できません。"

            Logger.Write("CancelCheckout")
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("MemberCD", _KeyCode.ToString)
        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

        WriteXml(FID_ABORT, "AbortCheckout", wdata)

        Logger.Write("CancelCheckout({0})", _TInfo.TerminalID)

        If Not WaitForAccept(FID_ABORT) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim rmsg As String = ""
        Dim rdata As Dictionary(Of String, String) = Nothing
        Dim rlist As List(Of Dictionary(Of String, String)) = Nothing
        Dim rstate As Integer

        If Not ReadResult(rstate, rmsg, rdata, rlist) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に処理が完了しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        If rstate <> 0 Then
            ret.ResultCode = rstate
            ret.ResultMessage = rmsg

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        ret.ResultCode = 0
        ret.ResultMessage = "処理が完了しました。"

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Sends FinishCheckout for _KeyCode with the same accept-then-result wait as the other
    ''' checkout steps and returns only the status.
    ''' </summary>
    Public Function EndCheckout() As ServiceResult Implements IPMHostService.EndCheckout
        Dim ret As New ServiceResult

        If _TInfo Is Nothing Then
            ret.ResultCode = ERROR_BAD_SESSION
            ret.ResultMessage = "今は受付できません。"

            Logger.Write("EndCheckout")
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("MemberCD", _KeyCode.ToString)
        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

        WriteXml(FID_FINISH, "FinishCheckout", wdata)

        Logger.Write("EndCheckout({0})", _TInfo.TerminalID)

        If Not WaitForAccept(FID_FINISH) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim rmsg As String = ""
        Dim rdata As Dictionary(Of String, String) = Nothing
        Dim rlist As List(Of Dictionary(Of String, String)) = Nothing
        Dim rstate As Integer

        If Not ReadResult(rstate, rmsg, rdata, rlist) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に処理が完了しませんでした。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        If rstate <> 0 Then
            ret.ResultCode = rstate
            ret.ResultMessage = rmsg

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        ret.ResultCode = 0
        ret.ResultMessage = "処理が完了しました。"

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Sends the chosen payment method for _KeyCode and returns slip number, receipt number and
    ''' messages. It does not check _TInfo, so a session must already be open. Every outcome is
    ''' collected into ret and logged once at the end instead of returning early.
    ''' </summary>
    Public Function Payment(ByVal method As Integer) As PaymentResult Implements IPMHostService.Payment
        Dim ret As New PaymentResult

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("MemberCD", _KeyCode.ToString)
        wdata.Add("PaymentMethod", method.ToString)
        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

        WriteXml(FID_PAYMENT, "Payment", wdata)

        Logger.Write("Payment({0}, {1})", _TInfo.TerminalID, method)

        If Not WaitForAccept(FID_PAYMENT) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rlist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            ' Data is read only when ReadResult succeeded and the status is 0. Message1 and
            ' Message2 are required; the numbers use TryGetInt with 0 as the fallback.
            If ReadResult(rstate, rmsg, rdata, rlist) Then
                If rstate = 0 Then
                    ret.SlipNo = rdata.TryGetInt("SlipNo", 0)
                    ret.Message1 = rdata.Item("Message1")
                    ret.Message2 = rdata.Item("Message2")
                    ret.ReceiptNo = rdata.TryGetInt("ReceiptNo", 0)

                    ret.ResultCode = 0
                    ret.ResultMessage = "処理が完了しました。"
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Records the terminal's device status. With no session yet, it first tries to open one for
    ''' this terminal. It then passes the info to Server.UpdateTerminalInfo and writes a
    ''' TerminalInfo request without waiting for any reply.
    ''' </summary>
    Public Sub UpdateTerminalStatus(ByVal term As TerminalInfo) Implements IPMHostService.UpdateTerminalStatus
        If _TInfo Is Nothing Then RequestSession(term)

        Server.UpdateTerminalInfo(term)

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("MoneyStat", term.MoneyUnitStatus)
        wdata.Add("MoneyCount", term.MoneyUnitCounts)
        wdata.Add("PrinterStat", term.PrinterStatus)
        wdata.Add("OnError", term.OnError.ToString)
        wdata.Add("TerminalID", term.TerminalID.ToString)

        ' WriteXml clears this terminal's matching files first. Calling this while another request
        ' for the same terminal is still waiting therefore removes that request's pending .acc or
        ' result file.
        WriteXml(FID_TINFO, "TerminalInfo", wdata)
    End Sub

    ''' <summary>
    ''' Polls the work folder every 100 ms for '{cmd}{terminal:000}.acc', e.g. coi012.acc for
    ''' terminal 12, until 30 seconds after the call. On success the .acc file is left in place;
    ''' ReadResult or the next WriteXml removes it.
    ''' </summary>
    Private Function WaitForAccept(ByVal cmd As String) As Boolean
        Dim deadline As Date = Date.Now

        deadline = deadline.AddSeconds(30)

        ' The loop is bounded by a fixed tick deadline. Because each pass sleeps after its check,
        ' the total wait can exceed 30 seconds by about one 100 ms sleep.
        Dim deadlineTicks As Long = deadline.Ticks

        Do While Date.Now.Ticks <= deadlineTicks
            Dim search As String = String.Format("{0}{1:000}.acc", cmd, _TInfo.TerminalID)
            Dim resfile As String = IO.Path.Combine(Config.WorkPath, search)

            If IO.File.Exists(resfile) Then
                Return True
            End If

            System.Threading.Thread.Sleep(100)
        Loop

        Logger.Write("WaitForAccept({0}, {1}) timeout", _TInfo.TerminalID, cmd)

        ' On timeout this terminal's request and result files are removed, so a late answer cannot
        ' be taken as the result of the next request.
        DeleteResultFile()

        Return False
    End Function

    ''' <summary>
    ''' Waits up to 60 seconds for 'ret{terminal:000}.xml', loads it with retries, and splits its
    ''' OrderResult into status, message and data. It returns True only when the file was found and
    ''' had an OrderResult root. Every caller in this class maps False to ERROR_OPERATION_TIMEOUT,
    ''' so the 8000 and 9000 codes set here never reach a client.
    ''' </summary>
    Private Function ReadResult(ByRef status As Integer, ByRef msg As String, ByRef data As Dictionary(Of String, String), Optional ByRef datalist As List(Of Dictionary(Of String, String)) = Nothing) As Boolean
        Dim deadline As Date = Date.Now

        deadline = deadline.AddSeconds(60)

        Dim deadlineTicks As Long = deadline.Ticks
        Dim res As Boolean = False

        Dim resfile As String = IO.Path.Combine(Config.WorkPath, String.Format("ret{0:000}.xml", _TInfo.TerminalID))

        Do While Date.Now.Ticks <= deadlineTicks
            If IO.File.Exists(resfile) Then
                res = True
                Exit Do
            End If

            System.Threading.Thread.Sleep(100)
        Loop

        If res Then
            Dim doc As New Xml.XmlDocument
            ' Clearing XmlResolver stops the load from fetching external DTDs or entities
            ' referenced by the result file.
            doc.XmlResolver = Nothing
            ' Up to 20 load attempts, 200 ms apart (about 4 seconds), cover a file that already
            ' exists while its writer is still finishing or holding it.
            Dim retry As Integer = 20

            For i As Integer = 1 To retry
                Try
                    ' FileShare.ReadWrite lets the open succeed while the other process still has
                    ' the file open for writing.
                    Dim fs As New IO.FileStream(resfile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)

                    doc.Load(fs)
                    fs.Close()

                    If i > 1 Then
                        Logger.Write("Retried ReadResult({0}/{1}) {2}", i, retry, resfile)
                    End If

                    Exit For

                Catch ex As Exception
                    ' On the first failure only, the processes holding the file are looked up
                    ' through RestartManager and logged. Errors from that lookup are logged and
                    ' dropped, so they cannot replace the load error.
                    If i = 1 Then
                        Try
                            For Each proc In RestartManager.EnumerateProcessesUsingFiles(New String() {resfile})
                                If proc Is Nothing Then Continue For
                                Logger.Write("{0} is using by {1}(PID:{2})", resfile, proc.ProcessName, proc.Id)
                                proc.Dispose()
                            Next
                        Catch ex2 As Exception
                            Logger.Write(ex2.Message)
                        End Try
                    End If
                    ' After the last attempt the load exception is rethrown. Callers wrapped in
                    ' Try turn it into ERROR_FILE_UNDEFINED; the others let it escape as a fault.
                    If i = retry Then
                        Throw ex
                    End If
                    System.Threading.Thread.Sleep(200)
                End Try
            Next
            ' Only a document whose root is OrderResult counts as a result. ResultCode must parse
            ' as an integer and Description must exist, or this parse throws.
            If doc.SelectSingleNode("/OrderResult") IsNot Nothing Then
                status = Integer.Parse(doc.SelectSingleNode("/OrderResult/ResultCode").InnerText)
                msg = doc.SelectSingleNode("/OrderResult/Description").InnerText.Trim
                Dim processedTime As Xml.XmlNode = doc.SelectSingleNode("/OrderResult/ProcessedTime")
                Dim processedFile As Xml.XmlNode = doc.SelectSingleNode("/OrderResult/ProcessedFile")

                ' ProcessedFile and ProcessedTime are used only for the log; when ProcessedFile is
                ' present, both are written.
                If processedFile IsNot Nothing Then
                    Logger.Write("ReadResult({0}, {1}, {2}, data={3}:{4})", _TInfo.TerminalID, processedTime.InnerText.Trim, processedFile.InnerText.Trim, status, msg)
                Else
                    Logger.Write("ReadResult({0}, data={1}:{2})", _TInfo.TerminalID, status, msg)
                End If

                ' Two data shapes are handled. Plain child elements under Data become one
                ' dictionary, while Guest01, Guest02 and so on each become a dictionary in
                ' datalist. Element names become keys, so a repeated name makes Dictionary.Add
                ' throw.
                If doc.SelectSingleNode("/OrderResult/Data/Guest01") Is Nothing Then
                    Dim dnode As Xml.XmlNode = doc.SelectSingleNode("/OrderResult/Data")

                    data = New Dictionary(Of String, String)

                    If dnode IsNot Nothing Then
                        For Each child As Xml.XmlNode In dnode.ChildNodes
                            data.Add(child.Name, child.InnerText)
                        Next
                    End If

                    ' Only the flat shape gets the receipt text: ReadReceiptFile adds a
                    ' ReceiptData entry, which is empty when there is no receipt file.
                    ReadReceiptFile(data)
                Else
                    Dim guestNo As Integer = 1

                    datalist = New List(Of Dictionary(Of String, String))

                    ' Guest elements are read from Guest01 until the next number is missing, so
                    ' Guest01, Guest02, Guest04 reads only the first two. data ends up as the last
                    ' guest's dictionary, which is also the final entry of datalist.
                    Do
                        Dim dnode As Xml.XmlNode = doc.SelectSingleNode("/OrderResult/Data/Guest" & guestNo.ToString("D2"))

                        data = New Dictionary(Of String, String)

                        If dnode IsNot Nothing Then
                            For Each child As Xml.XmlNode In dnode.ChildNodes
                                data.Add(child.Name, child.InnerText)
                            Next
                        End If

                        datalist.Add(data)

                        guestNo += 1
                    Loop Until doc.SelectSingleNode("/OrderResult/Data/Guest" & guestNo.ToString("D2")) Is Nothing
                End If

                ' Files are removed only after a successful parse, so the same result cannot be
                ' read again by the following request.
                DeleteResultFile()

                Return True
            End If

            ' A file that loaded but lacked an OrderResult root is discarded too, so it is not
            ' picked up again.
            status = 9000
            msg = "処理結果を取得できません。"
            data = Nothing

            DeleteResultFile()

            Return False
        End If

        ' Reached only when no result file appeared within 60 seconds. Nothing is deleted here;
        ' the next WriteXml clears whatever arrives late.
        status = 8000
        msg = "処理が時間内に完了しませんでした。"

        Return False
    End Function

    ''' <summary>
    ''' Attaches this terminal's receipt text file to the result data, decoded as Shift_JIS. The
    ''' name uses two-digit padding, unlike the other files: terminal 7 reads KAIKEI_07.txt and
    ''' terminal 123 reads KAIKEI_123.txt.
    ''' </summary>
    Private Sub ReadReceiptFile(ByRef data As Dictionary(Of String, String))
        Dim resfile As String = IO.Path.Combine(Config.WorkPath, String.Format("KAIKEI_{0:00}.txt", _TInfo.TerminalID))
        Dim contents As String = ""

        If IO.File.Exists(resfile) Then
            Using reader As New IO.StreamReader(resfile, System.Text.Encoding.GetEncoding("shift_jis"))
                contents = reader.ReadToEnd
            End Using

            ' The file is deleted after reading, with up to 5 attempts. Each attempt waits 200 ms
            ' first, so even a successful delete costs at least 200 ms.
            Dim retry As Integer = 5
            Dim idx As Integer

            For idx = 1 To retry
                Try
                    System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(200))
                    IO.File.Delete(resfile)
                    If idx > 1 Then
                        Logger.Write("  Retry Success")
                    End If
                    Exit For
                Catch ex As Exception
                    Logger.Write("DeleteResultFile({0}, {1}/{2}, {3})", resfile, idx, retry, ex.Message)
                End Try
            Next
            ' A For loop that runs to completion leaves idx at retry + 1, so this detects that all
            ' five deletes failed. The content already read is kept either way.
            If idx > retry Then
                Logger.Write("  ReceiptFile Retry Error")
            End If
        End If

        ' ReceiptData is added whether or not the file existed, so callers can rely on the key. A
        ' second call on the same dictionary would throw on the duplicate key.
        data.Add("ReceiptData", contents)
    End Sub

    ''' <summary>
    ''' Writes a request as XML, with rootname as the root and one child element per dictionary
    ''' entry, text escaped by the writer. It writes '_{code}{terminal:000}.xml' first and then
    ''' renames it, so the other process never sees a half-written request. For FID_CHECKOUT and
    ''' terminal 12, _coc012.xml becomes coc012.xml.
    ''' </summary>
    Private Sub WriteXml(ByVal filename As String, ByVal rootname As String, ByVal data As Dictionary(Of String, String))
        ' Must run before the write. It removes leftover .acc and result files for this terminal,
        ' and any earlier request file with the final name, which would make File.Move below fail.
        DeleteResultFile()

        Dim writer As Xml.XmlTextWriter = Nothing

        Try
            writer = New Xml.XmlTextWriter(IO.Path.Combine(Config.WorkPath, String.Format("_{0}{1:000}.xml", filename, _TInfo.TerminalID)), System.Text.Encoding.UTF8)

            writer.WriteStartDocument()
            writer.WriteStartElement(rootname)

            For Each key In data.Keys
                writer.WriteStartElement(key)
                writer.WriteString(data.Item(key))
                writer.WriteEndElement()
            Next

            writer.WriteEndElement()
        Finally
            ' Closing in Finally flushes and releases the temporary file even when writing fails;
            ' the rename runs only after a successful write.
            If writer IsNot Nothing Then writer.Close()
        End Try

        IO.File.Move(IO.Path.Combine(Config.WorkPath, String.Format("_{0}{1:000}.xml", filename, _TInfo.TerminalID)), IO.Path.Combine(Config.WorkPath, String.Format("{0}{1:000}.xml", filename, _TInfo.TerminalID)))
    End Sub

    ''' <summary>
    ''' Deletes this terminal's exchange files from the work folder: .xml or .acc files whose first
    ''' three letters appear in AllTypes and whose next three characters equal the terminal ID. For
    ''' terminal 12, coi012.acc and ret012.xml are removed; coi013.acc, KAIKEI_12.txt and the
    ''' temporary _coi012.xml stay.
    ''' </summary>
    Private Sub DeleteResultFile()
        For Each f As IO.FileInfo In New IO.DirectoryInfo(Config.WorkPath).GetFiles
            If f.Extension.ToLower <> ".xml" AndAlso f.Extension.ToLower <> ".acc" Then Continue For
            ' OrElse matters here: names whose prefix is not a known code are skipped before CInt
            ' tries to read digits from them.
            If AllTypes.IndexOf(f.Name.Substring(0, 3).ToLower) < 0 OrElse CInt(f.Name.Substring(3, 3)) <> _TInfo.TerminalID Then Continue For
            ' Each matching file gets up to 5 delete attempts with a 200 ms pause before each, so
            ' cleanup costs at least 200 ms per matching file.
            Dim retry As Integer = 5
            Dim idx As Integer
            For idx = 1 To retry
                Try
                    System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(200))
                    f.Delete()
                    If idx > 1 Then
                        Logger.Write("  Retry Success")
                    End If
                    Exit For
                Catch ex As Exception
                    Logger.Write("DeleteResultFile({0}, {1}/{2}, {3})", f.Name, idx, retry, ex.Message)
                End Try
            Next
            If idx > retry Then
                Logger.Write("  Retry Error")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Requests checkout data for a card and returns a RoomInfo, plus RoomInfoList when the result
    ''' uses the Guest01 shape. Language and CouponData are sent only when given. Any exception,
    ''' including parse errors in ReadRoomInfo, is logged and returned as ERROR_FILE_UNDEFINED
    ''' instead of a fault.
    ''' </summary>
    Public Function RequestCheckout(ByVal card As String, ByVal first As Boolean, ByVal usepoint As Boolean, targetlanguage As String, ByVal discountcd As Integer, ByVal coupondata As String, ByVal pointuseamount As Integer) As RoomInfo Implements IPMHostService.RequestCheckout
        Try
            Dim ret As New RoomInfo

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("CardCode", card)
            wdata.Add("IsFirst", first.ToString)
            wdata.Add("UsePoint", usepoint.ToString)
            wdata.Add("PointUseAmount", pointuseamount.ToString)
            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

            If targetlanguage IsNot Nothing Then
                wdata.Add("Language", targetlanguage)
            End If

            wdata.Add("DiscountCD", discountcd.ToString)

            If coupondata <> "" Then
                wdata.Add("CouponData", coupondata)
            End If

            WriteXml(FID_REQCO, "RequestCheckout", wdata)

            Logger.Write("RequestCheckout({0}, {1})", _TInfo.TerminalID, card)

            If Not WaitForAccept(FID_REQCO) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ' Set only after a successful result; a card that is not a number leaves _KeyCode at
            ' 0.
            Long.TryParse(card, _KeyCode)

            ' With the Guest shape, rdata is the last guest's dictionary. The top-level fields
            ' then describe that guest, and the same data appears again as the last RoomInfoList
            ' entry.
            ReadRoomInfo(rdata, ret)

            If Not rdatalist Is Nothing Then
                ret.RoomInfoList = New List(Of RoomInfo)

                For Each rd In rdatalist
                    Dim ri As New RoomInfo

                    ReadRoomInfo(rd, ri)

                    ret.RoomInfoList.Add(ri)
                Next
            End If

            Logger.Write("  Room={0}", ret.RoomNumber)
            Logger.Write("  Billed={0}", ret.BilledAmount)

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New RoomInfo With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Same exchange as RequestCheckout, with the same function code and root name. It adds
    ''' MemberCode (only when non-empty), ProcType, CouponID and a fixed True flag element, and
    ''' handles the response identically.
    ''' </summary>
    Public Function RequestCheckout2(ByVal card As String, ByVal first As Boolean, ByVal usepoint As Boolean, targetlanguage As String,
                                     ByVal discountcd As Integer, ByVal coupondata As String, ByVal pointuseamount As Integer,
                                     ByVal membercode As String, ByVal proctype As Integer, ByVal couponid As String
                                     ) As RoomInfo Implements IPMHostService.RequestCheckout2

        Try
            Dim ret As New RoomInfo

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("CardCode", card)
            wdata.Add("IsFirst", first.ToString)
            wdata.Add("UsePoint", usepoint.ToString)
            wdata.Add("PointUseAmount", pointuseamount.ToString)
            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

            If targetlanguage IsNot Nothing Then
                wdata.Add("Language", targetlanguage)
            End If

            wdata.Add("DiscountCD", discountcd.ToString)

            If coupondata <> "" Then
                wdata.Add("CouponData", coupondata)
            End If

            If membercode <> "" Then
                wdata.Add("MemberCode", membercode)
            End If

            wdata.Add("ProcType", proctype.ToString)
            wdata.Add("CouponID", couponid)


            wdata.Add("RAINBOWKIOSK", "True")

            WriteXml(FID_REQCO, "RequestCheckout", wdata)

            Logger.Write("RequestCheckout({0}, {1})", _TInfo.TerminalID, card)

            If Not WaitForAccept(FID_REQCO) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Long.TryParse(card, _KeyCode)

            ReadRoomInfo(rdata, ret)

            If Not rdatalist Is Nothing Then
                ret.RoomInfoList = New List(Of RoomInfo)

                For Each rd In rdatalist
                    Dim ri As New RoomInfo

                    ReadRoomInfo(rd, ri)

                    ret.RoomInfoList.Add(ri)
                Next
            End If

            Logger.Write("  Room={0}", ret.RoomNumber)
            Logger.Write("  Billed={0}", ret.BilledAmount)

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New RoomInfo With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Maps one result dictionary onto a RoomInfo. RoomNo, RoomName, GuestName, the four date and
    ''' time fields, Message1 and Message2 are read with Item and throw when missing; the rest go
    ''' through TryGet helpers with fallbacks. On any error the whole dictionary is logged, and the
    ''' exception is rethrown to the caller's handler.
    ''' </summary>
    Private Shared Sub ReadRoomInfo(ByVal retdata As Dictionary(Of String, String), ByRef ret As RoomInfo)
        Try
            ret.RoomNumber = retdata.Item("RoomNo")
            ret.RoomName = retdata.Item("RoomName")
            ret.GuestName = retdata.Item("GuestName")
            ret.MemberCode = retdata.TryGetString("MemberCode", Nothing)

            Dim idate As DateTime = DateTime.ParseExact(retdata.Item("CheckinDate"), "yyyyMMdd", Nothing)
            Dim odate As DateTime = DateTime.ParseExact(retdata.Item("CheckoutDate"), "yyyyMMdd", Nothing)
            Dim itime As DateTime = DateTime.ParseExact(retdata.Item("CheckinTime"), "HHmmss", Nothing)
            Dim otime As DateTime = DateTime.ParseExact(retdata.Item("CheckoutTime"), "HHmmss", Nothing)
            ' The fallbacks stand for a zero stay. " 0000" splits into " 00" and "00", and
            ' Integer.Parse accepts the leading space.
            Dim stime As String = retdata.TryGetString("StayingTime", " 0000")
            Dim sdays As String = retdata.TryGetString("StayingDays", "000")

            ret.CheckIn = idate.Add(New TimeSpan(itime.Hour, itime.Minute, itime.Second))
            ret.CheckOut = odate.Add(New TimeSpan(otime.Hour, otime.Minute, otime.Second))
            ' Days, hours and minutes: StayingDays "001" with StayingTime "00515" gives 1 day 5 h
            ' 15 min.
            ret.TimeStayed = New TimeSpan(Integer.Parse(sdays), Integer.Parse(stime.Substring(0, 3)), Integer.Parse(stime.Substring(3, 2)), 0)
            ret.EarlyCheckout = retdata.TryGetBool("EarlyCheckout", False)
            ret.NumberOfGuestType1 = retdata.TryGetInt("NumberOfGuest1", 0)
            ret.NumberOfGuestType2 = retdata.TryGetInt("NumberOfGuest2", 0)
            ret.NumberOfGuestType3 = retdata.TryGetInt("NumberOfGuest3", 0)
            ret.NumberOfGuestType4 = retdata.TryGetInt("NumberOfGuest4", 0)

            ret.TotalRoomCharge = retdata.TryGetInt("AmountRoom", 0)
            ret.TotalFoodCharge = retdata.TryGetInt("AmountFood", 0)
            ret.TotalOtherCharge = retdata.TryGetInt("AmountOther", 0)
            ret.TotalAmount = retdata.TryGetInt("TotalAmount", 0)
            ret.InsideTax = retdata.TryGetInt("InsideTax", 0)
            ret.OutsideTax = retdata.TryGetInt("OutsideTax", 0)
            ret.DepositAmount = retdata.TryGetInt("Deposit", 0)
            ret.BilledAmount = retdata.TryGetInt("TotalCharge", 0)
            ret.PointAvailable = retdata.TryGetInt("AvailablePoints", 0)
            ret.PointUsable = retdata.TryGetInt("UsablePoints", 0)
            ret.PointUse = retdata.TryGetInt("PointsToUse", 0)
            ret.PointGain = retdata.TryGetInt("PointsGained", 0)
            ret.PointBalance = retdata.TryGetInt("PointBalance", 0)
            ret.CanUsePoint = retdata.TryGetBool("CanUsePoint", False)
            ret.PointNotSynced = retdata.TryGetBool("PointNotSynced", False)
            ret.OutsidePoint = retdata.TryGetInt("OutsidePoint", 0)
            ret.PrePayment = retdata.TryGetBool("PrePayment", False)
            ret.IsCheckIn = retdata.TryGetBool("IsCheckIn", False)
            ret.TotalDiscount = retdata.TryGetInt("AmountDiscount", 0)
            ret.ActiveDiscountTypes = retdata.TryGetInt("DiscountTypes", 0)
            ret.RoomCourseID = retdata.TryGetInt("RoomCourseID", 0)
            ret.RoomCourseName = retdata.TryGetString("RoomCourseName", Nothing)
            ret.MemberType = retdata.TryGetInt("MemberType", 0)
            ret.MemberClass = retdata.TryGetInt("MemberClass", 0)
            ret.MemberAge = retdata.TryGetInt("MemberAge", 0)
            ret.Message1 = retdata.Item("Message1")
            ret.Message2 = retdata.Item("Message2")

            ' Same rule as in BeginCheckout: reduced-tax fields are read only when
            ' EnabledReducedTax is present. The inside and outside target amounts are set only in
            ' that branch.
            If retdata.ContainsKey("EnabledReducedTax") Then
                ret.EnabledReducedTax = retdata.TryGetBool("EnabledReducedTax", False)
                ret.NormalTaxRate = retdata.TryGetInt("NormalTaxRate", 0)
                ret.NormalTaxTargetAmount = retdata.TryGetInt("NormalTaxTargetAmount", 0)
                ret.NormalInsideTax = retdata.TryGetInt("NormalInsideTax", 0)
                ret.NormalOutsideTax = retdata.TryGetInt("NormalOutsideTax", 0)
                ret.ReducedTaxRate = retdata.TryGetInt("ReducedTaxRate", 0)
                ret.ReducedTaxTargetAmount = retdata.TryGetInt("ReducedTaxTargetAmount", 0)
                ret.ReducedInsideTax = retdata.TryGetInt("ReducedInsideTax", 0)
                ret.ReducedOutsideTax = retdata.TryGetInt("ReducedOutsideTax", 0)
                ret.NormalTaxInsideTarget = retdata.TryGetInt("NormalTaxInsideTarget", 0)
                ret.NormalTaxOutsideTarget = retdata.TryGetInt("NormalTaxOutsideTarget", 0)
            Else
                ret.EnabledReducedTax = False
                ret.NormalTaxRate = 0
                ret.NormalTaxTargetAmount = 0
                ret.NormalInsideTax = 0
                ret.NormalOutsideTax = 0
                ret.ReducedTaxRate = 0
                ret.ReducedTaxTargetAmount = 0
                ret.ReducedInsideTax = 0
                ret.ReducedOutsideTax = 0
            End If

            ret.RoomTaxType = retdata.TryGetInt("RoomTaxType", 0)
            ret.NonMember = retdata.TryGetBool("NonMember", False)
            ret.CouponCode = retdata.TryGetInt("CouponCode", 0)
            ret.CouponName = retdata.TryGetString("CouponName", Nothing)
            ret.CouponID = retdata.TryGetString("CouponID", Nothing)

            ' OrderItemsへのパース
            Dim items As New List(Of OrderItem)
            Dim idx As Integer = 0

            Do
                Dim itemKey As String = "Item" & idx

                If retdata.ContainsKey(itemKey) Then
                    Dim value As String = retdata.Item(itemKey)

                    ' Same skip rules as in BeginCheckout, but this layout adds a time column. The
                    ' columns are name, Amount, Price, time, TaxType, ApplyReducedTax, a
                    ' system-specific column and ItemType.
                    If value.IndexOf(ControlChars.Tab) >= 0 Then
                        Dim itemdata As String() = value.Split(ControlChars.Tab)
                        Dim item As New OrderItem

                        item.Name = itemdata(0)
                        item.Amount = Integer.Parse(itemdata(1))
                        item.Price = Integer.Parse(itemdata(2))

                        If itemdata.Length > 3 Then
                            ' Column 3 is parsed with TryParse, so an unreadable time does not
                            ' stop the line from being read.
                            DateTime.TryParse(itemdata(3), item.Time)
                        End If

                        ' When the line has more than four columns, TaxType and ApplyReducedTax
                        ' come from columns 4 and 5 together; otherwise they are 0 and False.
                        If itemdata.Length > 4 Then
                            item.TaxType = Integer.Parse(itemdata(4))
                            item.ApplyReducedTax = Boolean.Parse(itemdata(5))
                        Else
                            item.TaxType = 0
                            item.ApplyReducedTax = False
                        End If

                        If itemdata.Length > 6 Then
                            ' Column 6 depends on the host's system type. For SPARESORT it is a
                            ' bath tax amount; otherwise it is a yyyyMMdd date that replaces the
                            ' time read from column 3.
                            If MainForm.GetVersion.SystemType = "SPARESORT" Then
                                item.BathTax = Integer.Parse(itemdata(6))
                            Else
                                item.Time = DateTime.ParseExact(itemdata(6), "yyyyMMdd", Nothing)
                            End If
                        End If

                        ' ItemType is 3 unless column 7 is present.
                        item.ItemType = 3

                        If itemdata.Length > 7 Then
                            item.ItemType = Integer.Parse(itemdata(7))
                        End If

                        items.Add(item)
                    End If
                End If

                idx += 1
            Loop Until idx > 99

            ret.Items = items.ToArray
        Catch ex As Exception
            If retdata IsNot Nothing Then
                Logger.Write("Data Dump:")
                For Each key In retdata.Keys
                    Logger.Write("  {0}={1}", key, retdata.Item(key))
                Next
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Commits payment. It sends the method, credit card details when given, and cash received and
    ''' change from the cash entry in details. On success it returns slip data, point totals, and
    ''' receipt header, footer and advertisement lines. Any exception is logged and returned as
    ''' ERROR_FILE_UNDEFINED.
    ''' </summary>
    Public Function CommitCheckout(ByVal method As Integer, ByVal cinfo As CreditPaymentInfo, ByVal details() As PaymentDetails) As PaymentResult Implements IPMHostService.CommitCheckout
        Try
            Dim ret As New PaymentResult

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
            wdata.Add("PaymentMethod", method.ToString)

            ' Credit card data is sent only when cinfo is given. Every field gets a C_ prefix, and
            ' the transaction date is formatted as yyyy/MM/dd.
            If cinfo IsNot Nothing Then
                wdata.Add("C_SequenceNo", cinfo.SequenceNo)
                wdata.Add("C_TransactionDate", cinfo.TransactionDate.ToString("yyyy/MM/dd"))
                wdata.Add("C_TerminalNo", cinfo.TerminalNo)
                wdata.Add("C_TransactionType", cinfo.TransactionType)
                wdata.Add("C_SlipNo", cinfo.SlipNo)
                wdata.Add("C_ChargeAmount", cinfo.ChargeAmount.ToString)
                wdata.Add("C_CardCompanyName", cinfo.CardCompanyName)
                wdata.Add("C_MemberCode", cinfo.MemberCode)
                wdata.Add("C_AuthNo", cinfo.AuthNo)
                wdata.Add("C_KID", cinfo.KID)
                wdata.Add("C_CATType", cinfo.CATType.ToString)
            End If

            Dim receivedCash As Integer = 0
            Dim changeCash As Integer = 0

            ' Only one Cash entry is allowed. A second would add ReceivedCash again,
            ' Dictionary.Add would throw, and the call would end with ERROR_FILE_UNDEFINED before
            ' any file is written.
            If details IsNot Nothing Then
                For Each detail In details
                    If detail.PaymentMethod = PaymentMethods.Cash Then
                        wdata.Add("ReceivedCash", detail.ReceivedAmount.ToString)
                        wdata.Add("ChangedCash", detail.ChangedAmount.ToString)

                        receivedCash = detail.ReceivedAmount
                        changeCash = detail.ChangedAmount
                    End If
                Next
            End If

            WriteXml(FID_COMCO, "CommitCheckout", wdata)

            ' Logs the method as Cash, Credit or Other(n). Cash amounts are logged only for cash
            ' payments with a positive received amount.
            Logger.Write("CommitCheckout({0}, {1})", _TInfo.TerminalID, If(method = PaymentMethods.Cash, "Cash", If(method = PaymentMethods.Credit, "Credit", "Other(" & method.ToString & ")")))
            If method = PaymentMethods.Cash AndAlso receivedCash > 0 Then
                Logger.Write("  Received={0}, Changed={1}", receivedCash, changeCash)
            End If

            If Not WaitForAccept(FID_COMCO) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

            Else
                Dim rmsg As String = ""
                Dim rdata As Dictionary(Of String, String) = Nothing
                Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
                Dim rstate As Integer

                If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                    ret.ResultCode = ERROR_OPERATION_TIMEOUT
                    ret.ResultMessage = "時間内に処理が完了しませんでした。"

                    Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                    Return ret
                End If

                If rstate <> 0 Then
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg

                    Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                    Return ret
                End If

                ret.ResultCode = 0
                ret.ResultMessage = "処理が完了しました。"

                ' Parsing of the success data has its own handler, so the raw data is dumped to
                ' the log before the error reaches the outer handler.
                Try
                    ret.SlipNo = rdata.TryGetInt("SlipNo", 0)
                    ret.SlipNoList = rdata.TryGetString("SlipNoList", Nothing)
                    ret.Message1 = rdata.Item("Message1")
                    ret.Message2 = rdata.Item("Message2")
                    ret.MemberPointsUsed = rdata.TryGetInt("PointsUsed", 0)
                    ret.MemberPointsGain = rdata.TryGetInt("PointsGained", 0)
                    ret.MemberPointsBalance = rdata.TryGetInt("PointsBalance", 0)
                    ret.ReceiptNo = rdata.TryGetInt("ReceiptNo", 0)
                    ' Only a value of exactly 1 enables issuing; the fallback 0 and any other
                    ' number give False.
                    ret.CanIssueRyoshusho = (rdata.TryGetInt("CanIssueRyoshusho", 0) = 1)
                    Dim receiptHeaderMessages As New List(Of String)
                    Dim receiptFooterMessages As New List(Of String)
                    Dim receiptAd1Messages As New List(Of String)
                    Dim receiptAd2Messages As New List(Of String)
                    Dim receiptAd3Messages As New List(Of String)

                    ' Receipt lines use numbered keys 1 to 50 for each kind, and missing numbers
                    ' are skipped. ReceiptHeader1 and ReceiptHeader3 therefore give a two-line
                    ' header in that order.
                    For i = 1 To 50
                        If rdata.ContainsKey("ReceiptHeader" & i) Then
                            receiptHeaderMessages.Add(rdata.Item("ReceiptHeader" & i))
                        End If
                        If rdata.ContainsKey("ReceiptFooter" & i) Then
                            receiptFooterMessages.Add(rdata.Item("ReceiptFooter" & i))
                        End If
                        If rdata.ContainsKey("ReceiptAdI" & i) Then
                            receiptAd1Messages.Add(rdata.Item("ReceiptAdI" & i))
                        End If
                        If rdata.ContainsKey("ReceiptAdII" & i) Then
                            receiptAd2Messages.Add(rdata.Item("ReceiptAdII" & i))
                        End If
                        If rdata.ContainsKey("ReceiptAdIII" & i) Then
                            receiptAd3Messages.Add(rdata.Item("ReceiptAdIII" & i))
                        End If
                    Next
                    ret.ReceiptHeaderMessages = receiptHeaderMessages.ToArray
                    ret.ReceiptFooterMessages = receiptFooterMessages.ToArray
                    ret.ReceiptAd1Messages = receiptAd1Messages.ToArray
                    ret.ReceiptAd2Messages = receiptAd2Messages.ToArray
                    ret.ReceiptAd3Messages = receiptAd3Messages.ToArray
                    ' ReceiptData comes from the receipt text file that ReadResult attached for
                    ' the flat result shape.
                    ret.ReceiptData = rdata.TryGetString("ReceiptData", Nothing)
                Catch ex As Exception
                    If rdata IsNot Nothing Then
                        Logger.Write("Data Dump:")
                        For Each key In rdata.Keys
                            Logger.Write("  {0}={1}", key, rdata.Item(key))
                        Next
                    End If
                    Throw
                End Try
            End If

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New PaymentResult With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Answered from RoomManager directly, without a file exchange or session check.
    ''' </summary>
    Public Function GetRoomList() As RoomStat() Implements IPMHostService.GetRoomList
        Return RoomManager.GetAll()
    End Function

    ''' <summary>
    ''' Asks the other side to take a room for checkin and returns only the status. No session check
    ''' is made, so _TInfo must already be set.
    ''' </summary>
    Public Function RequestCheckin(ByVal roomno As Integer) As ServiceResult Implements IPMHostService.RequestCheckin
        Dim ret As New ServiceResult

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
        wdata.Add("RoomNo", roomno.ToString)

        WriteXml(FID_REQUESTCI, "RequestCheckin", wdata)

        Logger.Write("RequestCheckin({0}, {1})", _TInfo.TerminalID, roomno)

        If Not WaitForAccept(FID_REQUESTCI) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If ReadResult(rstate, rmsg, rdata, rdatalist) Then
                If rstate = 0 Then
                    ret.ResultCode = 0
                    ret.ResultMessage = "処理が完了しました。"
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Convenience overload. It builds a CheckinInfo that counts all guests as type 1, with the
    ''' total equal to that count, and then calls the main overload.
    ''' </summary>
    Public Function CommitCheckin(ByVal roomno As Integer, ByVal numguests As Integer, ByVal course As Integer, ByVal time As Integer, ByVal membercd As String) As CheckinResult Implements IPMHostService.CommitCheckin
        Return CommitCheckin(New CheckinInfo With {.RoomNumber = roomno.ToString, .NumberOfGuestType1 = numguests, .TotalNumberOfGuests = numguests, .RoomCourseID = course, .TimeInHhmm = time, .MemberCode = membercd})
    End Function

    ''' <summary>
    ''' Commits a checkin described by CheckinInfo. It returns guest ID, checkin and checkout times,
    ''' staying time, guest count, room and footer lines.
    ''' </summary>
    Public Function CommitCheckin(ByVal info As CheckinInfo) As CheckinResult Implements IPMHostService.CommitCheckin
        Dim ret As New CheckinResult

        If _TInfo Is Nothing Then
            ret.ResultCode = ERROR_BAD_SESSION
            ret.ResultMessage = "今は受付できません。"

            Logger.Write("CommitCheckin")
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
        wdata.Add("MemberCD", info.MemberCode)
        wdata.Add("RoomNo", info.RoomNumber)
        wdata.Add("Course", info.RoomCourseID.ToString)
        ' Time of day in hhmm form, padded to four digits: 930 is sent as 0930.
        wdata.Add("Time", info.TimeInHhmm.ToString("D4"))
        wdata.Add("NumGuests", info.TotalNumberOfGuests.ToString)
        wdata.Add("NumType1", info.NumberOfGuestType1.ToString)
        wdata.Add("NumType2", info.NumberOfGuestType2.ToString)
        wdata.Add("NumType3", info.NumberOfGuestType3.ToString)
        wdata.Add("NumType4", info.NumberOfGuestType4.ToString)
        wdata.Add("Option1", info.Option1.ToString)
        wdata.Add("Option2", info.Option2.ToString)
        wdata.Add("Option3", info.Option3.ToString)
        wdata.Add("Option4", info.Option4.ToString)
        wdata.Add("ExtendMembership", info.ExtendMembership.ToString)
        wdata.Add("DiscountCD", info.CouponCode)
        wdata.Add("GuestName", info.GuestName)
        wdata.Add("CourseData", info.CourseData)
        wdata.Add("PlanCD", info.PlanCode.ToString)

        WriteXml(FID_COMMITCI, "CommitCheckin", wdata)

        Logger.Write("CommitCheckin({0}, {1})", _TInfo.TerminalID, info.RoomNumber)

        If Not WaitForAccept(FID_COMMITCI) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If ReadResult(rstate, rmsg, rdata, rdatalist) Then
                If rstate = 0 Then
                    ret.ResultCode = 0
                    ret.ResultMessage = "処理が完了しました。"
                    ret.GuestID = rdata.TryGetInt("GuestID", 0)
                    ' Times come back as one yyyyMMddHHmm field each, unlike the separate date and
                    ' time fields of the checkout results.
                    ret.CheckinTime = DateTime.ParseExact(rdata.Item("CheckinTime"), "yyyyMMddHHmm", Nothing)
                    ret.CheckoutTime = DateTime.ParseExact(rdata.Item("CheckoutTime"), "yyyyMMddHHmm", Nothing)
                    Dim stime As String = rdata.Item("StayingTime")
                    ' StayingTime here has four digits, two for hours and two for minutes: "0230"
                    ' gives 2 h 30 min.
                    ret.StayingTime = New TimeSpan(Integer.Parse(stime.Substring(0, 2)), Integer.Parse(stime.Substring(2, 2)), 0)
                    ret.NumberOfGuest = rdata.TryGetInt("TotalGuest", 0)
                    ret.RoomNo = rdata.Item("RoomNo")
                    ret.RoomName = rdata.Item("RoomName")
                    Dim footerMessages As New List(Of String)

                    For i = 1 To 50
                        If rdata.ContainsKey("ReceiptFooter" & i) Then
                            footerMessages.Add(rdata.Item("ReceiptFooter" & i))
                        End If
                    Next
                    ret.FooterMessages = footerMessages.ToArray
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Checks in several rooms in one request. Entries are numbered from 1 in the keys, so the
    ''' second entry's room goes under ID2_RoomNo. On success it returns one result per ID up to the
    ''' response's Count; on any failure it returns a one-element array holding the error.
    ''' </summary>
    Public Function MultiCheckin(ByVal infos() As CheckinInfo) As CheckinResult() Implements IPMHostService.MultiCheckin
        Dim ret As New CheckinResult

        If _TInfo Is Nothing Then
            ret.ResultCode = ERROR_BAD_SESSION
            ret.ResultMessage = "今は受付できません。"

            Logger.Write("MultiCheckin")
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return New CheckinResult() {ret}
        End If

        Dim wdata As New Dictionary(Of String, String)
        Dim idx As Integer = 1

        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
        wdata.Add("Count", infos.Length.ToString)

        For Each inf In infos
            wdata.Add("ID" & idx & "_MemberCD", inf.MemberCode)
            wdata.Add("ID" & idx & "_RoomNo", inf.RoomNumber)
            wdata.Add("ID" & idx & "_Course", inf.RoomCourseID.ToString)
            wdata.Add("ID" & idx & "_Time", inf.TimeInHhmm.ToString("D4"))
            wdata.Add("ID" & idx & "_NumGuests", inf.TotalNumberOfGuests.ToString)
            wdata.Add("ID" & idx & "_NumType1", inf.NumberOfGuestType1.ToString)
            wdata.Add("ID" & idx & "_NumType2", inf.NumberOfGuestType2.ToString)
            wdata.Add("ID" & idx & "_NumType3", inf.NumberOfGuestType3.ToString)
            wdata.Add("ID" & idx & "_NumType4", inf.NumberOfGuestType4.ToString)
            wdata.Add("ID" & idx & "_DiscountCD", inf.CouponCode)
            wdata.Add("ID" & idx & "_GuestName", inf.GuestName)
            wdata.Add("ID" & idx & "_CourseData", inf.CourseData)
            wdata.Add("ID" & idx & "_PlanCD", inf.PlanCode.ToString)
            wdata.Add("ID" & idx & "_ExtendMembership", inf.ExtendMembership.ToString)

            idx += 1
        Next

        WriteXml(FID_MULTICI, "MultiCheckin", wdata)

        Logger.Write("MultiCheckin({0})", _TInfo.TerminalID)

        If Not WaitForAccept(FID_MULTICI) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"
        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If ReadResult(rstate, rmsg, rdata, rdatalist) Then
                If rstate = 0 Then
                    ' The number of results follows the response's Count, not the number of
                    ' entries sent. If Count comes back as 0, the loop does not run and an empty
                    ' array is returned.
                    Dim cnt As Integer = rdata.TryGetInt("Count", 0)
                    Dim results As New List(Of CheckinResult)
                    ' Footer lines are the same for all results, but each result gets its own copy
                    ' of the array.
                    Dim footerMessages As New List(Of String)
                    For i = 1 To 50
                        If rdata.ContainsKey("ReceiptFooter" & i) Then
                            footerMessages.Add(rdata.Item("ReceiptFooter" & i))
                        End If
                    Next
                    For i = 1 To cnt
                        Dim result As New CheckinResult
                        result.ResultCode = 0
                        result.ResultMessage = "処理が完了しました。"
                        result.GuestID = rdata.TryGetInt("ID" & i & "_GuestID", 0)
                        result.CheckinTime = DateTime.ParseExact(rdata.Item("ID" & i & "_CheckinTime"), "yyyyMMddHHmm", Nothing)
                        result.CheckoutTime = DateTime.ParseExact(rdata.Item("ID" & i & "_CheckoutTime"), "yyyyMMddHHmm", Nothing)
                        Dim stime As String = rdata.Item("ID" & i & "_StayingTime")
                        result.StayingTime = New TimeSpan(Integer.Parse(stime.Substring(0, 2)), Integer.Parse(stime.Substring(2, 2)), 0)
                        result.NumberOfGuest = rdata.TryGetInt("ID" & i & "_TotalGuest", 0)
                        result.RoomNo = rdata.Item("ID" & i & "_RoomNo")
                        result.RoomName = rdata.Item("ID" & i & "_RoomName")
                        result.FooterMessages = footerMessages.ToArray
                        results.Add(result)
                    Next

                    ' This path returns directly, so the success is logged here instead of at the
                    ' end.
                    Logger.Write("  Result=({0}, {1})", 0, "処理が完了しました。")

                    Return results.ToArray
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return New CheckinResult() {ret}
    End Function

    ''' <summary>
    ''' Checks a member card number and returns name, validity, gender, age, server time and whether
    ''' an extension is needed. No session check is made before the terminal ID is used in file
    ''' names.
    ''' </summary>
    Public Function VerifyMember(ByVal code As String) As MemberInfo Implements IPMHostService.VerifyMember
        Dim ret As New MemberInfo

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("CardNumber", code)

        WriteXml(FID_VERIFYMEM, "VerifyMember", wdata)

        Logger.Write("VerifyMember({0}, {1})", _TInfo.TerminalID, code)

        If Not WaitForAccept(FID_VERIFYMEM) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If ReadResult(rstate, rmsg, rdata, rdatalist) Then
                If rstate = 0 Then
                    ret.ResultCode = 0
                    ret.ResultMessage = "処理が完了しました。"

                    ret.Name = rdata.Item("Name")
                    ret.IsValid = rdata.TryGetBool("IsValid", False)

                    ' Gender codes 1 and 2 map to M and F; anything else, including the fallback
                    ' 0, gives an empty string.
                    Select Case rdata.TryGetInt("Gender", 0)
                        Case 1 : ret.Gender = "M"
                        Case 2 : ret.Gender = "F"
                        Case Else : ret.Gender = ""
                    End Select

                    ' -1 is the fallback Age, and this host's clock is the fallback ServerTime.
                    ret.Age = rdata.TryGetInt("Age", -1)
                    ret.ServerTime = rdata.TryGetDateTime("ServerTime", "yyyyMMddHHmmss", Date.Now)
                    ret.NeedsExtension = rdata.TryGetBool("NeedsExtension", False)
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Cancels this terminal's checkin in progress and returns only the status.
    ''' </summary>
    Public Function AbortCheckin() As ServiceResult Implements IPMHostService.AbortCheckin
        Dim ret As New ServiceResult

        If _TInfo Is Nothing Then
            ret.ResultCode = ERROR_BAD_SESSION
            ret.ResultMessage = "今は受付できません。"

            Logger.Write("AbortCheckin")
            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        End If

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

        WriteXml(FID_ABORTCI, "AbortCheckin", wdata)

        Logger.Write("AbortCheckin({0})", _TInfo.TerminalID)

        If Not WaitForAccept(FID_ABORTCI) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If ReadResult(rstate, rmsg, rdata, rdatalist) Then
                If rstate = 0 Then
                    ret.ResultCode = 0
                    ret.ResultMessage = "処理が完了しました。"
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Returns a master list file chosen by a case-insensitive type name. Only the listed names map
    ''' to files, so a client cannot choose a path. When encoded is set, the bytes are
    ''' gzip-compressed.
    ''' </summary>
    Public Function GetMaster(ByVal type As String, ByVal encoded As Boolean) As FileTransfer Implements IPMHostService.GetMaster
        Dim ret As New FileTransfer
        Dim filename As String = Nothing

        Select Case type.ToUpper
            Case "ROOMCORS" : filename = "ROOMCOURSE.LST"
            Case "DISCOUNT" : filename = "DISCOUNT.LST"
            Case "CHECKIN" : filename = "CHECKIN.LST"
            Case "CHECKIN_EX" : filename = "CHECKIN_EX.LST"
            Case "CIROOMS" : filename = "CHECKINROOMS.LST"
            Case "ROOMTYPE" : filename = "ROOMTYPES.LST"
            Case "TANTO" : filename = "TANTO.LST"
            Case "TVITEM" : filename = "TVITEM.LST"
            Case "TVITEM_I18N" : filename = "TVITEM_I18N.LST"
            Case "TVITEM_SUBMENU" : filename = "TVITEM_SUBMENU.LST"
            Case "WRISTBAND" : filename = "WRISTBAND.LST"
            Case "OOS" : filename = "OOS.LST"
        End Select

        If Not filename Is Nothing Then
            Dim fpath As String = IO.Path.Combine(Config.WorkPath, filename)
            ' Up to three attempts, 100 ms apart, cover a file that is being rewritten. A failure
            ' at any step, including compression, drops the attempt and tries again.
            For i = 1 To 3
                Try
                    Dim fcontent As Byte() = IO.File.ReadAllBytes(fpath)
                    If encoded Then
                        Using destinationStream As New IO.MemoryStream()
                            ' The GZipStream is disposed before ToArray, so its final block and
                            ' footer are written into the memory stream; reading earlier would
                            ' give truncated data.
                            Using gzip As New IO.Compression.GZipStream(destinationStream, IO.Compression.CompressionMode.Compress)
                                gzip.Write(fcontent, 0, fcontent.Length)
                            End Using
                            ret.Content = destinationStream.ToArray
                        End Using
                    Else
                        ret.Content = fcontent
                    End If
                    ret.LastWriteTime = IO.File.GetLastWriteTime(fpath)
                Catch ex As Exception
                    System.Threading.Thread.Sleep(100)
                    Continue For
                End Try
                Exit For
            Next

            ' Content stays Nothing only when all three attempts failed, which is reported as
            ' ERROR_FILE_UNAVAILABLE. An unknown type gives ERROR_FILE_UNDEFINED instead.
            If Not ret.Content Is Nothing Then
                ret.ResultCode = 0
                ret.ResultMessage = "OK"
            Else
                ret.ResultCode = ERROR_FILE_UNAVAILABLE
                ret.ResultMessage = ""
            End If
        Else
            ret.ResultCode = ERROR_FILE_UNDEFINED
            ret.ResultMessage = ""
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Lists resource files of a type as name, length and last write time. Unlike GetMaster, the
    ''' type is matched case-sensitively. The folder under the work path is created if missing, so a
    ''' known type yields a list, possibly empty.
    ''' </summary>
    Public Function GetResourceFileList(ByVal type As String) As FileList Implements IPMHostService.GetResourceFileList
        Dim ret As New FileList
        Dim path As String = Nothing
        Dim pattern As String = Nothing

        Select Case type
            Case "ROOMIMGS" : path = "ROOM\" : pattern = "*.jpg"
            Case "ITEMIMGS" : path = "tvmimg\" : pattern = "*.jpg"
        End Select

        If type = "" Then
            ret.ResultCode = ERROR_FILE_UNDEFINED
            ret.ResultMessage = "ファイルタイプが指定されていません。"
        ElseIf path Is Nothing Then
            ret.ResultCode = ERROR_FILE_UNDEFINED
            ret.ResultMessage = "指定されたファイルタイプは未定義です。"
        Else
            Dim cuts As String() = pattern.Split("."c)
            Dim di As New IO.DirectoryInfo(IO.Path.Combine(Config.WorkPath, path))

            If Not di.Exists Then di.Create()

            Dim res As New List(Of UpdateFileInfo)
            For Each fi As IO.FileInfo In di.GetFiles(pattern)
                ' Length is passed as Integer, so larger files are left out instead of overflowing
                ' CInt.
                If fi.Length > Integer.MaxValue Then Continue For
                ' On Windows, a three-letter extension in a search pattern also matches longer
                ' extensions, so *.jpg can return photo.jpgx; this EndsWith check drops those. The
                ' check is case-sensitive, so photo.JPG is left out.
                If cuts.Length = 2 AndAlso Not fi.Name.EndsWith(cuts(1)) Then Continue For
                res.Add(New UpdateFileInfo With {.Name = fi.Name, .Length = CInt(fi.Length), .LastUpdate = fi.LastWriteTime})
            Next
            ret.Item = res.ToArray
            ret.ResultCode = 0
            ret.ResultMessage = "OK"
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns one resource file's bytes. Only ITEMIMGS (the tvmimg folder) and CHECKIN (the work
    ''' folder itself) are accepted, and the name is resolved so it cannot leave that folder.
    ''' </summary>
    Public Function GetResourceFile(ByVal type As String, ByVal fileName As String) As FileTransfer Implements IPMHostService.GetResourceFile
        Dim ret As New FileTransfer
        Dim path As String = Nothing

        Select Case type
            Case "ITEMIMGS" : path = "tvmimg\"
            Case "CHECKIN" : path = ""
        End Select

        If type = "" Then
            ret.ResultCode = ERROR_FILE_UNDEFINED
            ret.ResultMessage = "ファイルタイプが指定されていません。"
            Return ret
        ElseIf path Is Nothing Then
            ret.ResultCode = ERROR_FILE_UNDEFINED
            ret.ResultMessage = "指定されたファイルタイプは未定義です。"
            Return ret
        End If

        ' ResolveInsideFolder returns Nothing for names such as ..\x that resolve outside the
        ' folder, and that case is reported the same way as a missing file.
        Dim fp As String = ResolveInsideFolder(IO.Path.Combine(Config.WorkPath, path), fileName)

        If fp Is Nothing OrElse Not IO.File.Exists(fp) Then
            ret.ResultCode = ERROR_FILE_UNDEFINED
            ret.ResultMessage = "指定されたファイルがありません。"
            Return ret
        End If

        For i = 1 To 3
            Try
                ret.Content = IO.File.ReadAllBytes(fp)
                ret.LastWriteTime = IO.File.GetLastWriteTime(fp)
            Catch ex As Exception
                System.Threading.Thread.Sleep(100)
                Continue For
            End Try
            Exit For
        Next

        If Not ret.Content Is Nothing Then
            ret.ResultCode = 0
            ret.ResultMessage = "OK"
        Else
            ret.ResultCode = ERROR_FILE_UNAVAILABLE
            ret.ResultMessage = ""
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Turns a client-supplied name into a full path and accepts it only if it stays under baseDir.
    ''' The trailing separator added to root keeps a sibling such as C:\work2 from matching C:\work.
    ''' Absolute paths elsewhere and names that climb out with .. resolve outside and return
    ''' Nothing. The prefix comparison ignores case.
    ''' </summary>
    Private Shared Function ResolveInsideFolder(ByVal baseDir As String, ByVal name As String) As String
        Dim root As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseDir), Environment.CurrentDirectory, baseDir))
        If Not root.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then root &= IO.Path.DirectorySeparatorChar
        Dim full As String = IO.Path.GetFullPath(IO.Path.Combine(root, name))
        If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return full
    End Function

    Public Function GetVersion() As VersionInfo Implements IPMHostService.GetVersion
        Return MainForm.GetVersion()
    End Function

    ''' <summary>
    ''' Reports the newest master file time and the number of vacant rooms, counted as rooms with a
    ''' positive number and status 0. RoomsOccupied is True only when none are vacant.
    ''' </summary>
    Public Function GetStoreInfo() As StoreInfo Implements IPMHostService.GetStoreInfo
        CheckMasterDate()

        Dim ret As New StoreInfo With {.MasterLastUpdated = _MasterDate}

        ret.VacantRooms = RoomManager.GetAll.Count(Function(rs) (rs.Number > 0 And rs.Status = 0))

        ret.RoomsOccupied = (ret.VacantRooms = 0)
        ret.ResultCode = 0
        ret.ResultMessage = ""

        Return ret
    End Function

    ''' <summary>
    ''' Raises _MasterDate to the newest last-write time of five master files. For a missing file,
    ''' GetLastWriteTime returns a fixed early placeholder time instead of throwing, so that file
    ''' never raises the value. A file rewritten with an older timestamp does not lower it either.
    ''' </summary>
    Public Sub CheckMasterDate()
        Dim t As DateTime

        t = IO.File.GetLastWriteTime(IO.Path.Combine(Config.WorkPath, "DEFAULT.LST"))
        If t > _MasterDate Then _MasterDate = t

        t = IO.File.GetLastWriteTime(IO.Path.Combine(Config.WorkPath, "CHECKIN.LST"))
        If t > _MasterDate Then _MasterDate = t

        t = IO.File.GetLastWriteTime(IO.Path.Combine(Config.WorkPath, "CHECKIN_EX.LST"))
        If t > _MasterDate Then _MasterDate = t

        t = IO.File.GetLastWriteTime(IO.Path.Combine(Config.WorkPath, "WRISTBAND.LST"))
        If t > _MasterDate Then _MasterDate = t

        t = IO.File.GetLastWriteTime(IO.Path.Combine(Config.WorkPath, "TVITEM.LST"))
        If t > _MasterDate Then _MasterDate = t
    End Sub

    ''' <summary>
    ''' Sends the day's closing totals and cash counts for this terminal and returns only the
    ''' status; no session check is made.
    ''' </summary>
    Public Function SendDailyClosingInfo(ByVal dci As DailyClosingInfo) As ServiceResult Implements IPMHostService.SendDailyClosingInfo
        Dim ret As New ServiceResult

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
        wdata.Add("TotalSales", dci.TotalSales.ToString)
        wdata.Add("TotalDeposit", dci.TotalDepositAmount.ToString)
        wdata.Add("TotalWithdraw", dci.TotalWithdrawAmount.ToString)
        wdata.Add("CashCounts", dci.CollectCounts)
        wdata.Add("ExpectedCash", dci.ExpectedCashAmount.ToString)
        wdata.Add("ActualCash", dci.ActualCashAmount.ToString)
        wdata.Add("ClerkID", dci.ClerkID.ToString)

        WriteXml(FID_CLOSINGINFO, "DailyClosingInfo", wdata)

        Logger.Write("SendDailyClosingInfo({0})", _TInfo.TerminalID)

        If Not WaitForAccept(FID_CLOSINGINFO) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If ReadResult(rstate, rmsg, rdata, rdatalist) Then
                If rstate = 0 Then
                    ret.ResultCode = 0
                    ret.ResultMessage = "処理が完了しました。"
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Sends type and amount for a cash deposit or withdrawal and returns only the status; no
    ''' session check is made.
    ''' </summary>
    Public Function DepositAndWithdrawal(ByVal type As Integer, ByVal amount As Integer) As ServiceResult Implements IPMHostService.DepositAndWithdrawal
        Dim ret As New ServiceResult

        Dim wdata As New Dictionary(Of String, String)

        wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
        wdata.Add("Type", type.ToString)
        wdata.Add("Amount", amount.ToString)

        WriteXml(FID_DEPOSITANDWITHDRAWAL, "DepositAndWithdrawal", wdata)

        Logger.Write("DepositAndWithdrawal({0})", _TInfo.TerminalID)

        If Not WaitForAccept(FID_DEPOSITANDWITHDRAWAL) Then
            ret.ResultCode = ERROR_OPERATION_TIMEOUT
            ret.ResultMessage = "時間内に応答しませんでした。"

        Else
            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If ReadResult(rstate, rmsg, rdata, rdatalist) Then
                If rstate = 0 Then
                    ret.ResultCode = 0
                    ret.ResultMessage = "処理が完了しました。"
                Else
                    ret.ResultCode = rstate
                    ret.ResultMessage = rmsg
                End If
            Else
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"
            End If
        End If

        Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

        Return ret
    End Function

    ''' <summary>
    ''' Checks an IC card against RoomManager's data on this host, without a file exchange or
    ''' session. An unknown card ID and a card whose code does not match get different result codes,
    ''' and only a match returns the guest info.
    ''' </summary>
    Public Function VerifyICCard(ByVal cardid As String, ByVal code As String) As VerifyCardResult Implements IPMHostService.VerifyICCard
        Logger.Write("VerifyICCard ({0}, {1})", cardid, code)

        Dim ginfo As GuestInfo = RoomManager.QueryICCard(cardid)

        If ginfo Is Nothing Then
            Logger.Write("  No matching data found.")
            Return New VerifyCardResult With {.ResultCode = ERROR_UNREGISTERED_CARD, .ResultMessage = "該当する情報はありません"}
        End If

        If ginfo.Code <> code Then
            Logger.Write("  Data found. but code mismatch.")
            Return New VerifyCardResult With {.ResultCode = ERROR_INVALID_CARD, .ResultMessage = "IDと番号の対応が一致していません"}
        End If

        Logger.Write("  OK")
        Return New VerifyCardResult With {.ResultCode = 0, .ResultMessage = "OK", .Info = ginfo}
    End Function

    ''' <summary>
    ''' Returns this host's local time, not UTC.
    ''' </summary>
    Public Function GetCurrentTime() As DateTime Implements IPMHostService.GetCurrentTime
        Return DateTime.Now
    End Function

    ''' <summary>
    ''' Looks up the current stay for a card and fills a RoomInfo through ReadCheckinInfo. Like
    ''' RequestCheckout, it sets _KeyCode from the card and turns exceptions into
    ''' ERROR_FILE_UNDEFINED.
    ''' </summary>
    Public Function GetRoomInfo(ByVal card As String) As RoomInfo Implements IPMHostService.GetRoomInfo
        Try
            Dim ret As New RoomInfo

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("CardCode", card)
            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

            WriteXml(FID_GETRI, "GetRoomInfo", wdata)

            Logger.Write("GetRoomInfo({0}, {1})", _TInfo.TerminalID, card)

            If Not WaitForAccept(FID_GETRI) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Long.TryParse(card, _KeyCode)

            ReadCheckinInfo(rdata, ret)

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New RoomInfo With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Maps a stay lookup result onto a RoomInfo. The room comes from RoomNumber, not RoomNo as in
    ''' ReadRoomInfo, and is read with a Nothing fallback; GuestName, CheckinDate and CheckinTime
    ''' are required. Checkout fields are not set.
    ''' </summary>
    Private Shared Sub ReadCheckinInfo(ByVal retdata As Dictionary(Of String, String), ByRef ret As RoomInfo)
        Try
            ret.RoomNumber = retdata.TryGetString("RoomNumber", Nothing)
            ret.MemberCode = retdata.TryGetString("MemberCode", Nothing)
            ret.GuestName = retdata.Item("GuestName")

            Dim idate As DateTime = DateTime.ParseExact(retdata.Item("CheckinDate"), "yyyyMMdd", Nothing)
            Dim itime As DateTime = DateTime.ParseExact(retdata.Item("CheckinTime"), "HHmmss", Nothing)
            Dim stime As String = retdata.TryGetString("StayingTime", " 0000")

            ret.CheckIn = idate.Add(New TimeSpan(itime.Hour, itime.Minute, itime.Second))
            ' Only hours and minutes are used, with days fixed at 0. "02415" gives 24 h 15 min,
            ' which TimeSpan normalizes to one day 0:15.
            ret.TimeStayed = New TimeSpan(0, Integer.Parse(stime.Substring(0, 3)), Integer.Parse(stime.Substring(3, 2)), 0)
            ret.NumberOfGuestType1 = retdata.TryGetInt("NumberOfGuest1", 0)
            ret.NumberOfGuestType2 = retdata.TryGetInt("NumberOfGuest2", 0)
            ret.NumberOfGuestType3 = retdata.TryGetInt("NumberOfGuest3", 0)
            ret.NumberOfGuestType4 = retdata.TryGetInt("NumberOfGuest4", 0)
            ret.PointAvailable = retdata.TryGetInt("AvailablePoints", 0)

            ret.MemberType = retdata.TryGetInt("MemberType", 0)
            ret.MemberClass = retdata.TryGetInt("MemberClass", 0)
            ret.MemberAge = retdata.TryGetInt("MemberAge", 0)
        Catch ex As Exception
            If retdata IsNot Nothing Then
                Logger.Write("Data Dump:")
                For Each key In retdata.Keys
                    Logger.Write("  {0}={1}", key, retdata.Item(key))
                Next
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Registers sales lines for a member. It checks the session and the member code range, sends
    ''' the totals and one numbered SD group per detail, and returns member code, points gained and
    ''' available points from the result. Exceptions end as ERROR_FILE_UNDEFINED.
    ''' </summary>
    Public Function TV_EntrySales(ByVal salesdata As TV_SalesData) As TV_SalesInfo Implements IPMHostService.TV_EntrySales
        Try
            Dim ret As New TV_SalesInfo

            If _TInfo Is Nothing Then
                ret.ResultCode = ERROR_BAD_SESSION
                ret.ResultMessage = "今は受付できません。"

                Logger.Write("EntrySales")
                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ' 10 ^ MemberCodeLength is computed as a Double; with length 8, codes above 100000000
            ' are refused.
            If salesdata.MemberCD > 10 ^ My.Settings.MemberCodeLength Then
                ret.ResultCode = ERROR_INVALID_CARD
                ret.ResultMessage = "この会員カードは使用できません。"

                Logger.Write("EntrySales({0}, {1})", _TInfo.TerminalID, salesdata.MemberCD)
                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
            ' The member code is zero-padded to MemberCodeLength: 12345 with length 8 becomes
            ' 00012345.
            wdata.Add("MemberCD", salesdata.MemberCD.ToString("D" & My.Settings.MemberCodeLength.ToString))
            wdata.Add("TotalAmount", salesdata.TotalAmount.ToString)
            wdata.Add("PaymentType", salesdata.PaymentType.ToString)
            wdata.Add("InsertedCash", salesdata.InsertedCash.ToString)
            wdata.Add("ChangeCash", salesdata.ChangeCash.ToString)
            ' Count tells the other side how many SD groups follow; they are numbered from SD1_ in
            ' input order.
            wdata.Add("Count", salesdata.Details.Length.ToString)

            Dim idx As Integer = 1

            For Each detail In salesdata.Details
                wdata.Add("SD" & idx & "_BandNumber", detail.BandNumber.ToString)
                wdata.Add("SD" & idx & "_ItemCode", detail.ItemCode.ToString)
                wdata.Add("SD" & idx & "_Amount", detail.Amount.ToString)
                wdata.Add("SD" & idx & "_Price", detail.Price.ToString)
                wdata.Add("SD" & idx & "_SerialNumber", detail.SerialNumber.ToString)
                idx = idx + 1

                ' Each detail is logged before the request is written, so the log shows the lines
                ' even if the write or the wait fails.
                Logger.Write("EntrySales({0}, {1}, {2}, {3})", _TInfo.TerminalID, detail.BandNumber, detail.ItemCode, detail.SerialNumber)
            Next

            WriteXml(FID_TV_ENTRY, "EntrySales", wdata)

            If Not WaitForAccept(FID_TV_ENTRY) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ret.MemberCD = Long.Parse(rdata.Item("MemberCD"))
            ret.PointGain = rdata.TryGetInt("PointGain", 0)
            ret.AvailablePoints = rdata.TryGetInt("AvailablePoints", 0)
            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New TV_SalesInfo With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Asks the other side to check a card in for the TV flow and returns only the status. Coupon
    ''' data and the product data URL are sent only when non-empty. No session check is made.
    ''' </summary>
    Public Function TV_QueryCheckin(ByVal card As String, ByVal first As Boolean, ByVal discountcd As Integer, ByVal coupondata As String, ByVal getProductDataUrl As String) As ServiceResult Implements IPMHostService.TV_QueryCheckin
        Try
            Dim ret As New ServiceResult

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("CardCode", card)
            wdata.Add("IsFirst", first.ToString)
            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

            wdata.Add("DiscountCD", discountcd.ToString)

            If coupondata <> "" Then
                wdata.Add("CouponData", coupondata)
            End If

            If getProductDataUrl <> "" Then
                wdata.Add("getProductDataUrl", getProductDataUrl)
            End If

            WriteXml(FID_TV_QUERY, "QueryCheckin", wdata)

            Logger.Write("QueryCheckin({0}, {1}, {2}, {3}, {4})", _TInfo.TerminalID, card, discountcd, coupondata, getProductDataUrl)

            If Not WaitForAccept(FID_TV_QUERY) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New ServiceResult With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Sends an order for a card and room and returns only the status. Each detail becomes one
    ''' numbered SD group with item code, amount, price and the SetA to SetE values.
    ''' </summary>
    Public Function EntryOrder(ByVal card As String, ByVal orderdata As OrderData) As ServiceResult Implements IPMHostService.EntryOrder
        Try
            Dim ret As New ServiceResult

            If _TInfo Is Nothing Then
                ret.ResultCode = ERROR_BAD_SESSION
                ret.ResultMessage = "今は受付できません。"

                Logger.Write("EntryOrder")
                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
            wdata.Add("CardCode", card)
            wdata.Add("Room", orderdata.RoomNumber)
            wdata.Add("OrderID", orderdata.OrderID.ToString)
            wdata.Add("Count", orderdata.Details.Length.ToString)

            Dim idx As Integer = 1

            For Each detail In orderdata.Details
                wdata.Add("SD" & idx & "_ItemCode", detail.ItemCode.ToString)
                wdata.Add("SD" & idx & "_Amount", detail.Amount.ToString)
                wdata.Add("SD" & idx & "_Price", detail.Price.ToString)
                wdata.Add("SD" & idx & "_SetA", detail.SetA.ToString)
                wdata.Add("SD" & idx & "_SetB", detail.SetB.ToString)
                wdata.Add("SD" & idx & "_SetC", detail.SetC.ToString)
                wdata.Add("SD" & idx & "_SetD", detail.SetD.ToString)
                wdata.Add("SD" & idx & "_SetE", detail.SetE.ToString)
                idx = idx + 1

                Logger.Write("EntryOrder({0}, {1}, {2}, {3} × {4}, [{5},{6},{7},{8},{9}])", _TInfo.TerminalID, card, detail.ItemCode, detail.Price, detail.Amount, detail.SetA, detail.SetB, detail.SetC, detail.SetD, detail.SetE)
            Next

            WriteXml(FID_ENTRYORDER, "EntryOrder", wdata)

            If Not WaitForAccept(FID_ENTRYORDER) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New ServiceResult With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Cancels a TV-flow checkin for a card and returns only the status; no session check is made.
    ''' </summary>
    Public Function TV_CancelCheckin(ByVal card As String) As ServiceResult Implements IPMHostService.TV_CancelCheckin
        Try
            Dim ret As New ServiceResult

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("CardCode", card)
            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

            WriteXml(FID_TV_CANCEL_QUERY, "CancelCheckin", wdata)

            Logger.Write("CancelCheckin({0}, {1})", _TInfo.TerminalID, card)

            If Not WaitForAccept(FID_TV_CANCEL_QUERY) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New ServiceResult With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Aborts the TV-flow checkin. Its request has the same root name and single TerminalID field
    ''' as AbortCheckin, so the two requests differ only in their file code, tva versus cia.
    ''' </summary>
    Public Function TV_AbortCheckin() As ServiceResult Implements IPMHostService.TV_AbortCheckin
        Try
            Dim ret As New ServiceResult

            If _TInfo Is Nothing Then
                ret.ResultCode = ERROR_BAD_SESSION
                ret.ResultMessage = "今は受付できません。"

                Logger.Write("AbortCheckin")
                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim wdata As New Dictionary(Of String, String)

            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)

            WriteXml(FID_TV_ABORT, "AbortCheckin", wdata)

            Logger.Write("AbortCheckin({0})", _TInfo.TerminalID)

            If Not WaitForAccept(FID_TV_ABORT) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New ServiceResult With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Answered from RoomManager without a file exchange.
    ''' </summary>
    Public Function GetBusinessDate() As Date Implements IPMHostService.GetBusinessDate
        Return RoomManager.GetBusinessDate()
    End Function

    ''' <summary>
    ''' Requests a receipt document for a slip number. It returns the document's number, tax, bath
    ''' tax, addressee, proviso and corporate name lines.
    ''' </summary>
    Public Function RequestIssueRyoshusho(ByVal slipno As Integer) As RyoshushoInfo Implements IPMHostService.RequestIssueRyoshusho
        Try
            Dim ret As New RyoshushoInfo

            Dim wdata As New Dictionary(Of String, String)
            wdata.Add("TerminalID", _TInfo.TerminalID.ToString)
            wdata.Add("SlipNo", slipno.ToString)

            WriteXml(FID_RYOSHUSHO, "RequestIssueRyoshusho", wdata)

            ' Terminal ID and the 8-digit slip number are logged back to back, so terminal 3 and
            ' slip 42 log as 300000042.
            Logger.Write("RequestIssueRyoshusho({0}{1})", _TInfo.TerminalID, slipno.ToString("D8"))

            If Not WaitForAccept(FID_RYOSHUSHO) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に応答しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            Dim rmsg As String = ""
            Dim rdata As Dictionary(Of String, String) = Nothing
            Dim rdatalist As List(Of Dictionary(Of String, String)) = Nothing
            Dim rstate As Integer

            If Not ReadResult(rstate, rmsg, rdata, rdatalist) Then
                ret.ResultCode = ERROR_OPERATION_TIMEOUT
                ret.ResultMessage = "時間内に処理が完了しませんでした。"

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            If rstate <> 0 Then
                ret.ResultCode = rstate
                ret.ResultMessage = rmsg

                Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

                Return ret
            End If

            ReadRyoshushoInfo(rdata, ret)

            ret.ResultCode = 0
            ret.ResultMessage = "処理が完了しました。"

            Logger.Write("  Result=({0}, {1})", ret.ResultCode, ret.ResultMessage)

            Return ret
        Catch ex As Exception
            Logger.Write(ex.ToString)
            Logger.Write("  Result=({0}, {1})", ERROR_FILE_UNDEFINED, "PMHost内部例外")
            Return New RyoshushoInfo With {.ResultCode = ERROR_FILE_UNDEFINED, .ResultMessage = "PMHost内部例外"}
        End Try
    End Function

    ''' <summary>
    ''' Every field is read through TryGet helpers with a fallback. The dump and rethrow run only if
    ''' one of these reads throws.
    ''' </summary>
    Private Shared Sub ReadRyoshushoInfo(ByVal retdata As Dictionary(Of String, String), ByRef ret As RyoshushoInfo)
        Try
            ret.RyoshushoNo = retdata.TryGetInt("RyoshushoNo", 0)
            ret.TaxAmount = retdata.TryGetInt("TaxAmount", 0)
            ret.TotalBathTax = retdata.TryGetInt("BathTax", 0)

            ret.ToName = retdata.TryGetString("ToName", Nothing)
            ret.Proviso = retdata.TryGetString("Proviso", Nothing)
            ret.CorpName1 = retdata.TryGetString("CorpName1", Nothing)
            ret.CorpName2 = retdata.TryGetString("CorpName2", Nothing)
            ret.CorpName3 = retdata.TryGetString("CorpName3", Nothing)
            ret.CorpName4 = retdata.TryGetString("CorpName4", Nothing)
        Catch ex As Exception
            If retdata IsNot Nothing Then
                Logger.Write("Data Dump:")
                For Each key In retdata.Keys
                    Logger.Write("  {0}={1}", key, retdata.Item(key))
                Next
            End If
            Throw
        End Try
    End Sub

End Class
