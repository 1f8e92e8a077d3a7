// 予約クラウドAPI（会員・入店・売上・予約・マスタ）のスタンドイン。004_WebRequest2 の呼び先。
// 127.0.0.1 だけで待ち受け、X-Shop-Number / X-API-Key を master.json の店舗と照合し、
// 送られた会員・入店・仮入店・売上・予約・清掃状態をメモリに持ち、マスタは master.json から返す。
// 起動: mono BookingApi.exe [ポート(既定 18200)] [マスタファイル(既定 exe と同じ場所の master.json)]
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BookingApi
{
    // エラー応答 {code,message} になる例外
    public class ApiError : Exception
    {
        public int Status;
        public string Code;

        public ApiError(int status, string code, string message) : base(message)
        {
            Status = status;
            Code = code;
        }
    }

    public static class Program
    {
        private static JObject Master;
        private static readonly Dictionary<string, JObject> Members = new Dictionary<string, JObject>();
        private static readonly Dictionary<string, JObject> Entries = new Dictionary<string, JObject>();
        private static readonly Dictionary<string, JObject> Provisional = new Dictionary<string, JObject>();
        private static readonly List<JObject> Sales = new List<JObject>();
        private static readonly Dictionary<string, JObject> Reservations = new Dictionary<string, JObject>();
        private static readonly Dictionary<string, DateTime> ResUpdated = new Dictionary<string, DateTime>();
        private static readonly Dictionary<string, DateTime> ResDeleted = new Dictionary<string, DateTime>();
        private static readonly HashSet<string> Cleaning = new HashSet<string>();
        private static readonly List<string> Closings = new List<string>();
        private static int Seq;

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18200;
            string data = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "master.json");
            Master = Load(File.ReadAllText(data, Encoding.UTF8));
            // Mono の HttpListener は本文なしの POST（Content-Length なし）を 411 で断るため、TCP で受ける
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("BookingApi listening on 127.0.0.1:" + port);
            // 1件ずつ順に処理する（状態の排他は不要）
            while (true)
            {
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    try
                    {
                        Serve(client.GetStream());
                        // 送信側だけ閉じ、相手が閉じるまで（長くて 5 秒）読み捨ててから閉じる。
                        // 応答してすぐ閉じると、相手がまだ送っている本文への RST で相手の書き込みが切られる
                        client.Client.Shutdown(SocketShutdown.Send);
                        client.Client.ReceiveTimeout = 5000;
                        byte[] rest = new byte[4096];
                        while (client.Client.Receive(rest) > 0) { }
                    }
                    catch (IOException e)
                    {
                        Console.WriteLine(e.Message);
                    }
                    catch (SocketException e)
                    {
                        Console.WriteLine(e.Message);
                    }
                }
            }
        }

        // HTTP/1.1 の要求を1つ読んで応答する（接続は Main が閉じる）
        private static void Serve(NetworkStream stream)
        {
            MemoryStream head = new MemoryStream();
            int b;
            while ((b = stream.ReadByte()) != -1)
            {
                head.WriteByte((byte)b);
                if (head.Length >= 4 && Encoding.ASCII.GetString(head.GetBuffer(), (int)head.Length - 4, 4) == "\r\n\r\n") break;
            }
            string[] lines = Encoding.UTF8.GetString(head.ToArray()).Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
            if (lines.Length == 0) return;
            string[] first = lines[0].Split(' ');
            NameValueCollection headers = new NameValueCollection(StringComparer.OrdinalIgnoreCase);
            foreach (string line in lines.Skip(1))
            {
                int colon = line.IndexOf(':');
                if (colon > 0) headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
            }
            byte[] data = new byte[int.Parse(headers["Content-Length"] ?? "0")];
            for (int read = 0, n; read < data.Length; read += n)
            {
                if ((n = stream.Read(data, read, data.Length - read)) == 0) throw new IOException("body cut short");
            }
            string method = first[0];
            string[] target = first[1].Split(new[] { '?' }, 2);
            NameValueCollection query = new NameValueCollection();
            if (target.Length > 1)
            {
                foreach (string pair in target[1].Split('&'))
                {
                    string[] kv = pair.Split(new[] { '=' }, 2);
                    query[Uri.UnescapeDataString(kv[0])] = kv.Length > 1 ? Uri.UnescapeDataString(kv[1]) : "";
                }
            }

            int status;
            object body;
            try
            {
                JToken shop = Master["shops"].FirstOrDefault(s => (string)s["shop_number"] == headers["X-Shop-Number"]);
                if (shop == null || (string)shop["api_key"] != headers["X-API-Key"])
                {
                    throw new ApiError(403, "2001", "access_denied");
                }
                Tuple<int, object> res = Route(method, Uri.UnescapeDataString(target[0]).TrimEnd('/').Split('/').Skip(1).ToArray(), query, Encoding.UTF8.GetString(data));
                status = res.Item1;
                body = res.Item2;
            }
            catch (ApiError e)
            {
                status = e.Status;
                body = new { code = e.Code, message = e.Message };
            }
            catch (Exception e)
            {
                status = 500;
                body = new { code = "0001", message = e.Message };
            }
            Console.WriteLine("{0} {1} -> {2}", method, first[1], status);
            byte[] bytes = body == null ? new byte[0] : new UTF8Encoding(false).GetBytes(JsonConvert.SerializeObject(body));
            string header = "HTTP/1.1 " + status + " " + (HttpStatusCode)status + "\r\n"
                + (body == null ? "" : "Content-Type: application/json; charset=utf-8\r\n")
                + "Content-Length: " + bytes.Length + "\r\nConnection: close\r\n\r\n";
            byte[] h = Encoding.ASCII.GetBytes(header);
            stream.Write(h, 0, h.Length);
            stream.Write(bytes, 0, bytes.Length);
        }

        private static Tuple<int, object> Route(string method, string[] p, NameValueCollection query, string text)
        {
            string path = "/" + string.Join("/", p);
            string route = method + " " + path;
            bool v2 = p.Length > 0 && p[0] == "v2";
            string last = p.Length > 0 ? p[p.Length - 1] : "";
            switch (route)
            {
                case "GET /health":
                    return R(200, new { status = "ok" });

                // 会員
                case "POST /members/card":
                    {
                        JObject o = Body(text);
                        string id = Next();
                        o["pos_member_id"] = id;
                        Members[id] = o;
                        return R(201, new { pos_member_id = id });
                    }
                case "GET /members":
                    {
                        JObject m = Member(Need(query["pos_member_id"]));
                        JObject info = new JObject();
                        foreach (string f in MemberFields)
                        {
                            if (m[f] != null && m[f].Type != JTokenType.Null) info[f] = m[f];
                        }
                        return R(200, new JObject
                        {
                            ["member_info"] = info,
                            ["member_note"] = m["member_note"] ?? JValue.CreateNull(),
                            ["member_ban_reason"] = m["member_ban_reason"] ?? JValue.CreateNull(),
                            ["usable_points"] = m["usable_points"] ?? 0
                        });
                    }
                case "PUT /members/note":
                    {
                        JObject o = Body(text);
                        JObject m = Member(Need((string)o["pos_member_id"]));
                        m["member_note"] = new JObject { ["description"] = o["description"], ["updated_at"] = Now() };
                        return R(200, null);
                    }
                case "POST /members/search/app":
                case "POST /members/search/card":
                case "POST /members/search/old-app":
                    {
                        // 検索条件の空でない項目すべてが一致する会員を返す
                        JObject o = Body(text);
                        List<JProperty> keys = Filled(o);
                        if (keys.Count == 0) throw new ApiError(400, "107046", "parameter_error");
                        JArray results = new JArray();
                        foreach (JObject m in Members.Values.Where(m => keys.All(k => JToken.DeepEquals(m[k.Name], k.Value))))
                        {
                            JObject r = new JObject();
                            foreach (string f in MemberFields)
                            {
                                if (m[f] != null && m[f].Type != JTokenType.Null) r[f] = m[f];
                            }
                            results.Add(r);
                        }
                        return R(200, new JObject { ["results"] = results });
                    }

                // 入店
                case "POST /entry":
                case "POST /v2/entry":
                    {
                        JObject o = Body(text);
                        Room(Need((string)o["room_number"]));
                        string id = Next();
                        o["entry_id"] = id;
                        Entries[id] = o;
                        return R(200, new { entry_id = id });
                    }
                case "POST /v2/provisional-entries":
                    {
                        JObject o = Body(text);
                        string room = Need((string)o["room_number"]);
                        Room(room);
                        if (Provisional.ContainsKey(room)) throw new ApiError(409, "107046", "provisional entry already exists");
                        Provisional[room] = o;
                        return R(204, null);
                    }
                case "DELETE /v2/provisional-entries":
                    if (!Provisional.Remove(Need(query["room_number"]))) throw new ApiError(404, "107046", "provisional entry not found");
                    return R(204, null);

                // 売上
                case "POST /sales":
                case "POST /v2/sales":
                    {
                        JObject o = Body(text);
                        Entry(Need((string)o["entry_id"]));
                        Sales.Add(o);
                        return R(204, null);
                    }
                case "POST /sales/cancel":
                case "POST /v2/sales/cancel":
                    {
                        // 取消の本文と共通する項目がすべて一致する、最後の未取消の売上を取り消す
                        JObject o = Body(text);
                        List<JProperty> keys = Filled(o);
                        JObject sale = Sales.LastOrDefault(s => s["cancelled"] == null
                            && keys.Any(k => s[k.Name] != null)
                            && keys.All(k => s[k.Name] == null || JToken.DeepEquals(s[k.Name], k.Value)));
                        if (sale == null) throw new ApiError(404, "107046", "sales not found");
                        sale["cancelled"] = Now();
                        return R(200, new { entry_id = (string)sale["entry_id"] });
                    }
                case "POST /v2/shops/close":
                    Closings.Add(Now());
                    return R(204, null);

                // マスタ
                case "GET /v2/divisions":
                    return R(200, new JObject { ["divisions"] = Master["divisions"] });
                case "GET /v2/room-types":
                    return R(200, new JObject { ["room_types"] = Master["room_types"] });
                case "GET /v2/rooms":
                    return R(200, new JObject { ["rooms"] = Master["rooms"] });
                case "GET /v2/price-labels":
                    return R(200, new JObject { ["price_labels"] = Master["price_labels"] });
                case "GET /v2/shop-settings":
                    return R(200, new JObject { ["price_label_weekdays"] = Master["price_label_weekdays"], ["courses"] = Master["courses"] });
                case "GET /v2/price-label-operating-days":
                    return R(200, new JObject { ["price_label_operating_days"] = Master["price_label_operating_days"] });
                case "GET /v2/room-prices":
                    return R(200, new JObject { ["room_prices"] = Master["room_prices"] });

                // 予約
                case "POST /v2/reservations":
                    {
                        JObject o = Body(text);
                        Room(Need((string)o["room_number"]));
                        if (!(o["reservation_course"] is JObject)) throw new ApiError(400, "107055", "violate_required");
                        string id = Next();
                        o["reservation_id"] = id;
                        o["reserved_at"] = Now();
                        Reservations[id] = o;
                        ResUpdated[id] = DateTime.UtcNow;
                        return R(200, new { reservation_id = id });
                    }
                case "GET /v2/reservations/updates":
                    return Updates(query["last_updated_at"]);
            }

            // パスにIDを含むもの
            if (p.Length == 2 && p[0] == "entry" && method == "PUT" || p.Length == 3 && v2 && p[1] == "entry" && method == "PUT")
            {
                JObject o = Body(text);
                if (o["room_number"] != null && o["room_number"].Type != JTokenType.Null) Room((string)o["room_number"]);
                Entry(last).Merge(o);
                return v2 ? R(204, null) : R(200, new { entry_id = last });
            }
            if (p.Length == 3 && p[0] == "entry" && last == "cancel" && method == "POST" || p.Length == 3 && v2 && p[1] == "entry" && method == "DELETE")
            {
                Entry(v2 ? last : p[1])["cancelled"] = Now();
                return R(204, null);
            }
            if (p.Length == 4 && v2 && p[1] == "rooms" && method == "POST" && (last == "cleaning" || last == "cleaning-completed"))
            {
                Room(p[2]);
                if (last == "cleaning")
                {
                    Cleaning.Add(p[2]);
                }
                else if (!Cleaning.Remove(p[2]))
                {
                    throw new ApiError(409, "107046", "room is not cleaning");
                }
                return R(204, null);
            }
            if (p.Length == 3 && v2 && p[1] == "reservations" && (method == "PUT" || method == "DELETE"))
            {
                JObject r;
                if (!Reservations.TryGetValue(last, out r) || ResDeleted.ContainsKey(last)) throw new ApiError(404, "107046", "reservation not found");
                if (method == "PUT")
                {
                    JObject o = Body(text);
                    if (o["room_number"] != null && o["room_number"].Type != JTokenType.Null) Room((string)o["room_number"]);
                    r.Merge(o);
                    ResUpdated[last] = DateTime.UtcNow;
                }
                else
                {
                    ResDeleted[last] = DateTime.UtcNow;
                }
                return R(204, null);
            }
            throw new ApiError(404, "0001", "invalid_request");
        }

        // 指定日時以降に更新・削除された予約
        private static Tuple<int, object> Updates(string since)
        {
            DateTime from;
            if (!DateTime.TryParseExact(since, "yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out from))
            {
                throw new ApiError(400, "107046", "parameter_error");
            }
            JArray updated = new JArray();
            foreach (IGrouping<string, JObject> g in Reservations.Values
                .Where(r => !ResDeleted.ContainsKey((string)r["reservation_id"]) && ResUpdated[(string)r["reservation_id"]] >= from)
                .GroupBy(r => (string)r["room_number"]))
            {
                JArray list = new JArray();
                foreach (JObject r in g)
                {
                    JObject x = new JObject();
                    foreach (string f in new[] { "reservation_id", "pos_member_id", "member_name", "entry_at", "usage_time_minutes", "num_people", "memo", "reserved_at", "num_people_member_attribute", "reservation_course", "reservation_facilities", "reservation_machines" })
                    {
                        x[f] = r[f] ?? JValue.CreateNull();
                    }
                    // 会員名は送られていなければ会員情報から
                    JObject m;
                    if (x["member_name"].Type == JTokenType.Null && r["pos_member_id"] != null && r["pos_member_id"].Type != JTokenType.Null && Members.TryGetValue((string)r["pos_member_id"], out m)) x["member_name"] = m["name"];
                    list.Add(x);
                }
                updated.Add(new JObject { ["room_number"] = g.Key, ["room_reservations"] = list });
            }
            JArray deleted = new JArray(ResDeleted.Where(d => d.Value >= from).Select(d => d.Key));
            return R(200, new JObject { ["last_updated_at"] = Now(), ["updated_reservations"] = updated, ["deleted_reservations"] = deleted });
        }

        // 値の入った単純な項目
        private static List<JProperty> Filled(JObject o)
        {
            return o.Properties().Where(x => x.Value is JValue && x.Value.Type != JTokenType.Null && (string)x.Value != "").ToList();
        }

        private static readonly string[] MemberFields = { "pos_member_id", "member_type", "name", "name_kana", "birth_date", "sex", "phone_number", "email" };

        private static Tuple<int, object> R(int status, object body)
        {
            return Tuple.Create(status, body);
        }

        private static string Next()
        {
            return (++Seq).ToString("D8");
        }

        private static string Now()
        {
            return DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'");
        }

        // 日付文字列を日付型に変えずに読む
        private static JObject Load(string text)
        {
            using (JsonTextReader reader = new JsonTextReader(new StringReader(text)) { DateParseHandling = DateParseHandling.None })
            {
                return JObject.Load(reader);
            }
        }

        // 本文の検査: JSONでなければ 0001、256文字以上の文字列は 107052
        private static JObject Body(string text)
        {
            JObject o;
            try
            {
                o = Load(text);
            }
            catch (JsonException)
            {
                throw new ApiError(400, "0001", "invalid_request");
            }
            if (o.Descendants().OfType<JValue>().Any(v => v.Type == JTokenType.String && ((string)v).Length >= 256))
            {
                throw new ApiError(400, "107052", "over_max");
            }
            return o;
        }

        private static string Need(string value)
        {
            if (string.IsNullOrEmpty(value)) throw new ApiError(400, "107055", "violate_required");
            return value;
        }

        private static JObject Member(string id)
        {
            JObject m;
            if (!Members.TryGetValue(id, out m)) throw new ApiError(404, "107046", "member not found");
            return m;
        }

        // 取消済みの入店は無いものとする
        private static JObject Entry(string id)
        {
            JObject e;
            if (!Entries.TryGetValue(id, out e) || e["cancelled"] != null) throw new ApiError(404, "107046", "entry not found");
            return e;
        }

        private static JToken Room(string roomNumber)
        {
            JToken room = Master["rooms"].FirstOrDefault(r => (string)r["room_number"] == roomNumber);
            if (room == null) throw new ApiError(404, "107046", "room not found");
            return room;
        }
    }
}
