/*
 * Runs through the Platform library once, printing what each part gives. It covers the user and
 * application folders, emulation and battery, the unit ID, the screen's client area and default
 * font, and a screen capture. It then has a registered listener see a suspend and resume, checks a
 * feature licence and runs the daily reboot check. The singletons used on the way are disposed at
 * the end.
 */
using System;
using System.Drawing;
using System.IO;
using CALNORA.RS.Calravel.Framework.Utilities;
using PowerNotifications;

[assembly: System.Runtime.InteropServices.Guid("0f5a8c61-2b7e-4d39-a1c4-6e8b9d2f3a70")]

namespace CALNORA.RS.Calravel.Framework.Platform.Example
{
    /// <summary>
    /// Example of the Platform library: paths, emulation, unit ID, screen and fonts, screen capture,
    /// power notifications, licensing and the daily reboot watchdog.
    /// Usage: CALNORA.RS.Calravel.Framework.Platform.Example.exe [user folder]  (needs an X display; an
    /// IsEmulating.txt in the user folder turns emulation on)
    /// </summary>
    public static class Program
    {
        private sealed class PowerPrinter : IPowerNotify
        {
            public void OnPowerDown() { Console.WriteLine("Power down reached the registered object"); }
            public void OnPowerUp() { Console.WriteLine("Power up reached the registered object"); }
        }

        public static void Main(string[] astrArgs)
        {
            // The user folder is set first, since the emulation file and the capture are both
            // looked for in it.
            CMCPath.UserPath = astrArgs.Length > 0 ? astrArgs[0] : Path.GetTempPath();
            Console.WriteLine("User folder {0}, application folder {1}", CMCPath.UserPath, CMCPath.AppPath);
            Console.WriteLine("Emulating: {0}, battery {1}% ({2})", Emulation.Instance().IsEmulating,
                Emulation.Instance().BatteryLevel, BatteryDefines.Convert(Emulation.Instance().BatteryLevel));
            Console.WriteLine("Unit ID: {0}", PdkApi.Platform.GetUnitIdStr());

            Rectangle rectClient = Screen.ClientArea;
            using (Font clsFont = FontFactory.CreateFont())
            {
                Console.WriteLine("Client area {0}x{1}, font {2} {3}pt", rectClient.Width, rectClient.Height, clsFont.Name, clsFont.Size);
            }
            string strCapture = CMCPath.CombineWithUserPath("capture.jpg");
            Screen.CaptureScreenImage(strCapture);
            // The file length is read after the capture, so a missing capture throws here.
            Console.WriteLine("Screen captured to {0} ({1} bytes)", strCapture, new FileInfo(strCapture).Length);

            PowerPrinter clsPrinter = new PowerPrinter();
            // Registered before the suspend so both notifications reach it, and deregistered
            // straight after.
            PowerHandler.Instance().Register(clsPrinter);
            DevicePower.Suspend();
            DevicePower.Resume();
            PowerHandler.Instance().Deregister(clsPrinter);

            // The licence provider is initialised before any feature is checked.
            CmcLicenseProvider.Initialise("CALNORA.PlatformExample", "1.0", "Not licensed");
            Console.WriteLine("Feature 'Report' licence: {0}", CmcLicenseProvider.CheckFeature("Report"));

            DailyReboot.Instance().Check();
            Console.WriteLine("Soft resets asked for: {0}", OpenNETCF.WindowsCE.PowerManagement.SoftResetRequests);
            // Last, after every use of a singleton above.
            SingletonManager.Instance().Dispose();
        }
    }
}
