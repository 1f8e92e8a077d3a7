using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

// 予約APIのスタンドイン (stubs/BookingApi) を 127.0.0.1:18210 で起動し、exe の config をそこへ向ける
public sealed class BookingApiFixture : IDisposable
{
    readonly Process stub;

    public BookingApiFixture()
    {
        // Rewrites the exe's config before the stub starts, so each exe run in this class reads a
        // BaseUrl that is the stub's address.
        File.WriteAllText(CommandTests.Exe + ".config", "<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><appSettings><add key=\"BaseUrl\" value=\"http://127.0.0.1:18210\" /></appSettings></configuration>");
        stub = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(CommandTests.Dir, "BookingApi.exe")}\" 18210") { UseShellExecute = false, RedirectStandardOutput = true });
        // Standard output is redirected, so it is drained asynchronously with an empty handler; a
        // full, unread pipe could otherwise block the stub's per-request console writes.
        stub.OutputDataReceived += (s, e) => { };
        stub.BeginOutputReadLine();
        // Retries about 100 times at 100 ms intervals (roughly 10 s); once i reaches 100 the
        // exception filter no longer matches, so the last SocketException escapes and fixture
        // construction fails.
        for (int i = 0; ; i++)
        {
            try { new TcpClient("127.0.0.1", 18210).Close(); break; }
            catch (SocketException) when (i < 100) { Thread.Sleep(100); }
        }
    }

    public void Dispose()
    {
        stub.Kill();
        stub.WaitForExit();
    }
}

// 実際の WebRequest2.exe をコマンドごとに起動し、作業フォルダの response.txt / FINISH を確かめる
public class CommandTests : IClassFixture<BookingApiFixture>
{
    public static string Dir => Path.GetDirectoryName(typeof(CommandTests).Assembly.Location);
    public static string Exe => Path.Combine(Dir, "WebRequest2.exe");
    static readonly string Wrk = Path.Combine(Dir, "WRK");
    static readonly Encoding Sjis = Encoding.GetEncoding("Shift_JIS");
    static readonly string[] Ok200 = { "200", "0", "" }, Ok204 = { "204", "0", "" };

    // request.json を書いて exe を動かし、response.txt の行を返す（無ければ null）
    static string[] Run(string dir, string request, params string[] args)
    {
        Directory.CreateDirectory(dir);
        // Clears this run's output files first so assertions only see what this run wrote; Delete
        // on a missing file in an existing folder does nothing.
        foreach (string f in new[] { "FINISH", "response.txt", "request.json" }) File.Delete(Path.Combine(dir, f));
        // A null request leaves no request.json, for commands without a body and for the
        // missing-file case.
        if (request != null) File.WriteAllText(Path.Combine(dir, "request.json"), request, Sjis);
        var p = Process.Start(new ProcessStartInfo("mono", $"\"{Exe}\" " + string.Join(" ", args.Select(a => $"\"{a}\""))) { UseShellExecute = false });
        // A run that takes longer than 60 s fails the test instead of hanging it.
        Assert.True(p.WaitForExit(60000));
        string res = Path.Combine(dir, "response.txt");
        // Splits on \n and trims \r, so both CRLF and LF output compare equal; a final newline
        // yields a trailing empty element, and null means no response.txt was written.
        return File.Exists(res) ? File.ReadAllText(res, Sjis).Split('\n').Select(l => l.TrimEnd('\r')).ToArray() : null;
    }

    /// <summary>
    /// Argument order is command, API key, shop number, then any command-specific extras.
    /// </summary>
    static string[] Cmd(string request, string command, params string[] extra) =>
        Run(Wrk, request, new[] { command, "test-key-001", "1" }.Concat(extra).ToArray());

    // 成功の3行と払い出されたID
    static string Id(string[] r, string status = "200")
    {
        // A success response with an ID has exactly four lines: for example {"201","0","","<id>"}
        // returns "<id>" when status is "201".
        Assert.Equal(new[] { status, "0", "" }, r.Take(3));
        Assert.Equal(4, r.Length);
        Assert.NotEqual("", r[3]);
        return r[3];
    }

    [Fact]
    public void HealthCheck()
    {
        Assert.Equal(Ok200, Cmd(null, "HEALTH"));
    }

