/*
 * Turns JSON response bodies about members, rooms, prices, shop settings and reservations into
 * flat lists of strings, where each entry is either a single value or one row built by
 * Util.CreateLine from a list of values. Each public method takes a raw JSON string and
 * deserializes it with Newtonsoft.Json into one of the nested response classes. It then copies
 * fields into a List<string> in a fixed order, and callers read that list by position. Date-times
 * are split into separate date and time entries, and flag strings equal to "true" become "1" while
 * any other value becomes "0". Room prices are the one path that reshapes data: each entry is
 * split by price type into RoomPriceData rows, sorted, and then written out. The controller keeps
 * no state between calls.
 */
using System;
using Newtonsoft.Json;
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;
using static WebRequest2.JsonController;

namespace WebRequest2
{
    /// <summary>
    /// Groups the deserialization target classes with the methods that flatten them. Property names
    /// use the JSON's snake_case spelling so that Newtonsoft.Json can bind them without attributes.
    /// </summary>
    public class JsonController
    {
        /// <summary>
        /// Body of a failed call, which GetErrorContent reads. The code is kept as a string, so a
        /// code such as 0001 keeps its leading zeros when it is passed on.
        /// </summary>
        public class ResError
        {
            //code     name            description
            //0001     invalid_request 不正なリクエストです(jsonが正しくない)             
            //2001     access_denied	店舗コードが振られていない/存在しない            
            //可用性情報を参照
            //107046   parameter_error パラメーターが足りない(or 誤字 or like search or 256文字以上の文)  
            //107052   over_max         256文字以上                                       
            //107053   under_min        1文字未満                                         
            //107054   violate_length   文字数の制等反                                     
            //107055   violate_required 必須項目                                             
            //107057   violate_of_usable_character できない記号(or 制御文字)   
            public string code { get; set; }
            /// <summary>
            /// Free text that goes with code and is returned as the second element by
            /// GetErrorContent.
            /// </summary>
            public string message { get; set; }
        }

        //会員新規作成
        public class ResSendMember
        {
            /// <summary>
            /// Read by GetPosMemberID, which returns it on its own.
            /// </summary>
            public string pos_member_id { get; set; } //POS会員ID
        }

        //会員情報取得
        public class ResGetMember
        {
            public MemberInfo member_info { get; set; } //会員情報
            public MemberNote member_note { get; set; } //会員メモ欄メモ
            public MemberBanReason member_ban_reason { get; set; } //会員利用禁止理由メモ
            /// <summary>
            /// A plain int, so it is 0 when the JSON omits it; GetMemberInformation turns it into
            /// text as the last entry of its list.
            /// </summary>
            public int usable_points { get; set; } //利用可能ポイント数
        }
        public class MemberInfo
        {
            /// <summary>
            /// The same eight member fields appear in FindMemberResults and are written in the same
            /// order by both member methods.
            /// </summary>
            public string pos_member_id { get; set; } //POSでの会員ID
            public string member_type { get; set; } //会員区分
            public string name { get; set; } //名前
            public string name_kana { get; set; } //フリガナ
            /// <summary>
            /// A non-nullable DateTime, so it stays at 0001-01-01 when the JSON has no birth_date.
            /// Both member methods rewrite that value as "0000-00-00".
            /// </summary>
            public DateTime birth_date { get; set; } //誕生日
            public string sex { get; set; } //性別
            public string phone_number { get; set; } //電話番号
            public string email { get; set; } //メールアドレス
        }
        public class MemberNote
        {
            public string description { get; set; } //会員メモ欄のメモ
            /// <summary>
            /// GetMemberInformation splits this into a "yyyy/MM/dd" date and an "HH:mm:ss" time.
            /// </summary>
            public DateTime updated_at { get; set; } //メモ最終更新日
        }
        public class MemberBanReason
        {
            public string description { get; set; } //利用禁止理由のメモ
            /// <summary>
            /// GetMemberInformation does not output this value; only updated_at is used for the
            /// ban-reason date and time.
            /// </summary>
            public DateTime created_at { get; set; } //メモ作成日時
            public DateTime updated_at { get; set; } //メモ最終更新日
        }

        //会員情報一覧取得
        public class ResFindMember
        {
            /// <summary>
            /// GetMemberList writes one row per element, or a single empty string when the list is
            /// empty.
            /// </summary>
            public List<FindMemberResults> results { get; set; }
        }
        public class FindMemberResults
        {
            public string pos_member_id { get; set; } //POSでの会員ID
            public string member_type { get; set; } //会員区分
            public string name { get; set; } //名前
            public string name_kana { get; set; } //フリガナ
            public DateTime birth_date { get; set; } //誕生日
            public string sex { get; set; } //性別
            public string phone_number { get; set; } //電話番号
            public string email { get; set; } //メールアドレス
        }

