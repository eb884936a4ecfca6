using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace NorvoLio.Main
{
    /// <summary>
    /// Frees memory after a tab closes: collects garbage, then trims the working set where Windows
    /// has the call.
    /// </summary>
    public static class MemClean
    {
        [DllImport("kernel32.dll")]
        private static extern bool SetProcessWorkingSetSize(IntPtr process, IntPtr minimumSize, IntPtr maximumSize);

        public static void FlushMem()
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, (IntPtr)(-1), (IntPtr)(-1));
        }
    }
}
