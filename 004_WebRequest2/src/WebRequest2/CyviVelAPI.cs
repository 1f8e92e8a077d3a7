/*
 * Wraps a member server's HTTP API: each public Req method picks an endpoint path and HTTP verb,
 * calls HTTPRequest, and flattens the outcome into a list of strings handed to WebResult.
 * HTTPRequest resolves the host on a side thread and sends the request with asynchronous
 * callbacks. It then polls until WriteAsync or ReadAsync has stored status, body or error in the
 * instance's public fields and set _Complete. Each call resets _Complete and reads those shared
 * fields afterwards, so calls on one instance must run one after another.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Windows.Forms;

namespace WebRequest2
{
    public class CyviVelAPI
    {
        /// <summary>
        /// Read once when the type is initialized; when the BaseUrl app setting is absent, the
        /// fixed fallback is used. Every endpoint path below is appended to it unchanged.
        /// </summary>
        private static readonly string BASE_URL = System.Configuration.ConfigurationManager.AppSettings["BaseUrl"] ?? "https://pos-api.members.example";
        private const string URL_HEALTH = "/health";
        private const string URL_SENDMEMBER = "/members/card";
        /// <summary>
        /// Templates with {0} are filled by string.Format in the calling method; here the member
        /// code becomes the pos_member_id query value.
        /// </summary>
        private const string URL_RECVMEMBER = "/members?pos_member_id={0}";
        private const string URL_SENDSPNOTES = "/members/note";
        private const string URL_FINDMEMBER_CARD = "/members/search/card";
        private const string URL_FINDMEMBER_APP = "/members/search/app";
        private const string URL_FINDMEMBER_OLDAPP = "/members/search/old-app";
        private const string URL_ENTRYROOM = "/entry";
        private const string URL_UPDATEROOM = "/entry/{0}";
        private const string URL_CANCELROOM = "/entry/{0}/cancel";
        private const string URL_SENDSALES = "/sales";
        private const string URL_CANCELSALES = "/sales/cancel";
        private const string URL_ENTRYROOM2 = "/v2/entry";
        private const string URL_UPDATEROOM2 = "/v2/entry/{0}";
        /// <summary>
        /// Same path as URL_UPDATEROOM2; the two calls differ only in verb, PUT for update and
        /// DELETE for cancel.
        /// </summary>
        private const string URL_CANCELROOM2 = "/v2/entry/{0}";
        private const string URL_PROVENTRYROOM = "/v2/provisional-entries";
        /// <summary>
        /// The room number goes into the query string, and the request is sent as DELETE without a
        /// body.
        /// </summary>
        private const string URL_PROVCANCELROOM = "/v2/provisional-entries?room_number={0}";
        private const string URL_SENDSALES2 = "/v2/sales";
        private const string URL_CANCELSALES2 = "/v2/sales/cancel";
        private const string URL_GETDIVISIONS = "/v2/divisions";
        private const string URL_GETROOMTYPES = "/v2/room-types";
        private const string URL_GETROOMS = "/v2/rooms";
        private const string URL_GETPRICELABELS = "/v2/price-labels";
        private const string URL_GETSHOPSETTINGS = "/v2/shop-settings";
        private const string URL_GETOPERATINGDAYS = "/v2/price-label-operating-days";
        private const string URL_GETROOMPRICES = "/v2/room-prices";
        private const string URL_CLEANING = "/v2/rooms/{0}/cleaning";
        private const string URL_CLEANINGCOMPLETED = "/v2/rooms/{0}/cleaning-completed";
        /// <summary>
        /// Filled with the caller's lastupdated string by string.Format, exactly as passed in.
        /// </summary>
        private const string URL_QUERYRESERVATIONS = "/v2/reservations/updates?last_updated_at={0}";
        private const string URL_ENTRYRESERVATION = "/v2/reservations";
        private const string URL_UPDATERESERVATION = "/v2/reservations/{0}";
        /// <summary>
        /// Same path as URL_UPDATERESERVATION; ReqUpdateReservation sends PUT with a body and
        /// ReqDeleteReservation sends DELETE without one.
        /// </summary>
        private const string URL_DELETERESERVATION = "/v2/reservations/{0}";
        private const string URL_CLOSING = "/v2/shops/close";
        /// <summary>
        /// Milliseconds. Used as HttpWebRequest.Timeout, as the limit of each asynchronous wait and
        /// as the DNS lookup limit. Each wait is measured on its own, so one call can sit through
        /// several of these periods in turn.
        /// </summary>
        private const int REQ_TIMEOUT = 5000;
        private const string REQ_USERAGENT = "KARAOKE POS";
        /// <summary>
        /// Set as Content-Type only when a request carries a body.
        /// </summary>
        private const string REQ_CONTENTTYPE = "application/json";

        /// <summary>
        /// User-facing error texts put into ResultData's error message for timeouts, connection
        /// failures (including a DNS timeout) and internal exceptions respectively.
        /// </summary>
        private const string MSG_TIMEOUT = "会員サーバへのリクエスト送信がタイムアウトしました。";
        private const string MSG_CONNECTFAILURE = "会員サーバに接続できませんでした。";
        private const string MSG_INTERNALERROR = "POS内部エラーが発生しました。";

        /// <summary>
        /// Verb names passed straight to HttpWebRequest.Method.
        /// </summary>
        public const string POST = "POST";
        public const string GET = "GET";
        public const string PUT = "PUT";
        public const string DELETE = "DELETE";

        /// <summary>
        /// Version labels compared by string equality with the ver argument of the room and sales
        /// methods; a ver matching neither label sends nothing.
        /// </summary>
        private string _V1;
        private string _V2;
        /// <summary>
        /// Sent on every request as the X-API-Key header.
        /// </summary>
        private string _Key;
        /// <summary>
        /// Sent as X-Shop-Number, zero-padded to at least three digits.
        /// </summary>
        private int _ShopNo;
        /// <summary>
        /// Results written by WriteAsync and ReadAsync on callback threads and read by HTTPRequest
        /// once _Complete is true.
        /// </summary>
        public int _StatusCode;
        public string _ResponoseContent;
        /// <summary>
        /// Cleared at the start of each request and set by a callback when status, body or error is
        /// final; HTTPRequest's wait loop spins until it is true.
        /// </summary>
        public bool _Complete;
        public string _ErrorMessage;
        /// <summary>
        /// Parses response JSON into the string fields appended after the header entries.
        /// </summary>
        public JsonController _JC;

        /// <summary>
        /// Shared default instance; the constructor stays public, and any further instance keeps
        /// its own result fields.
        /// </summary>
        public static CyviVelAPI Instance = new CyviVelAPI();

        /// <summary>
        /// Sets the version labels that the ver arguments are compared with.
        /// </summary>
        public CyviVelAPI()
        {
            V1 = "V1";
            V2 = "V2";
            _Complete = false;
            _JC = new JsonController();
        }

        public string V1
        {
            get { return _V1; }
            set { _V1 = value; }
        }

        public string V2
        {
            get { return _V2; }
            set { _V2 = value; }
        }

        public string Key
        {
            get { return _Key; }
            set { _Key = value; }
        }

        public int ShopNo
        {
            get { return _ShopNo; }
            set { _ShopNo = value; }
        }

        /// <summary>
        /// Returns the same object as the Instance field.
        /// </summary>
        public static CyviVelAPI GetInstance()
        {
            return Instance;
        }

        /// <summary>
        /// Every Req method follows this pattern. IsError first catches the internal codes
        /// HTTPRequest uses for timeouts, connection failures and exceptions. Next comes the
        /// endpoint's expected success status, here 200. Anything else is an HTTP error, and its
        /// JSON body goes through SetErrorContent. The health check sends no body.
        /// </summary>
        public WebResult ReqHealthCheck()
        {
            ResultData result = HTTPRequest("HEALTH", URL_HEALTH, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Succeeds only on 201. The pos member id is the last entry in every branch, holding the
        /// parsed id on success and an empty string on failure.
        /// </summary>
        public WebResult ReqSendMember()
        {
            ResultData result = HTTPRequest("SENDMEMBER", URL_SENDMEMBER, POST, true);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
                content.Add("");
            }
            else if (result.StatusCode == 201)
            {
                content = SetContent(result, false);
                content.Add(_JC.GetPosMemberID(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
                content.Add("");
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Fetches one member by code with GET; on 200 the member fields parsed by
        /// GetMemberInformation follow the three header entries.
        /// </summary>
        public WebResult ReqGetMember(string code)
        {
            ResultData result = HTTPRequest("RECVMEMBER", string.Format(URL_RECVMEMBER, code), GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
                // Failure results get fifteen empty strings after the header instead of member
                // fields; the HTTP-error branch below appends the same padding.
                for (int i = 1; i <= 15; i++)
                {
                    content.Add("");
                }
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetMemberInformation(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
                for (int i = 1; i <= 15; i++)
                {
                    content.Add("");
                }
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Sends the request JSON with PUT and treats 200 as success; no fields are parsed from the
        /// response.
        /// </summary>
        public WebResult ReqSendSpNotes()
        {
            ResultData result = HTTPRequest("SENDSPNOTES", URL_SENDSPNOTES, PUT, true);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// type selects the search endpoint: APP, CARD or OLDAPP. Any other value leaves url empty,
        /// so the POST goes to BASE_URL itself.
        /// </summary>
        public WebResult ReqFindMember(string type)
        {
            string url = "";
            switch (type)
            {
                case "APP":
                    url = URL_FINDMEMBER_APP;
                    break;
                case "CARD":
                    url = URL_FINDMEMBER_CARD;
                    break;
                case "OLDAPP":
                    url = URL_FINDMEMBER_OLDAPP;
                    break;
            }
            // The type is appended to the log tag, for example FINDMEMBER_CARD, so searches can be
            // told apart in the log.
            ResultData result = HTTPRequest("FINDMEMBER_" + type, url, POST, true);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                // Matched members are appended as GetMemberList returns them; their number depends
                // on the response.
                content.AddRange(_JC.GetMemberList(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Registers a room entry through the V1 or V2 endpoint; on 200 the server's entry id is
        /// added as the last entry, otherwise an empty string takes its place.
        /// </summary>
        public WebResult ReqEntryRoom(string ver)
        {
            // Stays a default ResultData when ver matches neither label, and is then classified
            // like any other result.
            ResultData result = new ResultData();
            if (ver == V1)
            {
                result = HTTPRequest("ENTRYROOM", URL_ENTRYROOM, POST, true);
            }
            else if (ver == V2)
            {
                result = HTTPRequest("ENTRYROOM2", URL_ENTRYROOM2, POST, true);
            }
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
                content.Add("");
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.Add(_JC.GetEntryID(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
                content.Add("");
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Updates entry entryid through the version's endpoint; the body always comes from the
        /// request JSON.
        /// </summary>
        public WebResult ReqUpdateRoom(string entryid, string ver)
        {
            ResultData result = new ResultData();
            if (ver == V1)
            {
                result = HTTPRequest("UPDATEROOM", string.Format(URL_UPDATEROOM, entryid), PUT, true);
            }
            else if (ver == V2)
            {
                result = HTTPRequest("UPDATEROOM2", string.Format(URL_UPDATEROOM2, entryid), PUT, true);
            }
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if ((ver == V1 && result.StatusCode == 200) || (ver == V2 && result.StatusCode == 204))
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// V1 cancels with POST to the cancel sub-path and V2 with DELETE on the entry itself;
        /// neither sends a body, and both expect 204.
        /// </summary>
        public WebResult ReqCancelRoom(string entryid, string ver)
        {
            ResultData result = new ResultData();
            if (ver == V1)
            {
                result = HTTPRequest("CANCELROOM", string.Format(URL_CANCELROOM, entryid), POST, false);
            }
            else if (ver == V2)
            {
                result = HTTPRequest("CANCELROOM2", string.Format(URL_CANCELROOM2, entryid), DELETE, false);
            }
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Posts sales data to the version's endpoint; both versions expect 204 and parse nothing
        /// from the response.
        /// </summary>
        public WebResult ReqSendSales(string ver)
        {
            ResultData result = new ResultData();
            if (ver == V1)
            {
                result = HTTPRequest("SENDSALES", URL_SENDSALES, POST, true);
            }
            else if (ver == V2)
            {
                result = HTTPRequest("SENDSALES2", URL_SENDSALES2, POST, true);
            }
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Unlike ReqSendSales, success here is 200 and the response carries an entry id. That id
        /// becomes the last entry, or an empty string does on failure.
        /// </summary>
        public WebResult ReqCancelSales(string ver)
        {
            ResultData result = new ResultData();
            if (ver == V1)
            {
                result = HTTPRequest("CANCELSALES", URL_CANCELSALES, POST, true);
            }
            else if (ver == V2)
            {
                result = HTTPRequest("CANCELSALES2", URL_CANCELSALES2, POST, true);
            }
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
                content.Add("");
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.Add(_JC.GetEntryID(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
                content.Add("");
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Posts a provisional entry built from the request JSON; 204 is success.
        /// </summary>
        public WebResult ReqProvEntryRoom()
        {
            ResultData result = HTTPRequest("PROVENTRYROOM", URL_PROVENTRYROOM, POST, true);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Removes the provisional entry for roomno by DELETE with no body; 204 is success.
        /// </summary>
        public WebResult ReqProvCancelRoom(string roomno)
        {
            ResultData result = HTTPRequest("PROVCANCELROOM", string.Format(URL_PROVCANCELROOM, roomno), DELETE, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// The catalog reads from here on are plain GETs. On 200 the matching JsonController parser
        /// appends its fields after the header. No padding is added on failure, so callers must
        /// check the status before reading past the header.
        /// </summary>
        public WebResult ReqGetDivisions()
        {
            ResultData result = HTTPRequest("GETDIVISIONS", URL_GETDIVISIONS, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetDivisions(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        public WebResult ReqGetRoomTypes()
        {
            ResultData result = HTTPRequest("GETROOMTYPES", URL_GETROOMTYPES, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetRoomTypes(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        public WebResult ReqGetRooms()
        {
            ResultData result = HTTPRequest("GETROOMS", URL_GETROOMS, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetRooms(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Price labels parsed by GetPriceLabels follow the three header entries on 200.
        /// </summary>
        public WebResult ReqGetPriceLabels()
        {
            ResultData result = HTTPRequest("GETPRICELABELS", URL_GETPRICELABELS, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetPriceLabels(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Shop settings are appended as GetShopSettings returns them.
        /// </summary>
        public WebResult ReqGetShopSettings()
        {
            ResultData result = HTTPRequest("GETSHOPSETTINGS", URL_GETSHOPSETTINGS, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetShopSettings(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        public WebResult ReqGetOperatingDays()
        {
            ResultData result = HTTPRequest("GETOPERATINGDAYS", URL_GETOPERATINGDAYS, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetOperatingDays(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Room prices parsed by GetRoomPrices follow the header on 200; any other status gives
        /// only header or error fields.
        /// </summary>
        public WebResult ReqGetRoomPrices()
        {
            ResultData result = HTTPRequest("GETROOMPRICES", URL_GETROOMPRICES, GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetRoomPrices(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Marks roomno as being cleaned with a POST without a body, expecting 204.
        /// </summary>
        public WebResult ReqCleaning(string roomno)
        {
            ResultData result = HTTPRequest("CLEANING", string.Format(URL_CLEANING, roomno), POST, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Same shape as ReqCleaning but against the cleaning-completed path.
        /// </summary>
        public WebResult ReqCleaningCompleted(string roomno)
        {
            ResultData result = HTTPRequest("CLEANINGCOMPLETED", string.Format(URL_CLEANINGCOMPLETED, roomno), POST, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Asks for reservations changed since lastupdated; on 200 the output of GetReservations
        /// follows the header.
        /// </summary>
        public WebResult ReqQueryReservations(string lastupdated)
        {
            ResultData result = HTTPRequest("QUERYRESERVATIONS", string.Format(URL_QUERYRESERVATIONS, lastupdated), GET, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.AddRange(_JC.GetReservations(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Creates a reservation from the request JSON, and on 200 the new reservation id is
        /// appended. Unlike ReqSendMember, no placeholder is added on failure, so the id entry
        /// exists only on success.
        /// </summary>
        public WebResult ReqEntryReservation()
        {
            ResultData result = HTTPRequest("ENTRYRESERVATION", URL_ENTRYRESERVATION, POST, true);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 200)
            {
                content = SetContent(result, false);
                content.Add(_JC.GetReservationID(result.Json));
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Replaces reservation reservationid with PUT and the request JSON; 204 is success.
        /// </summary>
        public WebResult ReqUpdateReservation(string reservationid)
        {
            ResultData result = HTTPRequest("UPDATERESERVATION", string.Format(URL_UPDATERESERVATION, reservationid), PUT, true);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Sends DELETE without a body on the same path as the update; 204 is success.
        /// </summary>
        public WebResult ReqDeleteReservation(string reservationid)
        {
            ResultData result = HTTPRequest("DELETERESERVATION", string.Format(URL_DELETERESERVATION, reservationid), DELETE, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Posts a shop-close request without a body; 204 is success.
        /// </summary>
        public WebResult ReqClosing()
        {
            ResultData result = HTTPRequest("CLOSING", URL_CLOSING, POST, false);
            List<string> content = new List<string>();
            if (IsError(result.StatusCode))
            {
                content = SetContent(result, true);
            }
            else if (result.StatusCode == 204)
            {
                content = SetContent(result, false);
            }
            else
            {
                content = SetErrorContent(result);
            }
            return new WebResult(content);
        }

        /// <summary>
        /// Sends one request and turns every outcome into a ResultData holding a status code, a
        /// JSON body or an error text. log tags the log lines. reqbody decides whether Content-Type
        /// is set and whether the request-stream path or the direct response path is used.
        /// Timeouts, connection failures and internal exceptions come back as ErrorCode values
        /// instead of being thrown.
        /// </summary>
        private ResultData HTTPRequest(string log, string url, string method, bool reqbody)
        {
            // A process-wide setting, reapplied on each call, that allows TLS 1.0 through 1.2.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(BASE_URL + url);
            // No proxy is used, so the request connects to the server directly.
            request.Proxy = null;
            // Applies to synchronous request work only; the asynchronous waits below enforce
            // REQ_TIMEOUT through WaitOne instead.
            request.Timeout = REQ_TIMEOUT;
            // Sends the body straight after the headers rather than waiting for a 100-Continue
            // reply first.
            request.ServicePoint.Expect100Continue = false;
            request.UserAgent = REQ_USERAGENT;
            request.Method = method;
            if (reqbody)
            {
                request.ContentType = REQ_CONTENTTYPE;
            }
            request.Headers.Add("X-API-Key", Key);
            // D3 pads to three digits: shop 7 becomes 007 and 42 becomes 042, while 1234 stays
            // 1234.
            request.Headers.Add("X-Shop-Number", ShopNo.ToString("D3"));

            try
            {
                // Cleared before any callback can start, so the wait loop below only sees this
                // request's completion.
                _Complete = false;
                Logger.Write(log, "Request={0}", new object[] { request.Address.ToString() });
                // Resolves the host first under its own 5000 ms limit. A timeout throws
                // TimeoutException, which is reported below as a connection failure. The resolved
                // addresses are only logged.
                GetHostAddresses(request.Address.Host);

                if (reqbody)
                {
                    // The request JSON is encoded as Shift_JIS into memory and then converted to
                    // UTF-8 bytes for sending.
                    string json = Util.ReadReqJson();
                    using (MemoryStream stream = new MemoryStream())
                    {
                        using (StreamWriter writer = new StreamWriter(stream, Util.Shift_JIS))
                        {
                            writer.Write(json);
                        }
                        // The writer's using block has already closed it, flushing all text into
                        // the stream; MemoryStream.ToArray still works on a closed stream.
                        byte[] body = Util.ConvertSJISToUTF8(stream.ToArray());
                        Logger.Write(log, "RequestBody={0}", new object[] { Util.UTF8.GetString(body) });
                        // The content length is the UTF-8 byte count, not the character count; one
                        // kana character takes three bytes, so two kana count as six.
                        request.ContentLength = body.Length;
                        // WriteAsync receives the request and body through AsyncWriteObject,
                        // writes the body and then starts the response read itself.
                        IAsyncResult writeResult = request.BeginGetRequestStream(new AsyncCallback(WriteAsync), new AsyncWriteObject(request, body));
                        // If getting the request stream does not finish within 5000 ms, the
                        // request is aborted and a timeout result is returned without waiting for
                        // _Complete.
                        if (!writeResult.AsyncWaitHandle.WaitOne(REQ_TIMEOUT, false))
                        {
                            request.Abort();
                            Logger.Write(log, "WriteAsync Timeout", new object[0]);
                            return new ResultData(ErrorCode.WEB_ERROR, null, MSG_TIMEOUT);
                        }
                    }
                }
                else
                {
                    // Without a body the response is requested directly, and ReadAsync stores the
                    // outcome.
                    IAsyncResult readResult = request.BeginGetResponse(new AsyncCallback(ReadAsync), new AsyncReadObject(request));
                    if (!readResult.AsyncWaitHandle.WaitOne(REQ_TIMEOUT, false))
                    {
                        request.Abort();
                        Logger.Write(log, "ReadAsync Timeout", new object[0]);
                        return new ResultData(ErrorCode.WEB_ERROR, null, MSG_TIMEOUT);
                    }
                }

                // Spins on the calling thread, checking _Complete at most every 500 ms, so the
                // return can lag completion by up to about half a second. The loop has no limit of
                // its own and ends only when a callback sets the flag.
                DateTime lastCheck = DateTime.Now;
                while (true)
                {
                    if (DateTime.Now.Subtract(lastCheck).TotalMilliseconds >= 500d)
                    {
                        lastCheck = DateTime.Now;
                        Logger.Write(log, "リクエストが完了するまで待機", new object[0]);
                        if (_Complete)
                        {
                            break;
                        }
                    }
                }

                // Internal exceptions and transport errors are mapped to messages first. Any other
                // status, including HTTP error codes from a ProtocolError, is returned with the
                // body when one was read.
                Logger.Write(log, "Response={0},{1}", new object[] { _StatusCode, _ErrorMessage });
                if (_StatusCode == ErrorCode.GENERIC_EXC)
                {
                    return new ResultData(_StatusCode, null, MSG_INTERNALERROR);
                }
                if (_StatusCode == ErrorCode.WEB_ERROR)
                {
                    return new ResultData(_StatusCode, null, _ErrorMessage);
                }
                if (!string.IsNullOrEmpty(_ResponoseContent))
                {
                    Logger.Write(log, "ResponseBody={0}", new object[] { _ResponoseContent });
                    return new ResultData(_StatusCode, _ResponoseContent, null);
                }
                // Responses without a body, such as a 204, give a ResultData with neither JSON nor
                // message.
                return new ResultData(_StatusCode, null, null);
            }
            catch (WebException ex)
            {
                // Raised synchronously by the calls above rather than inside a callback, and
                // handled the same way the callbacks handle it.
                if (ex.Status == WebExceptionStatus.ConnectFailure)
                {
                    Logger.Write(log, "ConnectFailure：{0}", new object[] { ex.ToString() });
                    return new ResultData(ErrorCode.WEB_ERROR, null, MSG_CONNECTFAILURE);
                }
                // A non-success HTTP status: its code and body are returned so the caller's
                // SetErrorContent can parse the server's error JSON. For example, a 400 reply
                // becomes ResultData(400, body, null).
                if (ex.Status == WebExceptionStatus.ProtocolError)
                {
                    Logger.Write(log, "ProtocolError：{0}", new object[] { ex.ToString() });
                    HttpWebResponse response = (HttpWebResponse)ex.Response;
                    int statusCode = (int)response.StatusCode;
                    string body = Util.ReadResStream(response.GetResponseStream());
                    Logger.Write(log, "StatusCode={0},{1},ResponseBody={2}", new object[] { statusCode, response.StatusCode.ToString(), body });
                    return new ResultData(statusCode, body, null);
                }
                Logger.Write(log, ex.ToString(), new object[0]);
                return new ResultData(ErrorCode.WEB_ERROR, null, ex.Message);
            }
            catch (TimeoutException)
            {
                // Comes from GetHostAddresses when the DNS lookup exceeds 5000 ms, and is reported
                // with the connection-failure message.
                return new ResultData(ErrorCode.WEB_ERROR, null, MSG_CONNECTFAILURE);
            }
            catch (Exception ex)
            {
                // Any other failure becomes GENERIC_EXC with the internal-error message after
                // being logged.
                Logger.Write(log, ex.ToString(), new object[0]);
                return new ResultData(ErrorCode.GENERIC_EXC, null, MSG_INTERNALERROR);
            }
        }

        /// <summary>
        /// Runs on a callback thread after BeginGetRequestStream: it writes the body, then starts
        /// the response read and waits up to 5000 ms for it. Every path leaves _Complete set,
        /// either here or in ReadAsync.
        /// </summary>
        private void WriteAsync(IAsyncResult ar)
        {
            AsyncWriteObject state = (AsyncWriteObject)ar.AsyncState;
            HttpWebRequest request = state.Request;
            Logger.Write("WriteAsync", "Start", new object[0]);
            try
            {
                // Disposing the stream finishes the body so that the response can be requested.
                using (Stream stream = request.EndGetRequestStream(ar))
                {
                    stream.Write(state.Data, 0, state.Data.Length);
                }
                IAsyncResult readResult = request.BeginGetResponse(new AsyncCallback(ReadAsync), new AsyncReadObject(request));
                // This wait blocks the callback thread, not the caller, whose loop keeps polling
                // _Complete.
                if (!readResult.AsyncWaitHandle.WaitOne(REQ_TIMEOUT, false))
                {
                    request.Abort();
                    Logger.Write("WriteAsync", "ReadAsync Timeout", new object[0]);
                    _StatusCode = ErrorCode.WEB_ERROR;
                    _ErrorMessage = MSG_TIMEOUT;
                    _Complete = true;
                }
            }
            catch (WebException ex)
            {
                // WEB_ERROR is the default; the ProtocolError case replaces it with the real HTTP
                // status.
                _StatusCode = ErrorCode.WEB_ERROR;
                switch (ex.Status)
                {
                    case WebExceptionStatus.ConnectFailure:
                        Logger.Write("WriteAsync", "ConnectFailure：{0}", new object[] { ex.ToString() });
                        _ErrorMessage = MSG_CONNECTFAILURE;
                        break;
                    case WebExceptionStatus.ProtocolError:
                        Logger.Write("WriteAsync", "ProtocolError：{0}", new object[] { ex.ToString() });
                        HttpWebResponse response = (HttpWebResponse)ex.Response;
                        _StatusCode = (int)response.StatusCode;
                        _ResponoseContent = Util.ReadResStream(response.GetResponseStream());
                        break;
                    default:
                        Logger.Write("WriteAsync", ex.ToString(), new object[0]);
                        _ErrorMessage = ex.Message;
                        break;
                }
                _Complete = true;
            }
            catch (Exception ex)
            {
                Logger.Write("WriteAsync", ex.ToString(), new object[0]);
                // No message is stored for unexpected failures; HTTPRequest substitutes the
                // internal-error text whenever it sees GENERIC_EXC.
                _StatusCode = ErrorCode.GENERIC_EXC;
                _Complete = true;
            }
            Logger.Write("WriteAsync", "End", new object[0]);
        }

        /// <summary>
        /// Completes the response started by HTTPRequest or WriteAsync and stores its status and
        /// body in the shared fields.
        /// </summary>
        private void ReadAsync(IAsyncResult ar)
        {
            HttpWebRequest request = ((AsyncReadObject)ar.AsyncState).Request;
            try
            {
                // EndGetResponse returns here only for success statuses; error statuses arrive as
                // a WebException with ProtocolError.
                using (HttpWebResponse response = (HttpWebResponse)request.EndGetResponse(ar))
                {
                    Logger.Write("ReadAsync", "Response={0}:{1}", new object[] { ((int)response.StatusCode).ToString(), response.StatusCode.ToString() });
                    _StatusCode = (int)response.StatusCode;
                    _ResponoseContent = Util.ReadResStream(response.GetResponseStream());
                }
                // Set after the body is stored, because HTTPRequest reads the fields as soon as it
                // sees the flag.
                _Complete = true;
            }
            catch (WebException ex)
            {
                _StatusCode = ErrorCode.WEB_ERROR;
                switch (ex.Status)
                {
                    case WebExceptionStatus.ConnectFailure:
                        Logger.Write("ReadAsync", "ConnectFailure：{0}", new object[] { ex.ToString() });
                        _ErrorMessage = MSG_CONNECTFAILURE;
                        break;
                    // Keeps the HTTP status and error body, so the Req method treats this as a
                    // server reply rather than a transport failure.
                    case WebExceptionStatus.ProtocolError:
                        Logger.Write("ReadAsync", "ProtocolError：{0}", new object[] { ex.ToString() });
                        HttpWebResponse response = (HttpWebResponse)ex.Response;
                        _StatusCode = (int)response.StatusCode;
                        _ResponoseContent = Util.ReadResStream(response.GetResponseStream());
                        break;
                    default:
                        Logger.Write("ReadAsync", ex.ToString(), new object[0]);
                        _ErrorMessage = ex.Message;
                        break;
                }
                _Complete = true;
            }
            catch (Exception ex)
            {
                Logger.Write("ReadAsync", ex.ToString(), new object[0]);
                _StatusCode = ErrorCode.GENERIC_EXC;
                _Complete = true;
            }
        }

        /// <summary>
        /// True only for the two internal codes that HTTPRequest puts in place of real HTTP
        /// statuses.
        /// </summary>
        private bool IsError(int code)
        {
            return code == ErrorCode.WEB_ERROR || code == ErrorCode.GENERIC_EXC;
        }

        /// <summary>
        /// Builds the three-entry header: status code, a fixed "0", then the error message or an
        /// empty string. A 200 gives "200", "0", "". A timeout gives the WEB_ERROR code, "0" and
        /// the timeout message.
        /// </summary>
        private List<string> SetContent(ResultData rd, bool error)
        {
            List<string> content = new List<string>();
            content.Add(rd.StatusCode.ToString());
            content.Add("0");
            if (error)
            {
                content.Add(rd.ErrorMessage);
            }
            else
            {
                content.Add("");
            }
            return content;
        }

        /// <summary>
        /// Used for HTTP error statuses: the status code, followed by whatever GetErrorContent
        /// extracts from the response body. rd.Json is null when the response had no body.
        /// </summary>
        private List<string> SetErrorContent(ResultData rd)
        {
            List<string> content = new List<string>() { rd.StatusCode.ToString() };
            content.AddRange(_JC.GetErrorContent(rd.Json));
            return content;
        }

        /// <summary>
        /// Resolves host on a separate thread while pumping the Windows Forms message loop, so a UI
        /// caller stays responsive; throws TimeoutException after 5000 ms.
        /// </summary>
        private void GetHostAddresses(string host)
        {
            HostLookup lookup = new HostLookup();
            lookup.Done = new ManualResetEvent(false);
            Thread thread = new Thread(new ParameterizedThreadStart(lookup.Run));
            thread.Start(host);
            DateTime start = DateTime.Now;
            // Checks Done every 10 ms. Done is set only after a successful lookup, so a failed
            // lookup also ends in the timeout.
            while (!lookup.Done.WaitOne(10, true))
            {
                // Processes pending window messages between checks.
                Application.DoEvents();
                if (DateTime.Now.Subtract(start).TotalMilliseconds >= REQ_TIMEOUT)
                {
                    // Stops the lookup thread before reporting the timeout.
                    thread.Abort();
                    Logger.Write("DNS", "GetHostAddresses({0}) Timeout", new object[] { host });
                    throw new TimeoutException();
                }
            }
        }

        /// <summary>
        /// State handed to WriteAsync: the request and the UTF-8 body bytes to write.
        /// </summary>
        private struct AsyncWriteObject
        {
            public HttpWebRequest Request;
            public byte[] Data;

            public AsyncWriteObject(HttpWebRequest req, byte[] data)
            {
                Request = req;
                Data = data;
            }
        }

        /// <summary>
        /// State handed to ReadAsync: the request whose response is awaited.
        /// </summary>
        private struct AsyncReadObject
        {
            public HttpWebRequest Request;

            public AsyncReadObject(HttpWebRequest req)
            {
                Request = req;
            }
        }

        /// <summary>
        /// Runs one DNS lookup on a worker thread and signals Done when it succeeds.
        /// </summary>
        internal sealed class HostLookup
        {
            /// <summary>
            /// Created by GetHostAddresses before the thread starts.
            /// </summary>
            public ManualResetEvent Done;

            /// <summary>
            /// Entry point for ParameterizedThreadStart, which passes the host as an object.
            /// </summary>
            internal void Run(object host)
            {
                Resolve(Convert.ToString(host));
            }

            internal void Resolve(string host)
            {
                try
                {
                    IPAddress[] addresses = Dns.GetHostAddresses(host);
                    List<string> names = new List<string>();
                    foreach (IPAddress address in addresses)
                    {
                        names.Add(address.ToString());
                    }
                    // Done is signalled before the addresses are logged, so the waiting caller may
                    // resume while the log line is still being written.
                    Done.Set();
                    Logger.Write("DNS", "GetHostAddresses({0}) = {1}", new object[] { host, string.Join(", ", names.ToArray()) });
                }
                catch (Exception ex)
                {
                    // Lookup errors are only logged, and Done stays unset.
                    Logger.Write("DNS", ex.ToString(), new object[0]);
                }
            }
        }
    }
}