        //入店登録
        public class ResEntryID
        {
            /// <summary>
            /// Returned unchanged by GetEntryID.
            /// </summary>
            public string entry_id { get; set; } //入店登録単位ID
        }

        //部門情報一覧取得
        public class ResGetDivisions
        {
            public List<Division> divisions { get; set; }
        }
        public class Division
        {
            public string division_code { get; set; } //部門コード
            public string name { get; set; } //部門名
            /// <summary>
            /// GetDivisions compares this text with "true", so any other spelling or a null value
            /// gives "0".
            /// </summary>
            public string is_need_call { get; set; } //部屋清掃要否
            public DateTime created_at { get; set; }           //作成日時
            public DateTime updated_at { get; set; }           //最終更新日時
        }

        //部屋タイプ情報取得
        public class ResGetRoomTypes
        {
            public List<RoomType> room_types { get; set; }
        }
        public class RoomType
        {
            public string division_code { get; set; } //部門コード
            public string room_type_code { get; set; } //部屋タイプコード
            public string name { get; set; } //部屋タイプ名
            /// <summary>
            /// Tax categories are passed through as text and are not interpreted here.
            /// </summary>
            public string tax_category_of_room_fee { get; set; } //部屋使用料の税区分
            public string tax_category_of_item_fee { get; set; } //備品利用料の税区分
            public DateTime created_at { get; set; }           //作成日時
            public DateTime updated_at { get; set; }           //最終更新日時
        }

        //部屋情報取得
        public class ResGetRooms
        {
            public List<Room> rooms { get; set; }
        }
        public class Room
        {
            public string room_code { get; set; } //部屋コード
            public string room_type_code { get; set; } //部屋タイプコード
            public string room_number { get; set; } //部屋番号
            public string name { get; set; } //部屋名
            /// <summary>
            /// Although marked as not needed, GetRooms still writes this into its row, after the
            /// usable flag.
            /// </summary>
            public string name_pda { get; set; } //参照不要
            public string printer_destination_code { get; set; } //プリンター送信先コード
            public string color_code { get; set; } //参照不要
            public string machine_serial { get; set; } //参照不要
            /// <summary>
            /// Turned into "1" only when the text is exactly "true".
            /// </summary>
            public string is_usable { get; set; } //部屋利用可否
            public string comment { get; set; } //コメント
            public DateTime created_at { get; set; }           //作成日時
            public DateTime updated_at { get; set; }           //最終更新日時
        }

        //料金ラベル情報取得
        public class ResGetPriceLabels
        {
            public List<PriceLabel> price_labels { get; set; }
        }
        public class PriceLabel
        {
            public string price_label_code { get; set; } //料金ラベルコード
            public string name { get; set; } //名前
            /// <summary>
            /// Extended and minimum times are kept as strings and copied into the price-label row
            /// unchanged.
            /// </summary>
            public string extended_time { get; set; } //延長時間
            public string minimum_time { get; set; } //ミニマム
            public string memo { get; set; } //メモ
        }

        //店舗設定取得
        public class ResGetShopSettings
        {
            /// <summary>
            /// GetShopSettings writes the seven weekday values first, in order from Sunday to
            /// Saturday.
            /// </summary>
            public PriceLabelWeekdays price_label_weekdays { get; set; }
            /// <summary>
            /// GetShopSettings pads this list with placeholder rows up to ten.
            /// </summary>
            public List<Course> courses { get; set; }
        }
        public class PriceLabelWeekdays
        {
            public string sunday { get; set; } //日
            public string monday { get; set; } //月
            public string tuesday { get; set; } //火
            public string wednesday { get; set; } //水
            public string thursday { get; set; } //木
            public string friday { get; set; } //金
            public string saturday { get; set; } //土
        }
        public class Course
        {
            public string id { get; set; } //ID
            public string name { get; set; } //コース名
            public string is_usable { get; set; } //利用可能（モバイルオーダー画面）
            public string display_name { get; set; } //呼出表示コース名
            public string aycd_setting { get; set; } //自動延長キャンセル設定値
            public string aycd_time { get; set; } //自動延長キャンセル時間
            /// <summary>
            /// The three automatic-extension-cancel values are copied as text without checking
            /// them.
            /// </summary>
            public string aycd_type { get; set; } //自動延長キャンセルの延期時間の単位
        }

        //料金ラベル稼働日取得
        public class ResGetOperatingDays
        {
            public List<PriceLabelOperatingDays> price_label_operating_days { get; set; }
        }
        public class PriceLabelOperatingDays
        {
            public string price_label_code { get; set; } //料金ラベルコード
            /// <summary>
            /// Passed through unchanged; GetOperatingDays puts it before the label code in each
            /// row.
            /// </summary>
            public string date { get; set; } //日付 (YYYY-MM-DD形式)  
        }

