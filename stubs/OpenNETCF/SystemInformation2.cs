// Stand-in for OpenNETCF.Windows.Forms.SystemInformation2 (OpenNETCF Smart Device Framework):
// forwards to System.Windows.Forms.SystemInformation.
using System.Drawing;

namespace OpenNETCF.Windows.Forms
{
    public static class SystemInformation2
    {
        public static Rectangle WorkingArea
        {
            get { return System.Windows.Forms.SystemInformation.WorkingArea; }
        }
    }
}
