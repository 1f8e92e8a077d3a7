/*
 * One-shot watchdog: thirty seconds after an instance is constructed, it logs one line and kills
 * the whole current process.
 */
using System.Threading;

namespace WebRequest2
{
    public class Killer
    {
        /// <summary>
        /// The timer is held in a field so it stays referenced until it fires.
        /// </summary>
        private Timer _Timer;

        public Killer()
        {
            TimerCallback callback = new TimerCallback(TimerProc);
            // Due time of 30000 ms and an Infinite period make the callback run exactly once.
            _Timer = new Timer(callback, null, 30000, Timeout.Infinite);
        }

        private void TimerProc(object state)
        {
            //ログ出力
            WebRequest2.Logger.Write("Killer", "Process Kill");
            //プロセスをkillする
            System.Diagnostics.Process.GetCurrentProcess().Kill();
        }
    }
}