        //部屋料金情報取得
        public class ResGetRoomPrices //PDA用に整形する前の構造
        {
            /// <summary>
            /// The raw array as received, where each element can hold a type-1 detail, a type-2
            /// detail, or both.
            /// </summary>
            public List<RoomPrice> room_prices { get; set; }
            /// <summary>
            /// A public field filled by GetRoomPrices after deserialization, with one RoomPriceData
            /// per non-null detail. RoomPricesSort sorts it in place, so it must be filled before
            /// that call.
            /// </summary>
            public List<RoomPriceData> _RoomPrices;
            /// <summary>
            /// List.Sort with this comparison is not a stable sort, so rows that match on all eight
            /// keys may end up in any order relative to each other.
            /// </summary>
            public void RoomPricesSort()
            {
                //ソート関数呼び出し
                _RoomPrices.Sort(CompareRoomPrices);
            }
            //ソート用の比較関数
            public int CompareRoomPrices(RoomPriceData x, RoomPriceData y)
            {
                // Each key is compared in turn, and the first non-zero result decides the order.
                // Keys further down only break ties.
                int compare;
                // string.Compare sorts text and not numbers, so a course priority of "10" comes
                // before "9". A null value sorts before any non-null string.
                if ((compare = string.Compare(x.price_type, y.price_type)) != 0)                    //料金コード
                    return (compare);
                else if ((compare = string.Compare(x.price_label_code, y.price_label_code)) != 0)   //料金ラベル
                    return (compare);
                else if ((compare = string.Compare(x.room_type_code, y.room_type_code)) != 0)       //部屋タイプ
                    return (compare);
                else if ((compare = string.Compare(x.course_priority, y.course_priority)) != 0)     //コースno.      course_priority
                    return (compare);
                else if ((compare = string.Compare(x.start_at, y.start_at)) != 0)                   //開始時刻
                    return (compare);
                else if ((compare = string.Compare(x.end_at, y.end_at)) != 0)                       //終了時刻
                    return (compare);
                else if ((compare = string.Compare(x.max_people, y.max_people)) != 0)               //最大人数
                    return (compare);
                else if ((compare = string.Compare(x.price_table_number, y.price_table_number)) != 0)   //価格表No.（比較する必要ないと思うが一応比較対象に追加）
                    return (compare);
                // Reached only when all eight keys compare equal, so compare is 0 here.
                return (compare);
            }
        }

        /// <summary>
        /// One element of room_prices, holding up to two pricing variants that CreateRoomPriceData
        /// splits into separate rows.
        /// </summary>
        public class RoomPrice
        {
            /// <summary>
            /// A null value means there is no type-1 row for this entry, and GetRoomPrices skips
            /// it.
            /// </summary>
            public RoomPriceDetail price_type_1 { get; set; }
            public RoomPriceDetail price_type_2 { get; set; }
            /// <summary>
            /// Copies one detail into a flat row and turns its four flag strings into "1" or "0".
            /// For example, type 2 with is_free_time "true" and is_no_extension "false" gives
            /// price_type "2", is_free_time "1" and is_no_extension "0".
            /// </summary>
            public RoomPriceData CreateRoomPriceData(int type)
            {
                RoomPriceData d = new RoomPriceData();
                // Any type other than 1 selects price_type_2. GetRoomPrices only passes a type
                // whose detail it has already checked is non-null.
                RoomPriceDetail td = type == 1 ? price_type_1 : price_type_2;
                // The type number as text becomes the first sort key, so all type-1 rows sort
                // ahead of type-2 rows.
                d.price_type = type.ToString();   //料金コード
                d.price_table_number = td.price_table_number;       //価格表No.
                d.price_label_code = td.price_label_code;       //料金ラベルコード
                d.room_type_code = td.room_type_code;           //部屋タイプコード
                d.course_priority = td.course_priority;         //コースno.
                d.start_at = td.start_at;                       //開始時刻
                d.end_at = td.end_at;                           //終了時刻
                d.max_people = td.max_people;                   //最大人数
                // Only the exact text "true" becomes "1"; null, "True" or any other value becomes
                // "0".
                d.is_free_time = (td.is_free_time == "true" ? "1" : "0");       //フリータイム区分
                d.applicable_end_at = td.applicable_end_at;     //適用終了時刻
                d.time_unit = td.time_unit;                     //時間単位
                // Copied as is, including null. GetRoomPrices later writes a null here as the
                // literal text "null".
                d.price = td.price;                             //価格データ
                d.extended_price = td.extended_price;           //延長単価
                d.method = td.method;                           //延長方法
                d.is_carry_over_disabled = (td.is_carry_over_disabled == "true" ? "1" : "0");   //前日繰り越し禁止
                d.is_no_extension = (td.is_no_extension == "true" ? "1" : "0");     //延長不可
                d.is_one_drink_required = (td.is_one_drink_required == "true" ? "1" : "0");     //ワンドリンク必須
                return (d);
            }
        }
        /// <summary>
        /// Holds the values exactly as they appear in the JSON, with flags still as "true" or
        /// "false" text.
        /// </summary>
        public class RoomPriceDetail
        {
            public string price_table_number { get; set; }      //価格表No.
            public string price_label_code { get; set; }      //料金ラベルコード
            public string room_type_code { get; set; }          //部屋タイプコード
            public string course_priority { get; set; }        //コースno.
            public string start_at { get; set; }                //開始時刻
            public string end_at { get; set; }                  //終了時刻
            public string max_people { get; set; }              //最大人数
            public string is_free_time { get; set; }              //フリータイム区分
            public string applicable_end_at { get; set; }              //適用終了時刻
            public string time_unit { get; set; }               //時間単位
            public string price { get; set; }                   //価格データ
            public string extended_price { get; set; }              //延長単価
            public string method { get; set; }                  //延長方法
            public string is_carry_over_disabled { get; set; }              //前日繰り越し禁止
            public string is_no_extension { get; set; }              //延長不可
            public string is_one_drink_required { get; set; }              //ワンドリンク必須
        }

