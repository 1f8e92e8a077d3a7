using System;
using System.Collections.Generic;

namespace WebRequest2
{
    /// <summary>
    /// Wraps the lines of a response and logs them as soon as it is built. Each line is written
    /// with a 1-based number when there are at most 1000 lines and MainForm._LogNotWrite is false;
    /// a null list logs "content Nothing" instead.
    /// </summary>
    public class WebResult
    {
        public List<string> Content;

        public WebResult(List<string> c)
        {
            // Content is the argument as given, so it can be null.
            Content = c;
            int lineNo = 0;
            bool logLines;
            if (Content != null)
            {
                // Decided once for the whole list: 1001 lines log nothing at all, rather than just
                // the first 1000.
                logLines = Content.Count <= 1000 && !MainForm._LogNotWrite;
                foreach (string item in Content)
                {
                    if (logLines == true)
                    {
                        lineNo++;
                        Logger.Write("WebResult", "content{0}={1}", lineNo, item);
                    }
                }
            }
            else
            {
                Logger.Write("WebResult", "content Nothing");
            }
        }
    }
}
