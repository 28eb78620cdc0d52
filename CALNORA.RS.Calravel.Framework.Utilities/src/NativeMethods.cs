/*
 * Declares the coredll.dll keybd_event import and its key-up flag, for synthesising keystrokes.
 */
using System.Runtime.InteropServices;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    internal static class NativeMethods
    {
        internal const int KEYEVENTF_KEYUP = 0x0002;

        [DllImport("coredll.dll")]
        internal static extern void keybd_event(byte bVk, byte bScan, int dwFlags, int dwExtraInfo);
    }
}