        //部屋料金情報取得（整形後）
        public class RoomPriceData
        {
            public string price_type { get; set; }          //料金コード
            public string price_table_number { get; set; }      //価格表No.
            public string price_label_code { get; set; }      //料金ラベルコード
            public string room_type_code { get; set; }          //部屋タイプコード
            public string course_priority { get; set; }        //コースno.
            public string start_at { get; set; }                //開始時刻
            public string end_at { get; set; }                  //終了時刻
            public string max_people { get; set; }              //最大人数
            public string is_free_time { get; set; }              //フリータイム区分
            public string applicable_end_at { get; set; }              //適用終了時刻
            public string time_unit { get; set; }               //時間単位
            public string price { get; set; }                   //価格データ
            public string extended_price { get; set; }              //延長単価
            public string method { get; set; }                  //延長方法
            public string is_carry_over_disabled { get; set; }              //前日繰り越し禁止
            public string is_no_extension { get; set; }              //延長不可
            public string is_one_drink_required { get; set; }              //ワンドリンク必須
        }

        //差分予約情報取得
        public class ResQueryReservations
        {
            /// <summary>
            /// Written out by GetReservations as two entries, the date and then the time.
            /// </summary>
            public DateTime last_updated_at { get; set; }                                   //最終更新日時
            /// <summary>
            /// Reservations are grouped by room. GetReservations flattens them into one row per
            /// reservation and takes the room number from the group.
            /// </summary>
            public List<UpdatedReservation> updated_reservations { get; set; }             //更新された予約一覧
            /// <summary>
            /// Holds only reservation IDs. Each one becomes a row that starts with "2".
            /// </summary>
            public List<string> deleted_reservations { get; set; }                          //削除された予約一覧
        }
        public class UpdatedReservation
        {
            public string room_number { get; set; }                                         //部屋番号
            public List<RoomReservation> room_reservations { get; set; }                    //その部屋の予約一覧
        }
        public class RoomReservation
        {
            public string reservation_id { get; set; }                                      //予約ID
            public string pos_member_id { get; set; }                                       //POS会員ID
            public string member_name { get; set; }                                         //会員名
            /// <summary>
            /// Kept as text and parsed with Conversions.ToDate in GetReservations before it is
            /// split into date and time.
            /// </summary>
            public string entry_at { get; set; }                                            //入室日時
            /// <summary>
            /// Parsed with int.Parse, so text that is not an integer makes GetReservations throw.
            /// </summary>
            public string usage_time_minutes { get; set; }                                  //利用時間 [分]
            public string num_people { get; set; }                                          //人数
            public string memo { get; set; }                                                //注意書き
            public string reserved_at { get; set; }                                          //予約日時
            /// <summary>
            /// When this is null, GetReservations writes four "0" entries in its place.
            /// </summary>
            public NumPeopleMemberAttribute num_people_member_attribute { get; set; }//人数(属性別)
            /// <summary>
            /// GetReservations writes number before name, the reverse of the order declared in
            /// ReservationCourse.
            /// </summary>
            public ReservationCourse reservation_course { get; set; }                       //コース
            public string reservation_facilities { get; set; }                              //設備予約
            public string reservation_machines { get; set; }                                //機材予約
        }
        public class NumPeopleMemberAttribute
        {
            /// <summary>
            /// The four counts are copied as text in the order general, student, senior,
            /// parent_and_child.
            /// </summary>
            public string general { get; set; }                                          //一般人数
            public string student { get; set; }                                          //学生人数
            public string senior { get; set; }                                          //シニア人数
            public string parent_and_child { get; set; }                                          //親子人数
        }
        public class ReservationCourse
        {
            public string name { get; set; }                                                //コース名
            public string number { get; set; }                                              //コース仮No.
        }

