/*
 * Runs as a command-line program rather than showing a window: the first argument names one
 * request, which is sent through the CyviVelAPI singleton using a key and shop number taken from
 * the next two arguments. The resulting WebResult lines are written to response.txt in
 * Util.WorkPath, and some results are also copied into the log folder. The program ends by
 * creating an empty FINISH file in the same folder. Some commands redirect Util.WorkPath to a
 * folder given on the command line, and that has to happen before the result file and FINISH are
 * written.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace WebRequest2
{
    [DesignerGenerated]
    public class MainForm : Form
    {
        private IContainer components;
        /// <summary>
        /// Set in Main to true when the command name appears in NotWriteList; the shown code uses
        /// it only to force a copy of response.txt into the log folder.
        /// </summary>
        public static bool _LogNotWrite = false;
        public static List<string> NotWriteList = new List<string>()
        {
            "GETDIVISIONS",
            "GETROOMTYPES",
            "GETROOMS",
            "GETPRICELABELS",
            "GETSHOPSETTINGS",
            "GETOPERATINGDAYS",
            "GETROOMPRICES"
        };

        public MainForm()
        {
            this.InitializeComponent();
        }

        [STAThread]
        public static void Main(string[] args)
        {
            // args[0] is the command name; it is matched case-sensitively here and in the switch
            // below.
            MainForm._LogNotWrite = MainForm.NotWriteList.Contains(args[0]);
            // Default output folder; the SENDSALES, SENDSALES2, ENTRYROOM2, UPDATEROOM2,
            // RECVMEMBER and QUERYRESERVATIONS cases replace it with a command-line path.
            Util.WorkPath = Path.Combine(Util.AppPath, "WRK");

            // For each command checked here, the argument tested is the same one later assigned to
            // Util.WorkPath. Logger.Taiki is set before the first Logger.Write call whenever that
            // path does not contain "WRK".
            if (string.Equals(args[0], "SENDSALES") || string.Equals(args[0], "SENDSALES2") || string.Equals(args[0], "ENTRYROOM2"))
            {
                if (!args[3].Contains("WRK"))
                {
                    Logger.Taiki = true;
                }
            }
            else if (string.Equals(args[0], "UPDATEROOM2") || string.Equals(args[0], "RECVMEMBER"))
            {
                if (!args[4].Contains("WRK"))
                {
                    Logger.Taiki = true;
                }
            }
            else if (string.Equals(args[0], "QUERYRESERVATIONS") && !args[5].Contains("WRK"))
            {
                Logger.Taiki = true;
            }

            Logger.Write("Main", "Start WebRequest2");
            for (int index = 0; index < args.Length; ++index)
                Logger.Write("Main", "args{0}={1}", index, index == 1 ? "****" : args[index]);
            WebResult webResult = null;
            if (args.Length >= 1)
            {
                try
                {
                    CyviVelAPI instance = CyviVelAPI.GetInstance();
                    instance.Key = args[1];
                    instance.ShopNo = int.Parse(args[2]);
                    // A command not listed here leaves webResult null, so no response.txt is
                    // written, but FINISH is still created.
                    switch (args[0])
                    {
                        case "CANCELROOM2":
                            webResult = instance.ReqCancelRoom(args[3], instance.V2);
                            break;
                        case "ENTRYROOM":
                            webResult = instance.ReqEntryRoom(instance.V1);
                            break;
                        case "PROVENTRYROOM":
                            webResult = instance.ReqProvEntryRoom();
                            break;
                        case "SENDSALES":
                            Util.WorkPath = args[3];
                            webResult = instance.ReqSendSales(instance.V1);
                            break;
                        case "ENTRYRESERVATION":
                            webResult = instance.ReqEntryReservation();
                            break;
                        case "UPDATEROOM":
                            webResult = instance.ReqUpdateRoom(args[3], instance.V1);
                            break;
                        case "QUERYRESERVATIONS":
                            {
                                // Joins the date and time arguments into a UTC-style timestamp:
                                // args[3] + "T" + args[4] + "Z".
                                string str = string.Format("{0}T{1}Z", args[3], args[4]);
                                Util.WorkPath = args[5];
                                webResult = instance.ReqQueryReservations(str);
                                break;
                            }
                        case "GETROOMS":
                            webResult = instance.ReqGetRooms();
                            break;
                        case "FINDMEMBER":
                            webResult = instance.ReqFindMember(args[3]);
                            break;
                        case "CANCELSALES":
                            webResult = instance.ReqCancelSales(instance.V1);
                            break;
                        case "GETPRICELABELS":
                            webResult = instance.ReqGetPriceLabels();
                            break;
                        case "SENDMEMBER":
                            webResult = instance.ReqSendMember();
                            break;
                        case "DELETERESERVATION":
                            webResult = instance.ReqDeleteReservation(args[3]);
                            break;
                        case "GETSHOPSETTINGS":
                            webResult = instance.ReqGetShopSettings();
                            break;
                        case "CLEANINGCOMPLETED":
                            webResult = instance.ReqCleaningCompleted(args[3]);
                            break;
                        case "CLOSING":
                            webResult = instance.ReqClosing();
                            break;
                        case "GETROOMPRICES":
                            webResult = instance.ReqGetRoomPrices();
                            break;
                        case "CLEANING":
                            webResult = instance.ReqCleaning(args[3]);
                            break;
                        case "ENTRYROOM2":
                            Util.WorkPath = args[3];
                            webResult = instance.ReqEntryRoom(instance.V2);
                            break;
                        case "CANCELROOM":
                            webResult = instance.ReqCancelRoom(args[3], instance.V1);
                            break;
                        case "UPDATERESERVATION":
                            webResult = instance.ReqUpdateReservation(args[3]);
                            break;
                        case "HEALTH":
                            webResult = instance.ReqHealthCheck();
                            break;
                        case "RECVMEMBER":
                            Util.WorkPath = args[4];
                            webResult = instance.ReqGetMember(args[3]);
                            break;
                        case "CANCELSALES2":
                            webResult = instance.ReqCancelSales(instance.V2);
                            break;
                        case "GETROOMTYPES":
                            webResult = instance.ReqGetRoomTypes();
                            break;
                        case "SENDSALES2":
                            Util.WorkPath = args[3];
                            webResult = instance.ReqSendSales(instance.V2);
                            break;
                        case "SENDSPNOTES":
                            webResult = instance.ReqSendSpNotes();
                            break;
                        case "PROVCANCELROOM":
                            webResult = instance.ReqProvCancelRoom(args[3]);
                            break;
                        case "UPDATEROOM2":
                            Util.WorkPath = args[4];
                            webResult = instance.ReqUpdateRoom(args[3], instance.V2);
                            break;
                        case "GETDIVISIONS":
                            webResult = instance.ReqGetDivisions();
                            break;
                        case "GETOPERATINGDAYS":
                            webResult = instance.ReqGetOperatingDays();
                            break;
                    }
                }
                catch (Exception ex)
                {
                    Logger.Write("Main", ex.ToString());
                    // Error result layout: the ErrorCode name, then "0", then a fixed message, one
                    // item per output line.
                    webResult = new WebResult(new List<string>()
          {
            ErrorCode.GENERIC_EXC.ToString(),
            0.ToString(),
            "POS内部エラーが発生しました。"
          });
                }
            }
            if (webResult != null)
            {
                string path = Path.Combine(Util.WorkPath, "response.txt");
                // Overwrites any earlier response.txt (append is false) and encodes it as
                // Shift_JIS.
                using (StreamWriter streamWriter = new StreamWriter(path, false, Util.Shift_JIS))
                {
                    int index = 0;
                    // With an empty Content, last is -1, the loop body never runs and the file is
                    // left empty.
                    int last = webResult.Content.Count - 1;
                    foreach (string line in webResult.Content)
                    {
                        // Lines are separated by newlines, but the final line has no trailing
                        // newline; for three lines the file holds a, newline, b, newline, c.
                        if (index == last)
                        {
                            streamWriter.Write(line);
                        }
                        else
                        {
                            streamWriter.WriteLine(line);
                        }
                        ++index;
                    }
                }
                // Large results of more than 1000 lines, and commands in NotWriteList, are kept as
                // a copy under Logger.LogPath.
                if (webResult.Content.Count > 1000 || MainForm._LogNotWrite)
                {
                    // Only the day of the month is used in the name, so a copy for the same
                    // command and day number replaces the older one, e.g.
                    // response_GETROOMS_07.txt.
                    string path2 = Path.Combine(Logger.LogPath, "response_" + args[0] + "_" + DateTime.Today.ToString("dd") + ".txt");
                    // File.Copy without the overwrite flag throws if the target exists, so the old
                    // copy is deleted first.
                    if (File.Exists(path2))
                    {
                        Logger.Write("Main", "{0}を削除", path2);
                        File.Delete(path2);
                    }
                    File.Copy(path, path2);
                    Logger.Write("Main", "{0}を{1}にコピー", path, path2);
                }
            }
            // Written last, after response.txt is closed, so the file's presence marks finished
            // output; File.Create truncates any earlier FINISH, and Close releases the handle at
            // once.
            File.Create(Path.Combine(Util.WorkPath, "FINISH")).Close();
        }

        private static DateTime ParseDatetime(string str)
        {
            // RoundtripKind keeps the Kind given by the text, so a trailing "Z" yields a UTC
            // DateTime and a string with no zone yields Unspecified.
            return DateTime.Parse(str, null, DateTimeStyles.RoundtripKind);
        }

        private static string NormalizeString(string input)
        {
            return new Regex("[０-９ａ-ｚＡ-Ｚ]").Replace(input, new MatchEvaluator(Narrow)).Replace(" ", "").Replace("　", "");
        }

        private static string Narrow(Match m)
        {
            // Passing 0 as the locale ID to StrConv uses its default locale handling for the
            // narrowing.
            return Strings.StrConv(m.Value, VbStrConv.Narrow, 0);
        }

        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // Container-held components are disposed only on an explicit Dispose call, not on
                // finalization. The finally block makes sure the base Form is always disposed.
                if (!disposing || this.components == null)
                    return;
                this.components.Dispose();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.components = new Container();
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Text = "Form1";
        }
    }
}
