using System;
using System.Collections.Generic;

namespace WebRequest2
{
    public class WebResult
    {
        public List<string> Content;

        /// <summary>
        /// Logs each line only when there are at most 1000 and logging is not turned off on the
        /// main form.
        /// </summary>
        public WebResult(List<string> c)
        {
            // This list is replaced at once by the argument, so Content can be null.
            Content = new List<string>();
            Content = c;
            int num = 0;
            bool flag;
            if (Content != null)
            {
                flag = Content.Count <= 1000 && !MainForm._LogNotWrite;
                foreach (string item in Content)
                {
                    if (flag == true)
                    {
                        num = checked(num + 1);
                        Logger.Write("WebResult", "content{0}={1}", num, item);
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