        //予約登録
        public class ResEntryReservation
        {
            /// <summary>
            /// Returned unchanged by GetReservationID.
            /// </summary>
            public string reservation_id { get; set; }                                      //予約ID
        }



        /// <summary>
        /// There are no fields to set up, so any instance can serve every parsing call.
        /// </summary>
        public JsonController()
        {
        }

        //エラー返却
        public List<string> GetErrorContent(string json)
        {
            // The result always has two elements, the code at index 0 and the message at index 1.
            List<string> ret = new List<string>();
            ResError err = JsonConvert.DeserializeObject<ResError>(json);
            ret.Add(err.code);
            ret.Add(err.message);
            return (ret);
        }

        //POS会員ID返却
        public string GetPosMemberID(String json)
        {
            // Returns only the ID and ignores any other field in the body.
            return (JsonConvert.DeserializeObject<ResSendMember>(json).pos_member_id);
        }

        //会員情報返却
        public List<string> GetMemberInformation(String json)
        {
            // Builds a fixed 15-entry list: eight member fields, three note entries, three
            // ban-reason entries, then the point count.
            List<string> ret = new List<string>();
            ResGetMember response = JsonConvert.DeserializeObject<ResGetMember>(json);
            ret.Add(response.member_info.pos_member_id);
            ret.Add(response.member_info.member_type);
            ret.Add(response.member_info.name);
            ret.Add(response.member_info.name_kana);

            // 1 / 1 / 0001 12:00:00 AM 型の日付は、"0000-00-00" とする
            string birthdate = response.member_info.birth_date.ToString("yyyy-MM-dd");
            // A missing birth date leaves the DateTime default, which formats as "0001-01-01" and
            // is replaced by "0000-00-00".
            if (birthdate == "0001-01-01")
            {
                birthdate = "0000-00-00";
            }
            ret.Add(birthdate);

            ret.Add(response.member_info.sex);
            ret.Add(response.member_info.phone_number);
            ret.Add(response.member_info.email);

            // A missing note still adds three empty strings, so the ban-reason and points entries
            // stay at the same positions.
            if (response.member_note != null)
            {
                ret.Add(response.member_note.description);
                ret.Add(response.member_note.updated_at.ToString("yyyy/MM/dd"));
                ret.Add(response.member_note.updated_at.ToString("HH:mm:ss"));
            }
            else
            {
                ret.Add("");
                ret.Add("");
                ret.Add("");
            }

            // The same three-slot padding as the note, so usable_points always ends up at index
            // 14.
            if (response.member_ban_reason != null)
            {
                ret.Add(response.member_ban_reason.description);
                ret.Add(response.member_ban_reason.updated_at.ToString("yyyy/MM/dd"));
                ret.Add(response.member_ban_reason.updated_at.ToString("HH:mm:ss"));
            }
            else
            {
                ret.Add("");
                ret.Add("");
                ret.Add("");
            }

            // An absent value is written as "0" because usable_points is an int.
            ret.Add(response.usable_points.ToString());
            return (ret);
        }

        //会員一覧返却
        public List<string> GetMemberList(String json)
        {
            // Each member becomes one row rather than separate entries, so ret.Count equals the
            // number of results.
            List<string> ret = new List<string>();
            ResFindMember response = JsonConvert.DeserializeObject<ResFindMember>(json);

            // An empty result list gives one empty string, so the caller still receives a single
            // line.
            if (response.results.Count > 0)
            {
                foreach (FindMemberResults member in response.results)
                {
                    List<string> list = new List<string>();

                    list.Add(member.pos_member_id);
                    list.Add(member.member_type);
                    list.Add(member.name);
                    list.Add(member.name_kana);
                    string birth_date = member.birth_date.ToString("yyyy-MM-dd");
                    // Applies the same "0000-00-00" rule as GetMemberInformation for a birth date
                    // that was not supplied.
                    if (birth_date == "0001-01-01")
                    {
                        birth_date = "0000-00-00";
                    }
                    list.Add(birth_date);
                    list.Add(member.sex);
                    list.Add(member.phone_number);
                    list.Add(member.email);
                    ret.Add(Util.CreateLine(list));
                }
            }
            else
            {
                ret.Add("");
            }
            return (ret);
        }

        //入室登録ID返却
        public string GetEntryID(String json)
        {
            return (JsonConvert.DeserializeObject<ResEntryID>(json).entry_id);
        }

