/*
 * Static helpers around the request/response exchange. A request JSON file is read from a fixed
 * work folder in Shift_JIS, and responses are read as UTF-8. String values are escaped before
 * going into a URI, and connectivity is checked with a ping. Separate helpers pad or cut text to a
 * byte width for Shift_JIS-style fixed fields and split text into lines.
 */
using System;
using System.IO;
using System.Net.NetworkInformation;
using System.Text;
using System.Collections.Generic;
using System.Windows.Forms;

namespace WebRequest2
{
    public class Util
    {
        public static string WorkPath = "C:\\Magic\\SUPERSTAR\\KARAOKE\\WRK\\";
        public static string AppPath = Path.GetDirectoryName(Application.ExecutablePath);
        public static Encoding Shift_JIS = Encoding.GetEncoding("Shift_JIS");
        public static Encoding UTF8 = Encoding.UTF8;

        /// <summary>
        /// Joins the items with commas; ["a","b","c"] gives "a,b,c", and an empty list gives ""
        /// because no index ever equals last (-1).
        /// </summary>
        public static string CreateLine(List<string> s)
        {
            int last = s.Count - 1;
            int index = 0;
            string line = "";
            foreach (string item in s)
            {
                if (index != last)
                {
                    line = line + item + ",";
                }
                else if (index == last)
                {
                    line += item;
                }

                index++;
            }

            return line;
        }

        /// <summary>
        /// Existence is only logged; a missing file still reaches the StreamReader, which throws to
        /// the caller.
        /// </summary>
        public static string ReadReqJson()
        {
            string result = "";
            string path = Path.Combine(WorkPath, "request.json");
            if (File.Exists(path) == true)
            {
                WebRequest2.Logger.Write("Util", "Exist {0}", path);
            }
            else
            {
                WebRequest2.Logger.Write("Util", "Not exist {0}", path);
            }
            using (StreamReader streamReader = new StreamReader(path, Shift_JIS))
            {
                result = streamReader.ReadToEnd();
            }
            return result;
        }

        public static string ReadResStream(Stream stream)
        {
            string result = "";
            // Disposing the reader also closes the caller's stream.
            using (StreamReader streamReader = new StreamReader(stream, UTF8))
            {
                result = streamReader.ReadToEnd();
            }
            return result;
        }

        public static byte[] ConvertSJISToUTF8(byte[] bytes)
        {
            return Encoding.Convert(Shift_JIS, UTF8, bytes);
        }

        /// <summary>
        /// String arguments are replaced in the caller's args array by their escaped form before
        /// formatting, and the whole result is then URI-escaped; non-string arguments are formatted
        /// unchanged.
        /// </summary>
        public static string WebSafeFormat(string format, params object[] args)
        {
            string result;
            if (args.Length > 0)
            {
                int last = args.Length - 1;
                for (int i = 0; i <= last; i++)
                {
                    if (args[i] is string)
                    {
                        args[i] = Util.EscapeStringForJson((string)args[i]);
                    }
                }

                result = Uri.EscapeUriString(string.Format(format, args));
            }
            else
            {
                // With no arguments string.Format is not called, so braces in format need no
                // doubling.
                result = Uri.EscapeUriString(format);
            }

            return result;
        }

        /// <summary>
        /// Traced per character: a double quote becomes three backslashes and a quote, a single
        /// quote becomes a backslash and two quotes, &amp; becomes fullwidth ＆, and backslashes are
        /// dropped; e.g. a"b&amp;c\d becomes a\\\"b＆cd. A null input throws.
        /// </summary>
        public static string EscapeStringForJson(string input)
        {
            StringBuilder stringBuilder = new StringBuilder();
            for (int i = 0; i <= input.Length - 1; i++)
            {
                if (input[i] == '"')
                {
                    stringBuilder.Append("\\\\\\\"");
                }
                else if (input[i] == '\'')
                {
                    stringBuilder.Append("\\''");
                }
                else if (input[i] != '\\')
                {
                    if (input[i] == '&')
                    {
                        stringBuilder.Append('＆');
                    }
                    else
                    {
                        stringBuilder.Append(input[i]);
                    }
                }
            }

            return stringBuilder.ToString();
        }

