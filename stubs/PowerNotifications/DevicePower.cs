// Stand-in for the device OS's power notifications (Windows CE tells its programs when the
// device suspends and resumes). This host never suspends, so a test or a try raises them itself
// with Suspend() and Resume(); each is passed to every subscriber on the caller's thread.
using System;

namespace PowerNotifications
{
    public static class DevicePower
    {
        public static event EventHandler Suspending;
        public static event EventHandler Resumed;

        public static void Suspend()
        {
            EventHandler handler = Suspending;
            if (handler != null) handler(null, EventArgs.Empty);
        }

        public static void Resume()
        {
            EventHandler handler = Resumed;
            if (handler != null) handler(null, EventArgs.Empty);
        }
    }
}