        //部門情報返却
        public List<string> GetDivisions(String json)
        {
            // Each division becomes one row of seven values, with created and updated date-times
            // each split into a "yyyy-MM-dd" date and an "HH:mm:ss" time.
            List<string> ret = new List<string>();
            ResGetDivisions response = JsonConvert.DeserializeObject<ResGetDivisions>(json);

            // With no divisions, the list holds one empty string instead of staying empty.
            if (response.divisions.Count > 0)
            {
                foreach (Division division in response.divisions)
                {
                    List<string> list = new List<string>();
                    list.Add(division.division_code);
                    list.Add(division.name);
                    // The cleaning flag becomes "1" only for the exact text "true".
                    list.Add(division.is_need_call == "true" ? "1" : "0");
                    list.Add(division.created_at.ToString("yyyy-MM-dd"));
                    list.Add(division.created_at.ToString("HH:mm:ss"));
                    list.Add(division.updated_at.ToString("yyyy-MM-dd"));
                    list.Add(division.updated_at.ToString("HH:mm:ss"));

                    ret.Add(Util.CreateLine(list));
                }
            }
            else
            {
                ret.Add("");
            }

            return (ret);
        }

        //部屋タイプ情報返却
        public List<string> GetRoomTypes(String json)
        {
            // Room type rows put the room type code first and the division code fifth, which is
            // not the order declared in RoomType.
            List<string> ret = new List<string>();
            ResGetRoomTypes response = JsonConvert.DeserializeObject<ResGetRoomTypes>(json);

            if (response.room_types.Count > 0)
            {
                foreach (RoomType room_type in response.room_types)
                {
                    List<string> list = new List<string>();
                    list.Add(room_type.room_type_code);
                    list.Add(room_type.name);
                    // The two tax categories come before division_code in the row.
                    list.Add(room_type.tax_category_of_room_fee);
                    list.Add(room_type.tax_category_of_item_fee);
                    list.Add(room_type.division_code);
                    list.Add(room_type.created_at.ToString("yyyy-MM-dd"));
                    list.Add(room_type.created_at.ToString("HH:mm:ss"));
                    list.Add(room_type.updated_at.ToString("yyyy-MM-dd"));
                    list.Add(room_type.updated_at.ToString("HH:mm:ss"));

                    ret.Add(Util.CreateLine(list));
                }
            }
            else
            {
                ret.Add("");
            }

            return (ret);
        }


        //部屋情報返却
        public List<String> GetRooms(String json)
        {
            // Each room becomes a row of fourteen values, in an order the caller depends on, not
            // the declared order.
            List<string> ret = new List<string>();
            ResGetRooms response = JsonConvert.DeserializeObject<ResGetRooms>(json);

            if (response.rooms.Count > 0)
            {
                foreach (Room room in response.rooms)
                {
                    List<string> list = new List<string>();
                    list.Add(room.room_code);
                    list.Add(room.room_number);
                    list.Add(room.name);
                    list.Add(room.room_type_code);
                    // The usable flag is turned into "1" or "0" and sits at the fifth position.
                    list.Add(room.is_usable == "true" ? "1" : "0");
                    list.Add(room.name_pda);
                    list.Add(room.printer_destination_code);
                    list.Add(room.comment);
                    list.Add(room.machine_serial);
                    list.Add(room.color_code);
                    // Created and updated date-times each take two entries, date then time.
                    list.Add(room.created_at.ToString("yyyy-MM-dd"));
                    list.Add(room.created_at.ToString("HH:mm:ss"));
                    list.Add(room.updated_at.ToString("yyyy-MM-dd"));
                    list.Add(room.updated_at.ToString("HH:mm:ss"));

                    ret.Add(Util.CreateLine(list));
                }
            }
            else
            {
                ret.Add("");
            }

            return (ret);
        }

        //料金ラベル情報一覧取得
        public List<string> GetPriceLabels(string json)
        {
            // Each label becomes a five-value row, with the times passed through as text.
            List<string> ret = new List<string>();
            ResGetPriceLabels response = JsonConvert.DeserializeObject<ResGetPriceLabels>(json);

            if (response.price_labels.Count > 0)
            {
                foreach (PriceLabel priceLabel in response.price_labels)
                {
                    List<string> list = new List<string>();
                    list.Add(priceLabel.price_label_code);
                    list.Add(priceLabel.name);
                    list.Add(priceLabel.extended_time);
                    list.Add(priceLabel.minimum_time);
                    list.Add(priceLabel.memo);
                    ret.Add(Util.CreateLine(list));
                }
            }
            else
            {
                ret.Add("");
            }
            return (ret);
        }

