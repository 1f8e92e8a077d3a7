Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' MainWindow と同じ起動 (AlreLorHost) で Server と AlreLorService を開き、
''' 裏の業務システムの代わり (stubs/BackOffice) に作業フォルダで応答させる。
''' 設定 WorkPath / StanbyPort はテストが書く。
''' </summary>
Public Class AlreLorFixture
    Implements IDisposable

    ''' <summary>
    ''' Fixed port, and the only link between the two sides: the constructor writes it into the
    ''' StanbyPort setting before the host starts, and Send builds every URL from it.
    ''' </summary>
    Public Const Port As Integer = 18401
    ''' <summary>
    ''' A new folder for each fixture instance, so files left by an earlier or parallel run are
    ''' never read. It is handed to BackOffice.exe as its argument and deleted with its contents in
    ''' Dispose.
    ''' </summary>
    Public ReadOnly WorkPath As String = Path.Combine(Path.GetTempPath(), "alrelor-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly BackOffice As Process
    Private ReadOnly Host As New AlreLorHost
    Private ReadOnly Client As New HttpClient

    Public Sub New()
        Directory.CreateDirectory(WorkPath)
        ' The back office runs under mono with the work folder as its only argument. Its stdout is
        ' redirected, and the next line keeps that output drained so the child cannot stall on a
        ' full pipe.
        BackOffice = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}""", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BackOffice.exe"), WorkPath)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        BackOffice.BeginOutputReadLine()
        ' The host reads WorkPath again later, not only at start: NoBackOfficeAnswerIs500 points
        ' it at another folder for one request and sees the effect.
        AlreLor.My.MySettings.Default("WorkPath") = WorkPath
        AlreLor.My.MySettings.Default("StanbyPort") = Port.ToString
        ' If the constructor throws, xUnit never calls Dispose. So the back office is killed here
        ' before the error is rethrown, or the process would outlive the test run.
        Try
            Host.Start()
        Catch
            BackOffice.Kill()
            Throw
        End Try
    End Sub

    ''' <summary>JSON を POST して (HTTP ステータス, 応答 JSON) を返す。本文が空なら Nothing</summary>
    Public Function Send(ByVal route As String, ByVal json As String) As Tuple(Of Integer, JObject)
        Dim res = Client.PostAsync("http://127.0.0.1:" & Port & "/" & route, New StringContent(json, Encoding.UTF8)).Result
        ' A leading byte-order mark, if one is left after decoding, is cut off. Then an empty
        ' reply really compares equal to "", and a JSON reply starts at "{".
        Dim body As String = res.Content.ReadAsStringAsync().Result.TrimStart(ChrW(&HFEFF))
        ' DateParseHandling.None keeps values such as entryTime as the text the server sent.
        ' Without it, Json.NET would turn them into DateTime, and CStr would reformat them, so the
        ' "+09:00" checks could not work. An empty body gives Nothing instead of a JObject.
        Return Tuple.Create(CInt(res.StatusCode), If(body = "", Nothing, JsonConvert.DeserializeObject(Of JObject)(body, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})))
    End Function

    ''' <summary>
    ''' Order matters: the host is stopped and the back office has exited before the folder they use
    ''' is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Stop()
        Client.Dispose()
        BackOffice.Kill()
        BackOffice.WaitForExit()
        Directory.Delete(WorkPath, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one AlreLorFixture for the whole class and runs the class's tests one after
''' another, so all tests share a host, a back office and a work folder. The rooms changed by one
''' test (101, 203, 206, 204) are not among those another test reads back, so run order does not
''' matter.
''' </summary>
Public Class ServerTests
    Implements IClassFixture(Of AlreLorFixture)

    Private ReadOnly F As AlreLorFixture

    Public Sub New(ByVal f As AlreLorFixture)
        Me.F = f
    End Sub

    ''' <summary>
    ''' Receipt fields in the replies are base64 of Shift_JIS bytes; this turns one back into text
    ''' for the string checks.
    ''' </summary>
    Private Shared Function Receipt(ByVal b64 As JToken) As String
        Return Encoding.GetEncoding("shift_jis").GetString(Convert.FromBase64String(CStr(b64)))
    End Function

    <Fact>
    Public Sub ValidateCoupon()
        Dim r = F.Send("validateCoupon", "{""terminalID"":7,""couponQR"":""QR-C300"",""memberCode"":""10000101""}")
        Assert.Equal(200, r.Item1)
        ' Compared as a compact string, so the field order and the number types (couponCode 11,
        ' not "11") are checked as well as the values.
        Assert.Equal("{""errorCode"":0,""errorMessage"":"""",""couponCode"":11,""couponName"":""300円引き""}", r.Item2.ToString(Formatting.None))
        ' 期限切れのクーポン
        r = F.Send("validateCoupon", "{""terminalID"":7,""couponQR"":""QR-C999"",""memberCode"":""""}")
        ' An expired coupon still comes back as a normal reply; the failure shows only as
        ' errorCode 6 plus the message.
        Assert.Equal(6, CInt(r.Item2("errorCode")))
        Assert.Equal("このクーポンは使用できません。", CStr(r.Item2("errorMessage")))
    End Sub

    <Fact>
    Public Sub CheckInGivesReceiptsAndQR()
        ' Guest count is the sum of the type fields: 2 + 1 + 0 + 0 = 3, which the after-print
        ' receipt must show as "人数 3".
        Const body As String = "{""terminalID"":8,""roomNumber"":101,""memberCode"":""10000101"",""memberName"":""山田太郎"",""memberType"":1,""underage"":0,""usageMinutes"":0,""type1Number"":2,""type2Number"":1,""type3Number"":0,""type4Number"":0,""course"":1,""couponCode"":10}"
        Dim r = F.Send("checkIn", body)
        Assert.Equal(200, r.Item1)
        Assert.Equal(0, CInt(r.Item2("errorCode")))
        Dim qr As String = CStr(r.Item2("receptionQR"))
        ' Room 101 appears padded to four digits, "0101", after the "@R" prefix.
        Assert.StartsWith("@R0101", qr)
        Assert.StartsWith("     テスト店" & vbCrLf & "     受付票" & vbCrLf & "     101号室" & vbCrLf, Receipt(r.Item2("receptionPrePrintData")))
        ' The receipt prints the QR text without its first character: qr.Substring(1) drops the
        ' "@" that StartsWith has just checked.
        Assert.EndsWith("     人数 3" & vbCrLf & "     " & qr.Substring(1) & vbCrLf, Receipt(r.Item2("receptionAfterPrintData")))
        ' 同じ部屋はもう使用中
        r = F.Send("checkIn", body)
        Assert.Equal(2, CInt(r.Item2("errorCode")))
        ' On failure receptionQR is the empty string, not missing, so CStr gives "".
        Assert.Equal("", CStr(r.Item2("receptionQR")))
    End Sub

    <Fact>
    Public Sub JoinAddsGuests()
        Dim r = F.Send("join", "{""terminalID"":7,""roomNumber"":203,""type1Number"":1,""type2Number"":1,""type3Number"":0,""type4Number"":0}")
        Assert.Equal(0, CInt(r.Item2("errorCode")))
        ' Join adds 1 + 1 = 2 guests, and the receipt must show 5, so room 203 already holds 3 in
        ' the back office's starting data.
        Assert.EndsWith("     人数 5" & vbCrLf & "     " & CStr(r.Item2("receptionQR")).Substring(1) & vbCrLf, Receipt(r.Item2("receptionAfterPrintData")))
        ' 空室には追加できない
        r = F.Send("join", "{""terminalID"":7,""roomNumber"":102,""type1Number"":1,""type2Number"":0,""type3Number"":0,""type4Number"":0}")
        ' errorCode 2 is used both for a room already in use (CheckIn) and for an empty room here.
        Assert.Equal(2, CInt(r.Item2("errorCode")))
    End Sub

    <Fact>
    Public Sub ReadReceiptFilesAreDeleted()
        Dim r = F.Send("join", "{""terminalID"":6,""roomNumber"":206,""type1Number"":1,""type2Number"":0,""type3Number"":0,""type4Number"":0}")
        ' Terminal 6 is used only by this test, so the receipt file names checked below (terminal
        ' padded to "006") belong only to this request.
        Assert.NotEqual("", CStr(r.Item2("receptionQR")))
        ' 読んだ受付票は次の要求の応答に残らない
        Assert.False(File.Exists(Path.Combine(F.WorkPath, "ReceptionReceipt1_006.txt")))
        ' These checks run right after the reply, so the files must already be gone when the
        ' server answers, not removed later.
        Assert.False(File.Exists(Path.Combine(F.WorkPath, "ReceptionReceipt2_006.txt")))
    End Sub

    <Fact>
    Public Sub LeaveEmptiesRoom()
        Const body As String = "{""terminalID"":7,""roomNumber"":204,""type1Number"":1,""type2Number"":1,""type3Number"":0,""type4Number"":0}"
        Dim r = F.Send("leave", body)
        ' Leaving 1 + 1 = 2 guests empties room 204, so the room held exactly 2 at start. The
        ' second identical call then has nobody to remove.
        Assert.Equal("{""errorCode"":0,""errorMessage"":""""}", r.Item2.ToString(Formatting.None))
        ' 全員退室した部屋
        r = F.Send("leave", body)
        Assert.Equal(2, CInt(r.Item2("errorCode")))
        r = F.Send("getRoomStatus", "{""terminalID"":7,""roomNumber"":""204""}")
        ' roomNumber is sent as the string "204"; status 0 is the empty state also seen for room
        ' 0105 below.
        Assert.Equal(0, CInt(r.Item2("roomStatus")(0)("status")))
    End Sub

    <Fact>
    Public Sub GetRoomStatusOneAndAll()
        ' roomNumber is sent as a JSON string, and the reply pads it to four digits ("0202").
        Dim r = F.Send("getRoomStatus", "{""terminalID"":7,""roomNumber"":""202""}")
        Assert.Equal(200, r.Item1)
        Dim room = r.Item2("roomStatus").Single()
        Assert.Equal("0202", CStr(room("roomNumber")))
        Assert.Equal(1, CInt(room("status")))
        Assert.Equal(180, CInt(room("usageMinutes")))
        Assert.Equal(2, CInt(room("course")))
        ' Only the shape is fixed: whole minutes (":00" seconds) and a +09:00 offset. The text
        ' survives unparsed because Send turns off date parsing.
        Assert.Matches("^\d{4}-\d\d-\d\dT\d\d:\d\d:00\+09:00$", CStr(room("entryTime")))
        ' 部屋番号なしは全室
        r = F.Send("getRoomStatus", "{""terminalID"":7}")
        ' ToDictionary throws on a repeated room number, so this also proves each of the 16 rooms
        ' is listed once.
        Dim rooms = r.Item2("roomStatus").ToDictionary(Function(x) CStr(x("roomNumber")))
        Assert.Equal(16, rooms.Count)
        Assert.Equal(0, CInt(rooms("0105")("status")))
        ' An empty room reports the minimum date with the same +09:00 offset, not null or an empty
        ' string.
        Assert.Equal("0001-01-01T00:00:00+09:00", CStr(rooms("0105")("entryTime")))
        Assert.Equal(2, CInt(rooms("0205")("type1Number")))
        Assert.Equal(2, CInt(rooms("0205")("course")))
    End Sub

    <Fact>
    Public Sub GetItemTwiceInARow()
        Dim r = F.Send("getItem", "{""terminalID"":7,""itemCode"":""3001""}")
        Assert.Equal("{""errorCode"":0,""errorMessage"":"""",""itemCode"":""3001"",""itemName"":""生ビール"",""price"":500}", r.Item2.ToString(Formatting.None))
        ' A 12-digit code right after a 4-digit one. Both are echoed back unchanged, with no
        ' padding or trimming of zeros.
        r = F.Send("getItem", "{""terminalID"":7,""itemCode"":""000000005001""}")
        Assert.Equal("{""errorCode"":0,""errorMessage"":"""",""itemCode"":""000000005001"",""itemName"":""岩盤浴"",""price"":800}", r.Item2.ToString(Formatting.None))
    End Sub

    <Fact>
    Public Sub MissingFieldIs400()
        ' 必須の itemCode がない: 400 で、商品情報の問い合わせは行われない
        Dim r = F.Send("getItem", "{""terminalID"":7}")
        ' The 400 reply has an empty body, so Send returns Nothing for the JSON.
        Assert.Equal(400, r.Item1)
        Assert.Null(r.Item2)
    End Sub

    <Fact>
    Public Sub UnknownRouteAnswersEmpty()
        ' No handler has this name, so the server answers 404 with an empty body.
        Dim r = F.Send("checkout", "{""terminalID"":7}")
        Assert.Equal(404, r.Item1)
        Assert.Null(r.Item2)
    End Sub

    <Fact>
    Public Sub NoBackOfficeAnswerIs500()
        ' 業務システムが見ていない作業フォルダ: 受付ファイルが 30 秒来ない
        Dim idle As String = F.WorkPath & "-idle"
        ' This folder gets its own name beside the fixture's. The back office keeps watching only
        ' the folder it was started with, so nothing ever answers here.
        Directory.CreateDirectory(idle)
        AlreLor.My.MySettings.Default("WorkPath") = idle
        Try
            Dim r = F.Send("validateCoupon", "{""terminalID"":9,""couponQR"":""QR-C100"",""memberCode"":""""}")
            ' The reply is 500 but still carries a JSON body, with errorCode 3.
            Assert.Equal(500, r.Item1)
            Assert.Equal(3, CInt(r.Item2("errorCode")))
        Finally
            ' Restored in Finally because the settings are shared. Otherwise every later test in
            ' the class would also point at the idle folder.
            AlreLor.My.MySettings.Default("WorkPath") = F.WorkPath
            Directory.Delete(idle, True)
        End Try
    End Sub

End Class
