' Handles terminal requests (coupon check, check-in, join, leave, room status, item lookup) by
' exchanging XML files with another process in the configured work folder. Each public operation
' builds a dictionary of fields and calls WriteXml, which writes {code}{terminal:000}.xml.
' WaitForAccept then polls for the matching .acc acknowledgement, and ReadResult polls for
' ret{terminal:000}.xml, parses /OrderResult into dictionaries and attaches the receipt texts.
' DeleteResultFile and DeleteReceiptFile clear a terminal's exchange files before each request and
' after most finished exchanges. File names depend only on the command code and the terminal
' number, so one terminal's requests must not overlap.
Imports System.Xml
Imports System.ServiceModel
Imports System.Threading
Imports System.IO
Imports CounterHost

''' <summary>
''' UseSynchronizationContext:=False keeps operations off any UI synchronization context, so the
''' blocking Thread.Sleep polls below run on service threads. IncludeExceptionDetailInFaults sends
''' exception details back in the fault, which is what a client sees when CheckCoupon, Checkin,
''' JoinCheckin or LeaveCheckout let an exception escape, since none of them has a catch.
''' </summary>
<ServiceBehavior(UseSynchronizationContext:=False, IncludeExceptionDetailInFaults:=True)>
Public Class AlreLorService
    Implements IGHHostService
    Dim _MasterDate As Date
    Dim _Occupied As Boolean
    ''' <summary>
    ''' ErrorCode values set on results. Zero means success, and a non-zero host ResultCode is
    ''' returned unchanged, so these constants share the field with the host's own codes.
    ''' </summary>
    Const ERROR_UNREGISTERED_CARD As Integer = 1
    Const ERROR_ROOM_UNAVAILABLE As Integer = 2
    Public Const ERROR_OPERATION_TIMEOUT As Integer = 3
    Const ERROR_INVALID_CARD As Integer = 4
    Const ERROR_OES_ERROR As Integer = 5
    Const ERROR_COUPON_ERROR As Integer = 6
    Const ERROR_LOCKED As Integer = 7
    Const ERROR_BAD_CARD As Integer = 8
    Const ERROR_BAD_SESSION As Integer = 9
    Const ERROR_RENTALITEM_EXISTS As Integer = 11
    Const ERROR_REQUIRED As Integer = 12
    Const ERROR_MEMBER_ALREADY As Integer = 20
    Const ERROR_ORDER_INVALID_DETAIL As Integer = 30
    Const ERROR_UNREGISTERED_TABLE As Integer = 31
    Const ERROR_FILE_UNDEFINED As Integer = 100
    Const ERROR_FILE_UNAVAILABLE As Integer = 101
    '-----
    Const FID_COUPON As String = "ccp"
    Const FID_CHECKIN As String = "cic"
    Const FID_JOINCI As String = "cij"
    Const FID_CHECKOUT As String = "coc"
    Const FID_LEAVECO As String = "col"
    Const FID_GETROOMINFO As String = "gri"
    Const FID_GETITEM As String = "gim"

    ''' <summary>
    ''' Three-letter prefixes of every exchange file, joined with spaces so DeleteResultFile can
    ''' test a name's first three characters with IndexOf; "ret" covers the result file. The
    ''' temporary "_xxx" names written by WriteXml begin with an underscore, which appears nowhere
    ''' in this string, so they never match.
    ''' </summary>
    Shared AllTypes As String = String.Join(" ", New String() {FID_COUPON, FID_CHECKIN, FID_CHECKOUT, FID_JOINCI, FID_GETITEM, FID_LEAVECO, FID_GETROOMINFO, "ret"})

    ''' <summary>
    ''' RTM 受付開始通知待ち
    ''' </summary>
    Private Function WaitForAccept(cmd As String, terminalID As Integer) As Boolean
        ' The other side acknowledges a request by creating {cmd}{terminal:000}.acc; this returns
        ' True as soon as that file exists and gives up after 30 seconds.
        Dim deadline As DateTime = DateTime.Now
        deadline = deadline.AddSeconds(30)
        Dim endtime As Long = deadline.Ticks

        Do Until (DateTime.Now.Ticks > endtime)
            ' For example, cmd "cic" and terminal 7 poll for "cic007.acc" every 100 ms.
            If File.Exists(IO.Path.Combine(My.MySettings.Default.WorkPath, String.Format("{0}{1:000}.acc", cmd, terminalID))) Then
                Return True
            End If
            Thread.Sleep(100)
        Loop

        ' WaitForAcceptタイムアウト
        Logger.WriteTrace("DEBUG", "WaitForAccept({0}, {1}) timeout", terminalID, cmd)
        ' On timeout the terminal's request, acknowledgement, result and receipt files are removed
        ' before the caller reports ERROR_OPERATION_TIMEOUT, so they are not left for the next
        ' request.
        DeleteResultFile(terminalID)
        DeleteReceiptFile(terminalID)

        Return False

    End Function

    ''' <summary>
    ''' RTM 結果通知結果読み込み
    ''' </summary>
    Private Function ReadResult(ByRef status As Integer, ByRef msg As String, terminalID As Integer, ByRef data As Dictionary(Of String, String), Optional ByRef datalist As List(Of Dictionary(Of String, String)) = Nothing, Optional roomNo As String = "") As Boolean

        ' Fills status from ResultCode, msg from the trimmed Description, and data (and datalist,
        ' for per-room replies) from /OrderResult/Data. It returns False with status 8000 when the
        ' file never appears within 60 seconds, and with 9000 on the no-document branch. A missing
        ' ResultCode or Description element, or a non-integer code, throws out of this method.
        Logger.WriteTrace("DEBUG", "ReadResult")
        Dim deadline As DateTime = DateTime.Now
        deadline = deadline.AddSeconds(60)
        Dim endtime As Long = deadline.Ticks
        Dim filename As String = Path.Combine(My.MySettings.Default.WorkPath, String.Format("ret{0:000}.xml", terminalID))
        Dim found As Boolean = False
        Do Until (Date.Now.Ticks > endtime)
            If File.Exists(filename) Then
                found = True
                Exit Do
            End If
            Thread.Sleep(100)
        Loop
        If found Then
            Dim xmlDoc As New XmlDocument
            Dim retrycount As Integer = 20
            ' The file is opened with FileShare.ReadWrite so the open does not fail merely because
            ' another process still has it open for writing. Up to 20 attempts, with 19 pauses of
            ' 200 ms between them, absorb a file that is still locked or half-written, and the
            ' 20th failure is rethrown to the caller.
            For retry As Integer = 1 To retrycount
                Try
                    Dim hFile = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    xmlDoc.Load(hFile)
                    hFile.Close()
                    Logger.WriteTrace("DEBUG", "response XML[{0}]", xmlDoc.OuterXml)
                    Dim sBuf As String = File.ReadAllText(filename)
                    If retry > 1 Then
                        Logger.WriteTrace("DEBUG", "Retried ReadResult({0}/{1}) {2}", retry, retrycount, filename)
                    End If
                    Exit For
                Catch ex As Exception
                    ' Only on the first failure, the processes holding the file are listed through
                    ' RestartManager to help diagnose the lock. Any error from that lookup is
                    ' logged and does not stop the retries.
                    If retry = 1 Then
                        Try
                            For Each proc In RestartManager.EnumerateProcessesUsingFiles(New String() {filename})
                                If Not proc Is Nothing Then
                                    Logger.WriteTrace("DEBUG", "{0} is using by {1}(PID:{2})", filename, proc.ProcessName, proc.Id)
                                    proc.Dispose()
                                End If
                            Next
                        Catch ex2 As Exception
                            Logger.WriteTrace("ERR", ex2.Message)
                            Exit Try
                        End Try
                    End If
                    If retry = retrycount Then
                        Throw ex
                    End If
                    System.Threading.Thread.Sleep(200)
                End Try
            Next
            ' Parses the loaded document; the Else path sets status 9000, sets data to Nothing and
            ' deletes the terminal's files.
            If (Not xmlDoc.SelectSingleNode("/") Is Nothing) Then
                status = Integer.Parse(xmlDoc.SelectSingleNode("/OrderResult/ResultCode").InnerText)
                msg = xmlDoc.SelectSingleNode("/OrderResult/Description").InnerText.Trim
                Dim node_time As XmlNode = xmlDoc.SelectSingleNode("/OrderResult/ProcessedTime")
                Dim node_file As XmlNode = xmlDoc.SelectSingleNode("/OrderResult/ProcessedFile")
                If (Not node_file Is Nothing) Then
                    Logger.WriteTrace("DEBUG", "ReadResult({0}, {1}, {2}, data={3}:{4})", terminalID, node_time.InnerText.Trim(), node_file.InnerText.Trim, status, msg)
                Else
                    Logger.WriteTrace("DEBUG", "ReadResult({0}, data={1}:{2})", terminalID, status, msg)
                End If

                ' Data comes in one of two shapes: per-room children Room0001 to Room9999, or
                ' plain fields directly under Data. Any Room element selects the first shape, and
                ' the scan costs up to 9999 XPath queries when there are none.
                Dim hasRoomElements As Boolean = False
                For roomIndex As Integer = 1 To 9999
                    If xmlDoc.SelectSingleNode("/OrderResult/Data/Room" + roomIndex.ToString("D4")) IsNot Nothing Then
                        hasRoomElements = True
                        Exit For
                    End If
                Next

                If hasRoomElements Then
                    datalist = New List(Of Dictionary(Of String, String))
                    ' Each Room element that is present becomes its own dictionary with an added
                    ' RoomNumber key holding the four-digit index; for example, Room0003 yields
                    ' RoomNumber "0003". data is left pointing at the last room's dictionary,
                    ' which the ReceptionQR checks below inspect. A child named RoomNumber, or any
                    ' repeated child name, makes Add throw.
                    For roomIndex As Integer = 1 To 9999

                        If xmlDoc.SelectSingleNode("/OrderResult/Data/Room" + roomIndex.ToString("D4")) IsNot Nothing Then

                            Dim under As XmlNode = xmlDoc.SelectSingleNode("/OrderResult/Data/Room" + roomIndex.ToString("D4"))
                            data = New Dictionary(Of String, String)
                            If Not under Is Nothing Then
                                data.Add("RoomNumber", roomIndex.ToString("D4"))
                                For Each node As XmlNode In under.ChildNodes
                                    data.Add(node.Name, node.InnerText)
                                Next
                            End If
                            datalist.Add(data)
                        End If

                    Next
                Else
                    ' Without room elements, the Data children map element name to text. A missing
                    ' Data element leaves data as an empty dictionary rather than Nothing, and
                    ' repeated names throw here too.
                    Dim under As XmlNode = xmlDoc.SelectSingleNode("/OrderResult/Data")
                    data = New Dictionary(Of String, String)
                    If Not under Is Nothing Then
                        For Each node As XmlNode In under.ChildNodes
                            data.Add(node.Name, node.InnerText)
                        Next
                    End If
                End If

                ' A ReceptionQR field means receipt texts exist.
                ' ReceptionReceipt1_{terminal:D3}.txt is read as Shift_JIS, each line gets five
                ' leading spaces and a CRLF, and the whole text is Base64-encoded from its
                ' Shift_JIS bytes. For example, the line "AB" becomes "     AB" plus CRLF before
                ' encoding. A read failure is only logged, so the key is then absent and callers
                ' fall back to "".
                If data.ContainsKey("ReceptionQR") Then
                    Try
                        Dim objSR As System.IO.StreamReader = New System.IO.StreamReader(My.MySettings.Default.WorkPath + "\ReceptionReceipt1_" + terminalID.ToString("D3") + ".txt", System.Text.Encoding.GetEncoding("shift_jis"))
                        Dim sFilesText As String = ""
                        Dim sBuf As String = ""
                        Do Until objSR.EndOfStream
                            sBuf = objSR.ReadLine()
                            sFilesText += Space(5) + sBuf + vbCrLf     ' 冒頭に空白を挿入
                        Loop
                        objSR.Close()
                        ' The indexer adds or overwrites, unlike Add, so a host field with this
                        ' same name is replaced by the file contents.
                        data("ReceptionPrePrintData") = Convert.ToBase64String(System.Text.Encoding.GetEncoding("shift_jis").GetBytes(sFilesText))
                    Catch ex As Exception
                        Logger.WriteTrace("ERR", "ReceptionPrePrintData set error:{0}", ex)
                    End Try
                End If

                ' Same handling for the second receipt file, stored as ReceptionAfterPrintData.
                If data.ContainsKey("ReceptionQR") Then
                    Try
                        Dim objSR As System.IO.StreamReader = New System.IO.StreamReader(My.MySettings.Default.WorkPath + "\ReceptionReceipt2_" + terminalID.ToString("D3") + ".txt", System.Text.Encoding.GetEncoding("shift_jis"))
                        Dim sFilesText As String = ""
                        Dim sBuf As String = ""
                        Do Until objSR.EndOfStream
                            sBuf = objSR.ReadLine()
                            sFilesText += Space(5) + sBuf + vbCrLf     ' 冒頭に空白を挿入
                        Loop
                        objSR.Close()
                        data("ReceptionAfterPrintData") = Convert.ToBase64String(System.Text.Encoding.GetEncoding("shift_jis").GetBytes(sFilesText))
                    Catch ex As Exception
                        Logger.WriteTrace("ERR", "ReceptionAfterPrintData set error:{0}", ex)
                    End Try
                End If

                '-----
                ' OES に伝送したファイルを削除する
                DeleteResultFile(terminalID)
                ' The receipt files are deleted only after both have been read above, so their
                ' Base64 text is already in data.
                DeleteReceiptFile(terminalID)
                Return True
            Else
                status = 9000
                msg = "処理結果を取得できません。"
                data = Nothing
                DeleteResultFile(terminalID)
                DeleteReceiptFile(terminalID)
                Return False
            End If
        Else
            ' On this timeout path the terminal's files are left in place; the next WriteXml for
            ' the terminal clears them.
            status = 8000
            msg = "処理が時間内に完了しませんでした。"
            Return False
        End If

    End Function

    ''' <summary>
    ''' RTM 伝文ファイル書き込み
    ''' </summary>
    Private Sub WriteXml(filename As String, rootname As String, data As Dictionary(Of String, String))

        ' Writes data as a rootname element with one child element per dictionary entry, in
        ' enumeration order. The terminal number comes from data("TerminalID"); if it is missing
        ' or not an integer, the error is logged and 0 is used, so the files are named ...000.xml.
        Dim writer As XmlTextWriter = Nothing
        Dim terminalID As Integer = 0
        Try
            terminalID = CType(data("TerminalID"), Integer)
        Catch ex As Exception
            Logger.WriteTrace("ERR", "WriteXml terminalID error:{0}", ex)
        End Try
        ' Clearing the terminal's earlier request, .acc and ret files first keeps a stale
        ' acknowledgement or result from being taken as the answer to this request. It also frees
        ' the final name for the File.Move below, which fails if the target already exists.
        DeleteResultFile(terminalID)
        DeleteReceiptFile(terminalID)
        Try
            ' The document is written under an underscore-prefixed name and renamed only after the
            ' writer is closed, so the final {code}{terminal:000}.xml name appears only with
            ' complete content.
            writer = New XmlTextWriter(Path.Combine(My.MySettings.Default.WorkPath, String.Format("_{0}{1:000}.xml", filename, terminalID)), Text.Encoding.UTF8)
            writer.WriteStartDocument()
            writer.WriteStartElement(rootname)
            For Each key In data.Keys
                writer.WriteStartElement(key)
                writer.WriteString(data(key))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        Finally
            If Not writer Is Nothing Then
                writer.Close()
            End If
        End Try
        File.Move(Path.Combine(My.MySettings.Default.WorkPath, String.Format("_{0}{1:000}.xml", filename, terminalID)), Path.Combine(My.MySettings.Default.WorkPath, String.Format("{0}{1:000}.xml", filename, terminalID)))
        Dim sBuf As String = File.ReadAllText(Path.Combine(My.MySettings.Default.WorkPath, String.Format("{0}{1:000}.xml", filename, terminalID)))
    End Sub

    ''' <summary>
    ''' Deletes each .xml or .acc file in the work folder whose first three letters are found in
    ''' AllTypes and whose next three characters convert to terminalID; for terminal 7 that matches
    ''' cic007.acc and ret007.xml. Matching names are expected to have at least six characters with
    ''' digits in positions four to six, because Substring and CType throw otherwise.
    ''' </summary>
    Private Sub DeleteResultFile(terminalID As Integer)
        For Each fi In New IO.DirectoryInfo(My.MySettings.Default.WorkPath).GetFiles
            If (fi.Extension.ToLower = ".xml") OrElse (fi.Extension.ToLower = ".acc") Then
                If (AllTypes.IndexOf(fi.Name.Substring(0, 3).ToLower) >= 0) AndAlso (CType(fi.Name.Substring(3, 3), Integer) = terminalID) Then
                    Dim retry As Integer, retrycount As Integer = 5
                    ' Each attempt waits 200 ms and then deletes, for up to five attempts. Exit
                    ' For on success leaves retry at 5 or less, so retry above retrycount after
                    ' the loop means every attempt failed; that is logged and otherwise ignored.
                    For retry = 1 To retrycount
                        Try
                            Thread.Sleep(TimeSpan.FromMilliseconds(200))
                            fi.Delete()
                            If retry > 1 Then
                                Logger.WriteTrace("DEBUG", "  Retry Success")
                            End If
                        Catch ex2 As Exception
                            Logger.WriteTrace("DEBUG", "DeleteResultFile({0}, {1}/{2}, {3})", fi.Name, retry, retrycount, ex2.Message)
                            Continue For
                        End Try
                        Exit For
                    Next
                    If retry > retrycount Then
                        Logger.WriteTrace("DEBUG", "  Retry Error")
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes only this terminal's two receipt files, ReceptionReceipt1_ and ReceptionReceipt2_
    ''' with the three-digit terminal number, matched case-insensitively. It uses the same
    ''' five-attempt retry as DeleteResultFile and logs failures under that same label.
    ''' </summary>
    Private Sub DeleteReceiptFile(terminalID As Integer)
        For Each fi In New IO.DirectoryInfo(My.MySettings.Default.WorkPath).GetFiles
            If (fi.Extension.ToLower = ".txt") Then
                ' この端末の受付レシート 2 つ
                If (fi.Name.ToLower = String.Format("receptionreceipt1_{0:000}.txt", terminalID)) OrElse (fi.Name.ToLower = String.Format("receptionreceipt2_{0:000}.txt", terminalID)) Then
                    Dim retry As Integer, retrycount As Integer = 5
                    For retry = 1 To retrycount
                        Try
                            Thread.Sleep(TimeSpan.FromMilliseconds(200))
                            fi.Delete()
                            If retry > 1 Then
                                Logger.WriteTrace("DEBUG", "  Retry Success")
                            End If
                        Catch ex2 As Exception
                            Logger.WriteTrace("DEBUG", "DeleteResultFile({0}, {1}/{2}, {3})", fi.Name, retry, retrycount, ex2.Message)
                            Continue For
                        End Try
                        Exit For
                    Next
                    If retry > retrycount Then
                        Logger.WriteTrace("DEBUG", "  Retry Error")
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends TerminalID, CouponQR and MemberCode as a ValidateCoupon request. On host status 0 it
    ''' returns CouponCode and CouponName; on any other status it returns the host's code and
    ''' message. ERROR_OPERATION_TIMEOUT is returned when no acknowledgement or no result arrives.
    ''' </summary>
    Public Function CheckCoupon(info As CouponInfo) As CouponResult Implements IGHHostService.CheckCoupon

        Dim result As New CouponResult

        Dim data As New Dictionary(Of String, String)
        data.Add("TerminalID", info.TerminalID)
        data.Add("CouponQR", info.CouponQR)
        data.Add("MemberCode", info.MemberCode)
        WriteXml(FID_COUPON, "ValidateCoupon", data)
        Logger.WriteTrace("DEBUG", "Checkin MemberCode[{0}]", info.MemberCode)
        Dim status As Integer
        If Not WaitForAccept(FID_COUPON, info.TerminalID) Then
            result.ErrorCode = ERROR_OPERATION_TIMEOUT
            result.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim msg As String = ""
            Dim data_fromHost As Dictionary(Of String, String) = Nothing
            ' A False return from ReadResult, whether for a missing file or a missing document, is
            ' reported as a timeout, whatever status and msg ReadResult set.
            If ReadResult(status, msg, info.TerminalID, data_fromHost) Then
                If status = 0 Then
                    Dim code As Integer = 0
                    Dim name As String = ""
                    result.ErrorCode = 0
                    result.ErrorMessage = ""
                    ' code is an Integer passed where TryGetValue expects a String, so VB passes a
                    ' temporary and converts it back. A missing key gives 0, while a non-numeric
                    ' CouponCode throws InvalidCastException out of this method.
                    result.CouponCode = If(data_fromHost.TryGetValue("CouponCode", code), code, 0)
                    result.CouponName = If(data_fromHost.TryGetValue("CouponName", name), name, "")
                Else
                    result.ErrorCode = status
                    result.ErrorMessage = msg
                End If
            Else
                result.ErrorCode = ERROR_OPERATION_TIMEOUT
                result.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", result.ErrorCode, result.ErrorMessage)
        Return result

    End Function
    ''' <summary>
    ''' Sends member, per-type counts, course, coupon, item and reservation fields as a CheckIn
    ''' request. On success it returns the two Base64 receipt texts that ReadResult attached, each
    ''' "" when absent, and ReceptionQR with "@" prepended only when the host sent one. Error
    ''' mapping matches CheckCoupon.
    ''' </summary>
    Public Function Checkin(info As CheckinInfo) As CheckinResult Implements IGHHostService.Checkin

        Dim result As New CheckinResult
        Dim data As New Dictionary(Of String, String)
        data.Add("TerminalID", info.TerminalID.ToString)
        data.Add("RoomNumber", info.RoomNumber.ToString)
        data.Add("MemberCode", info.MemberCode)
        data.Add("MemberName", info.MemberName)
        data.Add("MemberType", info.MemberType)
        data.Add("Underage", info.Underage)
        data.Add("UsageMinutes", info.UsageMinutes.ToString)
        data.Add("Type1Number", info.Type1Number.ToString)
        data.Add("Type2Number", info.Type2Number.ToString)
        data.Add("Type3Number", info.Type3Number.ToString)
        data.Add("Type4Number", info.Type4Number.ToString)
        data.Add("Course", info.Course.ToString)
        data.Add("CouponCode", info.CouponCode)
        data.Add("CouponID", info.CouponID)
        data.Add("AycdItemCode", info.AycdItemCode)
        data.Add("AycdNumber", info.AycdNumber.ToString)
        data.Add("ReservationID", info.ReservationID)
        data.Add("PhoneNumber", info.PhoneNumber)

        WriteXml(FID_CHECKIN, "CheckIn", data)
        Logger.WriteTrace("DEBUG", "Checkin RoomNumber[{0}]", info.RoomNumber)
        Dim status As Integer
        If Not WaitForAccept(FID_CHECKIN, info.TerminalID) Then
            result.ErrorCode = ERROR_OPERATION_TIMEOUT
            result.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim msg As String = ""
            Dim data_fromHost As Dictionary(Of String, String) = Nothing
            If ReadResult(status, msg, info.TerminalID, data_fromHost) Then
                If status = 0 Then
                    Dim bufStr As String = ""
                    result.ErrorCode = 0
                    result.ErrorMessage = ""
                    result.ReceptionPrePrintData = If(data_fromHost.TryGetValue("ReceptionPrePrintData", bufStr), bufStr, "")
                    result.ReceptionAfterPrintData = If(data_fromHost.TryGetValue("ReceptionAfterPrintData", bufStr), bufStr, "")
                    result.ReceptionQR = If(data_fromHost.TryGetValue("ReceptionQR", bufStr), "@" & bufStr, "")
                Else
                    result.ErrorCode = status
                    result.ErrorMessage = msg
                End If
            Else
                result.ErrorCode = ERROR_OPERATION_TIMEOUT
                result.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", result.ErrorCode, result.ErrorMessage)
        Return result
    End Function

    ''' <summary>
    ''' Same exchange and result fields as Checkin, for a Join request carrying the room, per-type
    ''' counts and item fields. It has no Implements clause, so this class does not bind it to an
    ''' IGHHostService operation.
    ''' </summary>
    Public Function JoinCheckin(info As JoinCheckinInfo) As JoinCheckinResult

        Dim result As New JoinCheckinResult
        Dim data As New Dictionary(Of String, String)
        data.Add("TerminalID", info.TerminalID.ToString)
        data.Add("RoomNumber", info.RoomNumber.ToString)
        data.Add("Type1Number", info.Type1Number.ToString)
        data.Add("Type2Number", info.Type2Number.ToString)
        data.Add("Type3Number", info.Type3Number.ToString)
        data.Add("Type4Number", info.Type4Number.ToString)
        data.Add("AycdItemCode", info.AycdItemCode)
        data.Add("AycdNumber", info.AycdNumber.ToString)

        WriteXml(FID_JOINCI, "Join", data)
        Logger.WriteTrace("DEBUG", "JoinCheckin RoomNumber[{0}]", info.RoomNumber)
        Dim status As Integer
        If Not WaitForAccept(FID_JOINCI, info.TerminalID) Then
            result.ErrorCode = ERROR_OPERATION_TIMEOUT
            result.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim msg As String = ""
            Dim data_fromHost As Dictionary(Of String, String) = Nothing
            If ReadResult(status, msg, info.TerminalID, data_fromHost) Then
                If status = 0 Then
                    Dim bufStr As String = ""
                    result.ErrorCode = 0
                    result.ErrorMessage = ""
                    result.ReceptionPrePrintData = If(data_fromHost.TryGetValue("ReceptionPrePrintData", bufStr), bufStr, "")
                    result.ReceptionAfterPrintData = If(data_fromHost.TryGetValue("ReceptionAfterPrintData", bufStr), bufStr, "")
                    result.ReceptionQR = If(data_fromHost.TryGetValue("ReceptionQR", bufStr), "@" & bufStr, "")
                Else
                    result.ErrorCode = status
                    result.ErrorMessage = msg
                End If
            Else
                result.ErrorCode = ERROR_OPERATION_TIMEOUT
                result.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", result.ErrorCode, result.ErrorMessage)
        Return result
    End Function

    ''' <summary>
    ''' Sends a Leave request with the room and per-type counts, and fills only the error fields,
    ''' using the same mapping as CheckCoupon. It has no Implements clause either.
    ''' </summary>
    Public Function LeaveCheckout(info As LeaveCheckoutInfo) As LeaveCheckoutResult

        Dim result As New LeaveCheckoutResult
        Dim data As New Dictionary(Of String, String)
        data.Add("TerminalID", info.TerminalID.ToString)
        data.Add("RoomNumber", info.RoomNumber.ToString)
        data.Add("Type1Number", info.Type1Number.ToString)
        data.Add("Type2Number", info.Type2Number.ToString)
        data.Add("Type3Number", info.Type3Number.ToString)
        data.Add("Type4Number", info.Type4Number.ToString)

        WriteXml(FID_LEAVECO, "Leave", data)
        Logger.WriteTrace("DEBUG", "LeaveCheckout RoomNumber[{0}]", info.RoomNumber)
        Dim status As Integer
        If Not WaitForAccept(FID_LEAVECO, info.TerminalID) Then
            result.ErrorCode = ERROR_OPERATION_TIMEOUT
            result.ErrorMessage = "時間内に応答しませんでした。"
        Else
            Dim msg As String = ""
            Dim data_fromHost As Dictionary(Of String, String) = Nothing
            If ReadResult(status, msg, info.TerminalID, data_fromHost) Then
                If status = 0 Then
                    result.ErrorCode = 0
                    result.ErrorMessage = ""
                Else
                    result.ErrorCode = status
                    result.ErrorMessage = msg
                End If
            Else
                result.ErrorCode = ERROR_OPERATION_TIMEOUT
                result.ErrorMessage = "時間内に処理が完了しませんでした。"
            End If
        End If
        Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", result.ErrorCode, result.ErrorMessage)
        Return result
    End Function

    ''' <summary>
    ''' Returns the server's local clock.
    ''' </summary>
    Public Function GetCurrentTime() As Date Implements IGHHostService.GetCurrentTime
        Return DateTime.Now
    End Function

    ''' <summary>
    ''' Requests the status of info.RoomNumber. A reply with Room elements produces one
    ''' RoomInfoResult per element, numbered from the element name; a flat reply produces a single
    ''' item carrying the requested room number. Any exception, including a non-numeric Status or
    ''' count, is caught and returned as ERROR_FILE_UNDEFINED with the host name and an
    ''' internal-exception message, instead of propagating.
    ''' </summary>
    Public Function GetRoomInfo(info As RoomInfo) As RoomInfoList Implements IGHHostService.GetRoomInfo
        Dim result As New RoomInfoList
        result.RoomInfos = New List(Of RoomInfoResult)
        Try
            Dim data_toHost As New Dictionary(Of String, String)
            data_toHost.Add("TerminalID", info.TerminalID)
            data_toHost.Add("RoomNumber", info.RoomNumber)

            WriteXml(FID_GETROOMINFO, "GetRoomStatus", data_toHost)
            Logger.WriteTrace("DEBUG", "GetRoomInfo RoomNumber[{0}]", info.RoomNumber)
            If Not WaitForAccept(FID_GETROOMINFO, info.TerminalID) Then
                result.ErrorCode = ERROR_OPERATION_TIMEOUT
                result.ErrorMessage = "時間内に応答しませんでした。"
            Else
                Dim status As Integer = 0
                Dim msg As String = ""
                Dim data_fromHost As Dictionary(Of String, String) = Nothing
                ' The list starts empty so that Count = 0 identifies a flat reply; ReadResult
                ' replaces it only when room elements exist.
                Dim datalist As List(Of Dictionary(Of String, String)) = New List(Of Dictionary(Of String, String))
                If ReadResult(status, msg, info.TerminalID, data_fromHost, datalist, info.RoomNumber) Then
                    If status = 0 Then
                        Dim intValue As Integer = 0
                        Dim buffStr As String = ""
                        result.ErrorCode = 0
                        result.ErrorMessage = ""


                        '-----
                        If datalist.Count = 0 Then
                            Dim RoomInfoItem As New RoomInfoResult
                            RoomInfoItem.RoomNumber = info.RoomNumber
                            RoomInfoItem.Status = If(data_fromHost.TryGetValue("Status", intValue), intValue, 0)
                            ' Host times arrive as 12 digits, from year to minute, and appending
                            ' "00" for seconds gives the 14 digits StrToDate needs. Any other
                            ' length yields the year-1 placeholder, which absent fields also
                            ' receive directly.
                            RoomInfoItem.EntryTime = If(data_fromHost.TryGetValue("EntryTime", buffStr), StrToDate(buffStr + "00"), "0001-01-01T00:00:00+09:00")
                            RoomInfoItem.UsageMinutes = If(data_fromHost.TryGetValue("UsageMinutes", intValue), intValue, 0)
                            RoomInfoItem.ExitTime = If(data_fromHost.TryGetValue("ExitTime", buffStr), StrToDate(buffStr + "00"), "0001-01-01T00:00:00+09:00")
                            RoomInfoItem.Type1Number = If(data_fromHost.TryGetValue("Type1Number", intValue), intValue, 0)
                            RoomInfoItem.Type2Number = If(data_fromHost.TryGetValue("Type2Number", intValue), intValue, 0)
                            RoomInfoItem.Type3Number = If(data_fromHost.TryGetValue("Type3Number", intValue), intValue, 0)
                            RoomInfoItem.Type4Number = If(data_fromHost.TryGetValue("Type4Number", intValue), intValue, 0)
                            RoomInfoItem.Course = If(data_fromHost.TryGetValue("Course", intValue), intValue, 0)
                            RoomInfoItem.AycdType = If(data_fromHost.TryGetValue("AycdType", buffStr), buffStr, 0)
                            If (data_fromHost.TryGetValue("AycdEndTime", buffStr)) Then
                                RoomInfoItem.AycdEndTime = StrToDate(buffStr + "00")
                            Else
                                RoomInfoItem.AycdEndTime = "0001-01-01T00:00:00+09:00"
                            End If
                            result.RoomInfos.Add(RoomInfoItem)

                        Else
                            For Each dl In datalist
                                Dim RoomInfoItem As New RoomInfoResult
                                ' "0000" is only a fallback, since ReadResult adds a RoomNumber
                                ' key to every room dictionary it builds.
                                RoomInfoItem.RoomNumber = If(dl.TryGetValue("RoomNumber", buffStr), buffStr, "0000")
                                RoomInfoItem.Status = If(dl.TryGetValue("Status", intValue), intValue, 0)
                                RoomInfoItem.EntryTime = If(dl.TryGetValue("EntryTime", buffStr), StrToDate(buffStr + "00"), "0001-01-01T00:00:00+09:00")
                                RoomInfoItem.UsageMinutes = If(dl.TryGetValue("UsageMinutes", intValue), intValue, 0)
                                RoomInfoItem.ExitTime = If(dl.TryGetValue("ExitTime", buffStr), StrToDate(buffStr + "00"), "0001-01-01T00:00:00+09:00")
                                RoomInfoItem.Type1Number = If(dl.TryGetValue("Type1Number", intValue), intValue, 0)
                                RoomInfoItem.Type2Number = If(dl.TryGetValue("Type2Number", intValue), intValue, 0)
                                RoomInfoItem.Type3Number = If(dl.TryGetValue("Type3Number", intValue), intValue, 0)
                                RoomInfoItem.Type4Number = If(dl.TryGetValue("Type4Number", intValue), intValue, 0)
                                RoomInfoItem.Course = If(dl.TryGetValue("Course", intValue), intValue, 0)
                                RoomInfoItem.AycdType = If(dl.TryGetValue("AycdType", buffStr), buffStr, 0)
                                If (dl.TryGetValue("AycdEndTime", buffStr)) Then
                                    RoomInfoItem.AycdEndTime = StrToDate(buffStr + "00")
                                Else
                                    RoomInfoItem.AycdEndTime = "0001-01-01T00:00:00+09:00"
                                End If
                                result.RoomInfos.Add(RoomInfoItem)
                            Next
                        End If
                        '-----

                    Else
                        result.ErrorCode = status
                        result.ErrorMessage = msg
                    End If
                Else
                    result.ErrorCode = ERROR_OPERATION_TIMEOUT
                    result.ErrorMessage = "時間内に処理が完了しませんでした。"
                End If
            End If
            Logger.WriteTrace("DEBUG", "  Result=({0}, {1})", result.ErrorCode, result.ErrorMessage)
        Catch ex As Exception
            Logger.WriteTrace("ERR", ex.ToString)
            Logger.WriteTrace("ERR", "  Result=({0}, {1})", ERROR_FILE_UNDEFINED, MainWindow.HOST_NAME + "内部例外")
            Return New RoomInfoList With {.ErrorCode = ERROR_FILE_UNDEFINED, .ErrorMessage = MainWindow.HOST_NAME + "内部例外"}
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Turns YYYYMMDDHHMISS into "YYYY-MM-DDTHH:MI:SS+09:00" with a fixed +09:00 offset, copying
    ''' the characters without checking that they are digits. A value that is not exactly 14
    ''' characters long, or that is all zeros, yields "0001-01-01T00:00:00+09:00".
    ''' </summary>
    Public Function StrToDate(ByVal value As String) As String

        'CheckoutTime,EntryTime,ExitTime
        'YYYYMMDDHHMISS 
        If value.Length <> 14 Then
            Return "0001-01-01T00:00:00+09:00"
        End If


        If value = "00000000000000" Then
            Return "0001-01-01T00:00:00+09:00"
        End If
        Return value.Substring(0, 4) + "-" + value.Substring(4, 2) + "-" + value.Substring(6, 2) + "T" + value.Substring(8, 2) + ":" + value.Substring(10, 2) + ":" + value.Substring(12, 2) + "+09:00"
    End Function

    ''' <summary>
    ''' Looks up one item code. On success it returns ItemCode, ItemName and Price, each falling
    ''' back to 0 when the host omits it. As in GetRoomInfo, any exception becomes
    ''' ERROR_FILE_UNDEFINED.
    ''' </summary>
    Public Function GetItem(info As ItemInfo) As ItemResult Implements IGHHostService.GetItem

        Dim result As New ItemResult
        Try
            Dim data_toHost As New Dictionary(Of String, String)
            data_toHost.Add("TerminalID", info.TerminalID)
            data_toHost.Add("ItemCode", info.ItemCode)

            WriteXml(FID_GETITEM, "GetItem", data_toHost)
            Logger.WriteTrace("DEBUG", "GetItem ItemCode[{0}]", info.ItemCode)
            If Not WaitForAccept(FID_GETITEM, info.TerminalID) Then
                result.ErrorCode = ERROR_OPERATION_TIMEOUT
                result.ErrorMessage = "時間内に応答しませんでした。"
            Else
                Dim status As Integer = 0
                Dim msg As String = ""
                Dim data_fromHost As Dictionary(Of String, String) = Nothing
                If ReadResult(status, msg, info.TerminalID, data_fromHost) Then
                    If status = 0 Then
                        Dim intValue As Integer = 0
                        Dim buffStr As String = ""
                        result.ErrorCode = 0
                        result.ErrorMessage = ""

                        result.ItemCode = If(data_fromHost.TryGetValue("ItemCode", buffStr), buffStr, 0)
                        result.ItemName = If(data_fromHost.TryGetValue("ItemName", buffStr), buffStr, 0)
                        ' Price goes through the same String-to-Integer conversion of the ByRef
                        ' argument, so a non-numeric price throws and is caught below.
                        result.Price = If(data_fromHost.TryGetValue("Price", intValue), intValue, 0)

                    Else
                        result.ErrorCode = status
                        result.ErrorMessage = msg
                    End If
                Else
                    result.ErrorCode = ERROR_OPERATION_TIMEOUT
                    result.ErrorMessage = "時間内に処理が完了しませんでした。"
                End If
            End If
            Logger.WriteTrace("DEBUG", "GetItem  Result=({0}, {1})", result.ErrorCode, result.ErrorMessage)
        Catch ex As Exception
            Logger.WriteTrace("ERR", "GetItem:" + ex.ToString)
            Logger.WriteTrace("ERR", "  Result=({0}, {1})", ERROR_FILE_UNDEFINED, MainWindow.HOST_NAME + "内部例外")
            Return New ItemResult With {.ErrorCode = ERROR_FILE_UNDEFINED, .ErrorMessage = MainWindow.HOST_NAME + "内部例外"}
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Version data comes from MainWindow.GetVersion.
    ''' </summary>
    Public Function GetVersion() As VersionInfo Implements IGHHostService.GetVersion
        Return MainWindow.GetVersion()
    End Function


End Class