        public static string UnescapeStringForJson(string input)
        {
            // Replacement order matters: \\\" first becomes \\" by the quote rule and then \" by
            // the backslash rule.
            return input.Replace("\\\"", "\"").Replace("\\'", "'").Replace("\\\\", "\\");
        }

        public static Boolean CheckInternetConnection()
        {
            Ping ping = new Ping();
            try
            {
                // Success only when the ping returns within 5000 ms; a timeout, another status or
                // any exception yields false.
                PingReply reply = ping.Send("8.8.8.8", 5000);
                if (reply.Status == IPStatus.Success)
                {
                    return true;
                }
            }
            catch (Exception)
            {
            }
            return false;
        }

        public static string PadRightSJIS(string input, int length)
        {
            // Width is counted in Encoding.Default bytes, not with the Shift_JIS field, so
            // double-byte characters count as 2 only where the system code page is double-byte.
            // E.g. "ab" padded to 5 gives "ab" plus three spaces.
            int byteCount = Encoding.Default.GetByteCount(input);

            if (length < byteCount)
            {
                return SubStrSJIS(input, 0, length);
            }
            else
            {
                return input + new String(' ', length - byteCount);
            }
        }

        /// <summary>
        /// Needs start+length within the encoded bytes and a non-empty input, since the loop
        /// indexes without bounds checks.
        /// </summary>
        public static string SubStrSJIS(string input, int start, int length)
        {
            byte[] values = Encoding.Default.GetBytes(input);
            int count = 0;
            while (true)
            {
                int add = 0;

                // Bytes 0x81–0x9F and 0xE0–0xFC are treated as lead bytes of two-byte characters.
                if ((values[start + count] >= 129 && values[start + count] <= 159) || (values[start + count] >= 224 & values[start + count] <= 252))
                {
                    add = 2;
                }
                else
                {
                    add = 1;
                }

                if (count + add == length)
                {
                    break;
                }
                else if (count + add > length)
                {
                    // A two-byte character that would straddle the cut has its lead byte replaced
                    // by a space. E.g. "aあ" (61 82 A0) cut to 2 gives bytes 61 20, i.e. "a ",
                    // never half a character.
                    values[start + count] = 32; // 半角スペースを渡す
                    break;
                }
                else
                {
                    count += add;
                }
            }

            return Encoding.Default.GetString(values, start, length);
        }

        /// <summary>
        /// Splits on \r\n, lone \r and lone \n: "a\r\nb\nc" gives a, b, c, and consecutive breaks
        /// give empty strings. A trailing break adds no empty last element, so "a\n" gives just a
        /// and "" gives an empty array.
        /// </summary>
        public static string[] SplitByLine(string buf)
        {
            List<string> result = new List<string>();
            int length = buf.Length;
            int start =0;
            for (int i = 0; i < length; i++)
            {
                if (buf[i] == '\r')
                {
                    if (i + 1 < buf.Length && buf[i + 1] == '\n')
                    {
                        result.Add(buf.Substring(start, i - start));
                        // Skips the \n of a \r\n pair so it is not seen as a second break.
                        i++;
                    }
                    else
                    {
                        result.Add(buf.Substring(start, i - start));
                    }

                    start = i + 1;
                }
                else
                {
                    if (buf[i] == '\n')
                    {
                        result.Add(buf.Substring(start, i - start));
                        start = i + 1;
                    }
                }
            }

            // Adds the text after the last break when it is not terminated.
            if (start < buf.Length)
            {
                result.Add(buf.Substring(start, buf.Length - start));
            }

            return result.ToArray();
        }
    }
}
