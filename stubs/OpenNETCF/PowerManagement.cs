// Stand-in for OpenNETCF.WindowsCE.PowerManagement (OpenNETCF Smart Device Framework).
// Rebooting the device is the host's job: here a soft reset is only recorded and reported, never done.
using System;

namespace OpenNETCF.WindowsCE
{
    public static class PowerManagement
    {
        /// <summary>How many soft resets have been asked for in this process.</summary>
        public static int SoftResetRequests { get; private set; }

        public static void SoftReset()
        {
            SoftResetRequests++;
            Console.Error.WriteLine("PowerManagement.SoftReset: soft reset requested (not performed on this host)");
        }
    }
}
