/*
 * Declares entry points into coredll.dll, the Windows CE system library: one call that notifies
 * the window and user subsystem of a settings change, and the raw file calls. A file handle comes
 * from CreateFile, is positioned with SetFilePointer and written with WriteFile, and must then be
 * released with CloseHandle. Where SetLastError is true, the Win32 error code of a failed call can
 * be read afterwards through Marshal.GetLastWin32Error.
 */
namespace CALNORA.RS.Calravel.Framework.Platform
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Calls into the Windows CE system library.
    /// </summary>
    public static class W32API
    {
        /// <summary>Events for NotifyWinUserSystem</summary>
        public enum NWUS_EVENT
        {
            NWUSE_KEYBOARD_RATE = 1
        }

        [DllImport("coredll.dll")]
        public static extern bool NotifyWinUserSystem(NWUS_EVENT eEvent);

        [DllImport("coredll.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern IntPtr CreateFile(string strFileName, int nDesiredAccess, int nShareMode, IntPtr pSecurityAttributes, int nCreationDisposition, int nFlagsAndAttributes, IntPtr hTemplateFile);

        [DllImport("coredll.dll", SetLastError = true)]
        public static extern int SetFilePointer(IntPtr hFile, int nDistanceToMove, IntPtr pDistanceToMoveHigh, int nMoveMethod);

        /// <summary>
        /// rnNumberOfBytesWritten receives the count actually written, which can be less than
        /// nNumberOfBytesToWrite.
        /// </summary>
        [DllImport("coredll.dll", SetLastError = true)]
        public static extern bool WriteFile(IntPtr hFile, byte[] abyBuffer, int nNumberOfBytesToWrite, ref int rnNumberOfBytesWritten, IntPtr pOverlapped);

        [DllImport("coredll.dll", SetLastError = true)]
        public static extern bool CloseHandle(IntPtr hFile);
    }
}
