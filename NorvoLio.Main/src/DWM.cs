using System.Runtime.InteropServices;

namespace NorvoLio.Main
{
    /// <summary>
    /// Desktop Window Manager queries. Where dwmapi is missing the call throws, and the callers
    /// catch that.
    /// </summary>
    public static class DWM
    {
        [DllImport("dwmapi.dll")]
        private static extern int DwmIsCompositionEnabled(out bool enabled);

        public static bool DwmIsCompositionEnabled()
        {
            bool enabled;
            DwmIsCompositionEnabled(out enabled);
            return enabled;
        }
    }
}
