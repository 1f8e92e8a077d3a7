/*
 * Appends timestamped, tagged lines to a Shift_JIS log file named after the day of the month. The
 * static constructor picks the folder: the executable's folder, or its WEBLOG subfolder when one
 * exists. Setting Taiki makes Write switch to a web_taiki_ file in the same folder. Because names
 * repeat every month, Write deletes a file last written more than two days ago before appending,
 * so each month starts a fresh file. Writes are serialized by one lock, and any I/O or format
 * error is swallowed.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace WebRequest2
{

    public class Logger
    {
        private static object _Sync = new object();
        public static string LogPath;
        public static string LogFileName;
        public static bool Taiki;

        public Logger()
        {
        }

        static Logger()
        {

            LogPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath);

            Taiki = false;

            if (Directory.Exists(LogPath) == true)
            {
                //WEBLOG Patchの確認
                string tmpPath = System.IO.Path.Combine(LogPath, "WEBLOG");
                if (Directory.Exists(tmpPath) == true)
                {
                    //PATCH→書込むpathを変更する
                    LogPath = tmpPath;
                }
                // On the 7th of a month this gives <folder>\web_07.log; the day is fixed when the
                // class is first used.
                LogFileName = Path.Combine(LogPath, "web_" + DateTime.Today.ToString("dd") + ".log");
            }
            else
            {
                // A bare file name resolves against the current working directory at write time.
                LogFileName = "web_" + DateTime.Today.ToString("dd") + ".log";
            }
        }


        //tag: ログのTag
        //msg: ログのメッセージ
        //arg: ログの引数
        public static void Write(string tag, string msg, params object[] args)
        {
            StreamWriter sw = null;

            // LogFileName is overwritten here, so once Taiki has been seen as true, later calls
            // keep writing to the taiki file.
            if (Taiki == true)
            {
                if (Directory.Exists(LogPath) == true)
                {
                    LogFileName = Path.Combine(LogPath, "web_taiki_" + DateTime.Today.ToString("dd") + ".log");
                }
                else
                {
                    LogFileName = "web_taiki_" + DateTime.Today.ToString("dd") + ".log";
                }
            }

            lock (_Sync)
            {
                try
                {
                    if (File.Exists(LogFileName) == true)
                    {
                        // E.g. web_07.log last written a month earlier is older than two days and
                        // is deleted, so the new month's lines do not mix with the old ones.
                        if ((DateTime.Now - File.GetLastWriteTime(LogFileName)).TotalDays > 2)
                        {
                            File.Delete(LogFileName);
                        }
                    }

                    // Opens in append mode with AutoFlush, so each line reaches the disk before
                    // the writer is closed.
                    sw = new StreamWriter(LogFileName, true, System.Text.Encoding.GetEncoding("Shift_JIS"));
                    sw.AutoFlush = true;
                    sw.Write(DateTime.Now.ToString("[yyyy-MM-dd HH:mm:ss],"));
                    sw.Write("[" + tag + "],");
                    // msg is a composite format string, so a stray brace throws FormatException
                    // and the line is silently dropped by the catch below.
                    sw.WriteLine(string.Format(msg, args));
                }
                catch (Exception)
                {
                }
                finally
                {
                    if (sw != null)
                    {
                        sw.Close();
                    }
                }
            }
        }

    }
}