        //店舗設定取得
        public List<string> GetShopSettings(string json)
        {
            // The first seven entries are always the weekday label values. The course rows that
            // follow start at index 7.
            List<string> ret = new List<string>();
            ResGetShopSettings response = JsonConvert.DeserializeObject<ResGetShopSettings>(json);

            ret.Add(response.price_label_weekdays.sunday);
            ret.Add(response.price_label_weekdays.monday);
            ret.Add(response.price_label_weekdays.tuesday);
            ret.Add(response.price_label_weekdays.wednesday);
            ret.Add(response.price_label_weekdays.thursday);
            ret.Add(response.price_label_weekdays.friday);
            ret.Add(response.price_label_weekdays.saturday);

            // With one or more courses, each becomes a row, and rows are then padded so there are
            // at least ten course rows.
            if (response.courses.Count > 0)
            {
                foreach (Course course in response.courses)
                {
                    List<string> list = new List<string>();
                    list.Add(course.id);
                    list.Add(course.name);
                    list.Add(course.is_usable == "true" ? "1" : "0");
                    list.Add(course.display_name);
                    list.Add(course.aycd_setting);
                    list.Add(course.aycd_time);
                    list.Add(course.aycd_type);
                    ret.Add(Util.CreateLine(list));
                }
                // For example, three courses make the loop run with i from 3 to 9, adding seven
                // placeholders for ten course rows in total. With ten or more courses nothing is
                // added, so every course still gets written.
                if (response.courses.Count < 10)
                {
                    // 店舗設定取得で返却されるコース設定が10個未満の場合は、不足分を空行で返す
                    for (int i = response.courses.Count; i <= 9; i++)
                    {
                        // The placeholder splits into seven fields, the same count as a course
                        // row, with zeros where the flag and numeric settings would be.
                        ret.Add(",,0,,0,0,");
                    }
                }
            }
            else
            {
                // 店舗設定取得で返却されるコース設定が空の場合は空行を10行返す
                for (int i = 1; i <= 10; i++)
                {
                    // Ten placeholders stand in for the missing courses.
                    ret.Add(",,0,,0,0,");
                }

                // An extra empty string follows here, so an empty course list gives 18 entries,
                // while one to nine courses give 17.
                ret.Add("");
            }

            return (ret);
        }

        //料金ラベル稼働日取得
        public List<string> GetOperatingDays(string json)
        {
            // Unlike the other list methods, an empty array gives an empty list with no
            // placeholder string.
            List<string> ret = new List<string>();
            ResGetOperatingDays response = JsonConvert.DeserializeObject<ResGetOperatingDays>(json);

            foreach (PriceLabelOperatingDays operatingday in response.price_label_operating_days)
            {
                List<string> list = new List<string>();
                // The date comes first and the label code second.
                list.Add(operatingday.date);
                list.Add(operatingday.price_label_code);
                ret.Add(Util.CreateLine(list));
            }

            return (ret);
        }

        //部屋料金情報一覧取得
        public List<string> GetRoomPrices(string json)
        {
            // Builds one output row per non-null price detail, sorted, or a single empty string
            // when there are no room prices.
            List<string> ret = new List<string>();
            ResGetRoomPrices response = JsonConvert.DeserializeObject<ResGetRoomPrices>(json);

            //取得データがあればPDAに渡す形に整形する
            if (response.room_prices.Count > 0)
            {
                // Created fresh here because deserialization leaves this field alone.
                // RoomPricesSort below depends on it being filled first.
                response._RoomPrices = new List<RoomPriceData>();  //受取完了表示用の部屋価格数のカウントに使用
                //jsonデータを整形（price_type_1,price_type_2でデータを分けているため）
                foreach (RoomPrice rp in response.room_prices)
                {
                    // For example, if one entry has both types and another has only price_type_2,
                    // three rows are produced: two with price_type "1" and "2", and one with "2".
                    if (rp.price_type_1 != null)
                        response._RoomPrices.Add(rp.CreateRoomPriceData(1));
                    if (rp.price_type_2 != null)
                        response._RoomPrices.Add(rp.CreateRoomPriceData(2));
                }


                //データを料金コード 料金ラベルコード 部屋ﾀｲﾌﾟｺｰﾄﾞ ｺｰｽNo.の順にソート
                response.RoomPricesSort();

                // Rows are written after sorting, so the output order follows CompareRoomPrices
                // and not the order in the JSON.
                foreach (RoomPriceData row in response._RoomPrices)
                {
                    List<string> list = new List<string>();
                    list.Add(row.price_type);
                    list.Add(row.price_table_number);     //価格表No.
                    list.Add(row.price_label_code);
                    list.Add(row.room_type_code);
                    list.Add(row.course_priority);
                    list.Add(row.start_at);
                    list.Add(row.end_at);
                    list.Add(row.max_people);
                    list.Add(row.is_free_time);   //フリータイム区分
                    list.Add(row.applicable_end_at);          //適用終了時刻
                    list.Add(row.time_unit);
                    // A missing price or extended price is written as the text "null" so the field
                    // is still present. Other null fields are passed to Util.CreateLine as null.
                    list.Add(row.price == null? "null": row.price);
                    list.Add(row.extended_price == null? "null": row.extended_price);
                    list.Add(row.method);
                    list.Add(row.is_carry_over_disabled);     //前日繰り越し禁止
                    list.Add(row.is_no_extension);            //延長不可
                    list.Add(row.is_one_drink_required);      //ワンドリンク必須
                    ret.Add(Util.CreateLine(list));
                }
            }
            else
            {
                ret.Add("");
            }

            return (ret);
        }

