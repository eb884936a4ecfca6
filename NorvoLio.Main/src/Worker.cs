using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    /// <summary>
    /// A page's web worker: the thread that runs its script in a hidden WebBrowser, and what the
    /// script posted back. Handed to page script, so it is visible to COM.
    /// </summary>
    [ComVisible(true)]
    public class Worker
    {
        private string result;

        public Thread Thread { get; set; }

        public WebBrowser WebBrowser { get; set; }

        /// <summary>
        /// Throws while the worker's thread still runs, so callers can answer that it is waiting.
        /// </summary>
        public string Result
        {
            get
            {
                if (Thread != null && Thread.IsAlive)
                    throw new InvalidOperationException("The worker is still running.");
                return result;
            }
            set { result = value; }
        }
    }
}