    [Fact]
    public void Members()
    {
        // SENDMEMBER is the one success here that expects status 201 rather than 200.
        string id = Id(Cmd("{\"card_number\":\"C0001\",\"member_type\":\"1\",\"name\":\"山田 太郎\",\"name_kana\":\"ヤマダ タロウ\",\"birth_date\":\"1990-05-01\",\"sex\":\"1\",\"phone_number\":\"09012345678\",\"email\":\"t@example.com\",\"usable_points\":120}", "SENDMEMBER"), "201");
        Assert.Equal(Ok200, Cmd($"{{\"pos_member_id\":\"{id}\",\"description\":\"大声注意\"}}", "SENDSPNOTES"));
        string other = Path.Combine(Dir, "TAIKI");
        // Passes the TAIKI folder as the last argument and reads response.txt from it, so this
        // checks that the folder argument decides where the output goes.
        string[] r = Run(other, null, "RECVMEMBER", "test-key-001", "1", id, other);
        Assert.Equal(new[] { "200", "0", "", id, "1", "山田 太郎", "ヤマダ タロウ", "1990-05-01", "1", "09012345678", "t@example.com", "大声注意" }, r.Take(12));
        Assert.Equal(new[] { "", "", "", "120" }, r.Skip(14));
        Assert.Equal(Ok200.Concat(new[] { $"{id},1,山田 太郎,ヤマダ タロウ,1990-05-01,1,09012345678,t@example.com" }), Cmd("{\"card_number\":\"C0001\"}", "FINDMEMBER", "CARD"));
    }

    [Fact]
    public void RoomEntryLifecycle()
    {
        string e1 = Id(Cmd("{\"room_number\":\"101\",\"num_people\":3}", "ENTRYROOM"));
        Assert.Equal(Ok200, Cmd("{\"num_people\":4}", "UPDATEROOM", e1));
        // Cancelling a v1 entry returns 204 even though creating and updating it return 200.
        Assert.Equal(Ok204, Cmd(null, "CANCELROOM", e1));
        string e2 = Id(Cmd("{\"room_number\":\"102\",\"num_people\":2}", "ENTRYROOM2", Wrk));
        Assert.Equal(Ok204, Cmd("{\"num_people\":5}", "UPDATEROOM2", e2, Wrk));
        Assert.Equal(Ok204, Cmd(null, "CANCELROOM2", e2));
        Assert.Equal(Ok204, Cmd("{\"room_number\":\"201\"}", "PROVENTRYROOM"));
        Assert.Equal(Ok204, Cmd(null, "PROVCANCELROOM", "201"));
    }

    [Fact]
    public void SalesAndClosing()
    {
        string e = Id(Cmd("{\"room_number\":\"101\",\"num_people\":2}", "ENTRYROOM"));
        Assert.Equal(Ok204, Cmd($"{{\"entry_id\":\"{e}\",\"slip_number\":\"S1\",\"amount\":3000}}", "SENDSALES", Wrk));
        // Cancelling by slip number alone finds the earlier sale and returns its entry ID.
        Assert.Equal(e, Id(Cmd("{\"slip_number\":\"S1\"}", "CANCELSALES")));
        Assert.Equal(Ok204, Cmd($"{{\"entry_id\":\"{e}\",\"slip_number\":\"S2\",\"amount\":1500}}", "SENDSALES2", Wrk));
        Assert.Equal(e, Id(Cmd("{\"slip_number\":\"S2\"}", "CANCELSALES2")));
        Assert.Equal(Ok204, Cmd(null, "CLOSING"));
    }

    [Fact]
    public void Reservations()
    {
        string a = Id(Cmd("{\"room_number\":\"101\",\"member_name\":\"鈴木\",\"entry_at\":\"2026-12-20T18:00:00\",\"usage_time_minutes\":90,\"num_people\":3,\"memo\":\"誕生日\",\"num_people_member_attribute\":{\"general\":2,\"student\":1,\"senior\":0,\"parent_and_child\":0},\"reservation_course\":{\"name\":\"フリータイム\",\"number\":\"1\"},\"reservation_machines\":\"DAM\"}", "ENTRYRESERVATION"));
        string b = Id(Cmd("{\"room_number\":\"102\",\"entry_at\":\"2026-12-21T12:00:00\",\"usage_time_minutes\":60,\"num_people\":2,\"reservation_course\":{\"name\":\"パック\",\"number\":\"2\"}}", "ENTRYRESERVATION"));
        Assert.Equal(Ok204, Cmd("{\"num_people\":4,\"memo\":\"変更\"}", "UPDATERESERVATION", a));
        Assert.Equal(Ok204, Cmd(null, "DELETERESERVATION", b));
        string[] r = Cmd(null, "QUERYRESERVATIONS", "2000-01-01", "00:00:00", Wrk);
        Assert.Equal(Ok200, r.Take(3));
        Assert.Matches(@"^\d{4}-\d\d-\d\d$", r[3]);
        string row = r.Single(l => l.StartsWith($"1,{a},"));
        // The 90 minutes sent become "01:30", and num_people and memo show the values from the
        // later update.
        Assert.StartsWith($"1,{a},101,,2026-12-20,18:00:00,01:30,4,変更,", row);
        Assert.EndsWith(",鈴木,2,1,0,0,1,フリータイム,DAM,", row);
        Assert.Contains($"2,{b},,,,,,,,,,,,,,,,,,", r);
    }