        //差分予約情報一覧取得
        public List<string> GetReservations(string json)
        {
            // Output starts with the last-updated date and time. Then come rows starting with "1"
            // for updated reservations and rows starting with "2" for deleted ones.
            List<string> ret = new List<string>();
            ResQueryReservations response = JsonConvert.DeserializeObject<ResQueryReservations>(json);

            // 差分予約情報の最終更新日時 ex.2023/07/20 ⇒ 2023-07-20 への処理
            ret.Add(response.last_updated_at.ToString("yyyy-MM-dd"));
            // Comes right after the date entry and uses a 24-hour "HH:mm:ss" format.
            ret.Add(response.last_updated_at.ToString("HH:mm:ss"));

            // 予約一覧を受け取り要素を分ける
            if (response.updated_reservations.Count > 0)
            {
                // Rooms and their reservations are walked in JSON order, giving one row per
                // reservation with no sorting.
                foreach (UpdatedReservation updatedReservation in response.updated_reservations)
                {
                    foreach (RoomReservation roomReservation in updatedReservation.room_reservations)
                    {
                        List<string> list = new List<string>();
                        // The leading "1" marks an updated or new reservation, as opposed to the
                        // "2" used for deleted rows below.
                        list.Add("1");

                        list.Add(roomReservation.reservation_id);
                        list.Add(updatedReservation.room_number);
                        list.Add(roomReservation.pos_member_id);

                        // Conversions.ToDate parses the text with Visual Basic conversion rules
                        // and throws if the text cannot be read as a date.
                        DateTime entry_at = Conversions.ToDate(roomReservation.entry_at);
                        list.Add(entry_at.ToString("yyyy-MM-dd"));
                        list.Add(entry_at.ToString("HH:mm:ss"));

                        // Minutes are turned into a TimeSpan so that hours and minutes can be
                        // split out below.
                        TimeSpan usage_time_minutes = TimeSpan.FromMinutes(int.Parse(roomReservation.usage_time_minutes));
                        // [分]の部分が-00:-01のような形で来てしまわれるため、それを回避するための処理を追加
                        string sign = (usage_time_minutes.Ticks < 0) ? "-" : "";
                        // Formatting each part of a negative span separately would put a minus on
                        // both hours and minutes. Working on the absolute value and adding one
                        // sign in front gives a single minus.
                        TimeSpan absDuration = TimeSpan.FromTicks(Math.Abs(usage_time_minutes.Ticks));    // 絶対値を取る
                        // For example, 90 gives "01:30", -1 gives "-00:01", and 1500 gives
                        // "25:00", because TotalHours is not wrapped into days.
                        list.Add($"{sign}{(int)absDuration.TotalHours:D2}:{absDuration.Minutes:D2}");

                        list.Add(roomReservation.num_people);
                        list.Add(roomReservation.memo);

                        DateTime reserved_at = Conversions.ToDate(roomReservation.reserved_at);
                        list.Add(reserved_at.ToString("yyyy-MM-dd"));
                        list.Add(reserved_at.ToString("HH:mm:ss"));

                        // The member name comes after the reserved date-time, not next to
                        // pos_member_id.
                        list.Add(roomReservation.member_name);

                        // Absent counts become four "0" entries, so the columns after them keep
                        // their positions.
                        if (roomReservation.num_people_member_attribute != null)
                        {
                            list.Add(roomReservation.num_people_member_attribute.general);
                            list.Add(roomReservation.num_people_member_attribute.student);
                            list.Add(roomReservation.num_people_member_attribute.senior);
                            list.Add(roomReservation.num_people_member_attribute.parent_and_child);
                        }
                        else
                        {
                            list.Add("0");
                            list.Add("0");
                            list.Add("0");
                            list.Add("0");
                        }

                        // reservation_course is read without a null check, so each reservation is
                        // expected to carry a course object.
                        list.Add(roomReservation.reservation_course.number);
                        list.Add(roomReservation.reservation_course.name);
                        // Machines come before facilities, and a null value becomes an empty
                        // string.
                        list.Add(roomReservation.reservation_machines != null ? roomReservation.reservation_machines : "");
                        list.Add(roomReservation.reservation_facilities != null ? roomReservation.reservation_facilities : "");

                        ret.Add(Util.CreateLine(list));
                    }
                }
            }
            // 削除予約情報を取得
            if (response.deleted_reservations.Count > 0)
            {
                foreach (string deletedReservationId in response.deleted_reservations)
                {
                    // Only the ID is known for a deleted reservation, so the remaining columns are
                    // written as empty fields after the "2" marker.
                    ret.Add("2," + deletedReservationId + ",,,,,,,,,,,,,,,,,,");
                }
            }

            return (ret);

        }

        //予約登録ID返却
        public string GetReservationID(String json)
        {
            // Returns only the new reservation's ID from the registration response.
            return (JsonConvert.DeserializeObject<ResEntryReservation>(json).reservation_id);
        }
    }

}