    [Fact]
    public void ReservationUsageTimeKeepsWholeDays()
    {
        string a = Id(Cmd("{\"room_number\":\"101\",\"entry_at\":\"2026-12-22T18:00:00\",\"usage_time_minutes\":1500,\"num_people\":2,\"reservation_course\":{\"name\":\"パック\",\"number\":\"2\"}}", "ENTRYRESERVATION"));
        // 1500 minutes is shown as "25:00", not wrapped to "01:00" of the next day.
        Assert.Contains($",{a},101,,2026-12-22,18:00:00,25:00,", Cmd(null, "QUERYRESERVATIONS", "2000-01-01", "00:00:00", Wrk).Single(l => l.Contains($",{a},")));
    }

    [Fact]
    public void MasterDataDownloads()
    {
        // Expected rows reflect the master data file the stub serves; index 3 is the first row
        // after the three status lines.
        Assert.Equal("01,カラオケ,1,2024-04-01,10:00:00,2024-05-01,09:30:00", Cmd(null, "GETDIVISIONS")[3]);
        Assert.Equal("P,パーティールーム,1,2,02,2024-04-01,10:00:00,2024-06-10,12:00:00", Cmd(null, "GETROOMTYPES")[4]);
        Assert.Equal("R201,201,パーティー201,P,0,P201,2,改装中,JOY-0201,#0000FF,2024-04-01,10:00:00,2024-07-01,08:15:00", Cmd(null, "GETROOMS")[5]);
        // GETROOMS also leaves a copy named with today's day of month in the test folder.
        Assert.True(File.Exists(Path.Combine(Dir, $"response_GETROOMS_{DateTime.Today:dd}.txt")));
        Assert.Equal("02,休日,30,60,土日祝", Cmd(null, "GETPRICELABELS")[4]);
        string[] s = Cmd(null, "GETSHOPSETTINGS");
        // Seven weekday label codes, then course rows, with a row of empty course fields; the
        // whole response is 20 lines.
        Assert.Equal(new[] { "02", "01", "01", "01", "01", "01", "02", "1,フリータイム,1,フリー,1,10,1", "2,パック3時間,0,3H,0,0,0", ",,0,,0,0," }, s.Skip(3).Take(10));
        Assert.Equal(20, s.Length);
        Assert.Equal(new[] { "2027-01-01,02", "2027-01-02,02" }, Cmd(null, "GETOPERATINGDAYS").Skip(3));
        Assert.Equal(new[] {
            "1,1,01,S,1,10:00,18:00,4,0,18:00,30,300,300,1,0,0,1",
            "1,3,02,P,1,10:00,23:00,20,0,23:00,60,null,1000,1,0,0,0",
            "2,2,01,S,2,10:00,18:00,4,1,18:00,0,1200,null,0,1,1,1" }, Cmd(null, "GETROOMPRICES").Skip(3));
    }

    [Fact]
    public void CleaningAndCleaningCompleted()
    {
        // Order matters: completing a room not marked for cleaning gets 409 from the stub.
        Assert.Equal(Ok204, Cmd(null, "CLEANING", "102"));
        Assert.Equal(Ok204, Cmd(null, "CLEANINGCOMPLETED", "102"));
    }

    [Fact]
    public void ApiErrorStatusEndsInErrorResult()
    {
        // With the wrong key, the error response is exactly three lines: status, code and message.
        Assert.Equal(new[] { "403", "2001", "access_denied" }, Run(Wrk, null, "HEALTH", "wrong-key", "1"));
        // 会員取得のエラーは空行が 15 行
        Assert.Equal(new[] { "404", "107046", "member not found" }.Concat(Enumerable.Repeat("", 15)), Cmd(null, "RECVMEMBER", "99999999", Wrk));
    }

    [Fact]
    public void MissingRequestFileEndsInInternalError()
    {
        // With no request.json, the exe reports -999 and a fixed message instead of calling the
        // API.
        Assert.Equal(new[] { "-999", "0", "POS内部エラーが発生しました。", "" }, Cmd(null, "ENTRYROOM"));
    }

    [Fact]
    public void MissingWorkFolderArgumentWritesNoFinish()
    {
        // Without the work-folder argument, SENDSALES writes neither response.txt nor FINISH in
        // WRK.
        Assert.Null(Cmd("{}", "SENDSALES"));
        Assert.False(File.Exists(Path.Combine(Wrk, "FINISH")));
    }

    [Fact]
    public void UnknownCommandWritesOnlyFinish()
    {
        // An unknown command writes FINISH but no response.txt.
        Assert.Null(Cmd(null, "NOSUCHCOMMAND"));
        Assert.True(File.Exists(Path.Combine(Wrk, "FINISH")));
    }
}
