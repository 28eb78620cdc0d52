/*
 * Exercises the Platform library on a desktop in emulation mode: battery polling and banding,
 * power notifications, the emulated battery timer, keyboard repeat settings, the screen client
 * area and capture, font scaling, the daily reboot check, paths and the unit id. Each test first
 * calls TestSetup.Once, so the shared user folder and UI thread exist. Tests that write under HKCU
 * wrap the key in a RegistryRestore. Tests that change the screen size clear Screen's private
 * cached rectangle through reflection, so the next read goes back to the registry, and clear it
 * again at the end so later tests do not see a stale size.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Microsoft.Win32;
using CALNORA.RS.Calravel.Framework.Utilities;
using PowerNotifications;
using Xunit;

namespace CALNORA.RS.Calravel.Framework.Platform.Tests
{
    public class PlatformTests
    {
        /// <summary>
        /// The key whose Width and Height DWORD values Screen reads for its client area.
        /// </summary>
        private const string k_strScreenKey = @"Software\CMCCalravel\Framework\Screen";
        /// <summary>
        /// Includes both Instance and Static because the reflected fields below are of both kinds:
        /// the cached screen rectangle is static, while the timer and last kick time are instance
        /// fields.
        /// </summary>
        private const BindingFlags k_ePrivate = BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        public PlatformTests()
        {
            TestSetup.Once();
        }

        /// <summary>
        /// Replaces the hardware readings with a settable level. The field is volatile because the
        /// poll thread reads it while the test thread writes it.
        /// </summary>
        private sealed class TestBattery : BatteryPollThread
        {
            public volatile int m_nLevel = 50;

            public TestBattery()
            {
                // A short interval, so a band change is seen well within the five-second wait in
                // Take.
                PollInterval = 10;
            }

            public void Start() { StartPollThread(); }

            /// <summary>
            /// The state is derived from the same level through BatteryDefines.Convert, so a change
            /// of m_nLevel moves the state across bands.
            /// </summary>
            public override BatteryDefines.State GetBatteryState() { return BatteryDefines.Convert(m_nLevel); }
            public override int GetBatteryLevel() { return m_nLevel; }
        }

        /// <summary>
        /// Records the power callbacks in the order they arrive.
        /// </summary>
        private sealed class PowerRecorder : IPowerNotify
        {
            public readonly List<string> m_astrCalls = new List<string>();
            public void OnPowerDown() { m_astrCalls.Add("down"); }
            public void OnPowerUp() { m_astrCalls.Add("up"); }
        }

        [Fact]
        public void BatteryPollThreadRaisesStateChangesAcrossBands()
        {
            // State events are raised on the poll thread, and the queue hands them to the test
            // thread.
            var aeStates = new BlockingCollectionOfStates();
            using (TestBattery clsBattery = new TestBattery())
            {
                clsBattery.OnBatteryStateChanged += aeStates.Add;
                clsBattery.Start();
                // The first poll at level 50 falls in the good band, 26 to 90. Setting the level
                // to 20 moves it into the low band, 11 to 25, which must raise a second event.
                Assert.Equal(BatteryDefines.State.eGOOD, aeStates.Take());
                clsBattery.m_nLevel = 20;
                Assert.Equal(BatteryDefines.State.eLOW, aeStates.Take());
            }
        }

        private sealed class BlockingCollectionOfStates
        {
            private readonly System.Collections.Concurrent.BlockingCollection<BatteryDefines.State> m_aeStates = new System.Collections.Concurrent.BlockingCollection<BatteryDefines.State>();
            public void Add(BatteryDefines.State eState) { m_aeStates.Add(eState); }
            public BatteryDefines.State Take()
            {
                BatteryDefines.State eState;
                // Waits at most 5000 ms, so a missing event fails the assertion instead of
                // blocking the test forever.
                Assert.True(m_aeStates.TryTake(out eState, 5000));
                return eState;
            }
        }

        [Fact]
        public void BatteryPollThreadDisposesWhenNeverStarted()
        {
            // Dispose on an instance whose poll thread was never started must return. It runs on a
            // task with a five-second wait, so a hang fails the test instead of stalling the run.
            Assert.True(Task.Run(() => new TestBattery().Dispose()).Wait(5000));
        }

        [Fact]
        public void BatteryDefinesConvertsLevelsToBands()
        {
            // Bands by level: up to 10 is critical, 11 to 25 low, up to 90 good, 91 to 100 full,
            // and above 100 unknown. The charging and unknown constants map to their own states.
            Assert.Equal(BatteryDefines.State.eCHARGING, BatteryDefines.Convert(BatteryDefines.k_nLevelCharging));
            Assert.Equal(BatteryDefines.State.eUNKNOWN, BatteryDefines.Convert(BatteryDefines.k_nLevelUnknown));
            Assert.Equal(BatteryDefines.State.eUNKNOWN, BatteryDefines.Convert(101));
            Assert.Equal(BatteryDefines.State.eCRITICAL, BatteryDefines.Convert(10));
            Assert.Equal(BatteryDefines.State.eLOW, BatteryDefines.Convert(11));
            Assert.Equal(BatteryDefines.State.eLOW, BatteryDefines.Convert(25));
            Assert.Equal(BatteryDefines.State.eGOOD, BatteryDefines.Convert(90));
            Assert.Equal(BatteryDefines.State.eFULL, BatteryDefines.Convert(91));
        }

        [Fact]
        public void PowerNotificationsReachRegisteredObjectsOnly()
        {
            PowerRecorder clsRecorder = new PowerRecorder();
            PowerHandler.Instance().Register(clsRecorder);
            DevicePower.Suspend();
            DevicePower.Resume();
            // After Deregister, the second Suspend reaches no registered object, so exactly one
            // "down" and one "up" are recorded.
            PowerHandler.Instance().Deregister(clsRecorder);
            DevicePower.Suspend();
            Assert.Equal(new[] { "down", "up" }, clsRecorder.m_astrCalls);
        }

        [Fact]
        public void EmulationBatteryLevelFallsOnTheTimerAndWraps()
        {
            Emulation clsEmulation = Emulation.Instance();
            // True because TestSetup put IsEmulating.txt in the user folder before Emulation was
            // first created.
            Assert.True(clsEmulation.IsEmulating);
            System.Windows.Forms.Timer tmrDecrement = (System.Windows.Forms.Timer)typeof(Emulation).GetField("m_tmrBattLevelDecrement", k_ePrivate).GetValue(clsEmulation);
            // The WinForms timer belongs to the UI thread, so its interval is changed there
            // through Send, which waits for the change to finish.
            TestSetup.UiThread.Send(clsState => tmrDecrement.Interval = 100, null);
            clsEmulation.BatteryLevel = 1;
            List<int> anLevels = new List<int> { 1 };
            // Records each new level as it changes, for up to five seconds or until three distinct
            // levels have been seen. Starting from 1, the timer should lower it to 0 and then wrap
            // it to 100.
            for (DateTime clsEnd = DateTime.Now.AddSeconds(5); anLevels.Count < 3 && DateTime.Now < clsEnd; Thread.Sleep(1))
            {
                if (clsEmulation.BatteryLevel != anLevels[anLevels.Count - 1])
                {
                    anLevels.Add(clsEmulation.BatteryLevel);
                }
            }
            // GetRange is capped at the count, so if fewer than three levels were seen the
            // comparison fails instead of throwing.
            Assert.Equal(new[] { 1, 0, 100 }, anLevels.GetRange(0, Math.Min(3, anLevels.Count)));
        }

        [Fact]
        public void KeyboardRepeatIsWrittenToAndDeletedFromTheRegistry()
        {
            using (new RegistryRestore(Registry.CurrentUser, @"ControlPanel\Keybd"))
            {
                // Creates the key first, so EnableKbdRepeat writes into a key that already exists.
                Registry.CurrentUser.CreateSubKey(@"ControlPanel\Keybd").Close();
                Keyboard.EnableKbdRepeat(10, 20, 30);
                using (RegistryKey clsKey = Registry.CurrentUser.OpenSubKey(@"ControlPanel\Keybd"))
                {
                    // The three arguments land in RepeatRate, DispDly and InitialDelay, in that
                    // order.
                    Assert.Equal(new object[] { 10, 20, 30 }, new[] { clsKey.GetValue("RepeatRate"), clsKey.GetValue("DispDly"), clsKey.GetValue("InitialDelay") });
                }
                Keyboard.DisableKbdRepeat();
                using (RegistryKey clsKey = Registry.CurrentUser.OpenSubKey(@"ControlPanel\Keybd"))
                {
                    // DisableKbdRepeat sets RepeatRate to 0 and InitialDelay to 177, and deletes
                    // DispDly.
                    Assert.Equal(new object[] { 0, null, 177 }, new[] { clsKey.GetValue("RepeatRate"), clsKey.GetValue("DispDly"), clsKey.GetValue("InitialDelay") });
                }
            }
        }

        private static void ForgetClientArea()
        {
            // Sets Screen's private static cached rectangle to Rectangle.Empty, so the next
            // ClientArea read computes it again.
            typeof(Screen).GetField("c_rectScreen", k_ePrivate).SetValue(null, Rectangle.Empty);
        }

        private static void SetScreenSize(int nWidth, int nHeight)
        {
            using (RegistryKey clsKey = Registry.CurrentUser.CreateSubKey(k_strScreenKey))
            {
                // Stored as DWORD, so the values read back as integers.
                clsKey.SetValue("Width", nWidth, RegistryValueKind.DWord);
                clsKey.SetValue("Height", nHeight, RegistryValueKind.DWord);
            }
            ForgetClientArea();
        }

        [Fact]
        public void ClientAreaComesFromTheRegistryOrTheWorkingArea()
        {
            using (new RegistryRestore(Registry.CurrentUser, k_strScreenKey))
            {
                SetScreenSize(480, 272);
                // Registry dimensions give a rectangle at the origin, here 480 by 272.
                Assert.Equal(new Rectangle(0, 0, 480, 272), Screen.ClientArea);

                Registry.CurrentUser.DeleteSubKeyTree(k_strScreenKey);
                ForgetClientArea();
                // With the key gone, ClientArea falls back to the desktop working area.
                Assert.Equal(SystemInformation.WorkingArea, Screen.ClientArea);
            }
            ForgetClientArea();
        }

        [Fact]
        public void CaptureScreenImageWritesAJpegWithTheWatermark()
        {
            string strPlain = Path.Combine(TestSetup.UserPath, "plain.jpg");
            string strMarked = Path.Combine(TestSetup.UserPath, "marked.jpg");
            Rectangle rectArea = new Rectangle(0, 0, 100, 80);

            // Captures a 100 by 80 area. The saved JPEG is expected to be 90 by 72, nine tenths of
            // the area in each direction.
            Screen.CaptureScreenImage(strPlain, rectArea);
            using (Bitmap bmpWatermark = new Bitmap(4, 4))
            {
                using (Graphics g = Graphics.FromImage(bmpWatermark))
                {
                    g.Clear(Color.Red);
                }
                bmpWatermark.SetPixel(0, 0, Color.Magenta);
                // The watermark is a red bitmap with one magenta corner pixel. It is cleared right
                // after the marked capture, so later captures are unmarked.
                Screen.SetWaterMark(bmpWatermark);
                Screen.CaptureScreenImage(strMarked, rectArea);
                Screen.SetWaterMark(null);
            }

            using (Bitmap bmpPlain = new Bitmap(strPlain))
            using (Bitmap bmpMarked = new Bitmap(strMarked))
            {
                Assert.True(bmpPlain.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg));
                Assert.Equal(new Size(90, 72), bmpPlain.Size);
                // The same central pixel is dark in the plain capture and strongly red in the
                // marked one, which shows the watermark was drawn over the image.
                Assert.True(bmpPlain.GetPixel(45, 37).R < 100);
                Assert.True(bmpMarked.GetPixel(45, 37).R > 200);
            }
        }

        [Fact]
        public void FontFactoryScalesToTheScreenAndFollowsTheCulture()
        {
            using (new RegistryRestore(Registry.CurrentUser, k_strScreenKey))
            {
                SetScreenSize(800, 480);
                float fDefaultSize;
                using (Label ctlLabel = new Label())
                {
                    fDefaultSize = ctlLabel.Font.Size;
                }
                using (Font clsFont = FontFactory.CreateFont())
                {
                    // At 800 by 480 the created font is expected to be 1.667 times the default
                    // Label font size, compared to three decimal places.
                    Assert.Equal(fDefaultSize * 1.667f, clsFont.Size, 3);
                }
                // Under the China Chinese culture the font family switches to
                // FontFactory.ChineseFont. The culture is set back to US English in finally, so
                // later tests are unaffected.
                LocalisationManager.Instance().SetCulture(LocalisationManager.ChinaChineseCulture);
                try
                {
                    using (Font clsFont = FontFactory.CreateFont(FontStyle.Bold))
                    {
                        Assert.Equal(FontFactory.ChineseFont, clsFont.OriginalFontName);
                    }
                }
                finally
                {
                    LocalisationManager.Instance().SetCulture(LocalisationManager.USEnglishCulture);
                }
            }
            ForgetClientArea();
        }

        [Fact]
        public void DailyRebootAsksForASoftResetAfterADayChangeOr48Hours()
        {
            FieldInfo clsLastKick = typeof(DailyReboot).GetField("m_stcLastKickTime", k_ePrivate);
            // The soft reset counter is shared across tests, so only its change from this baseline
            // is checked.
            int nRequests = OpenNETCF.WindowsCE.PowerManagement.SoftResetRequests;
            DailyReboot.Instance().IsEnabled = true;

            // Just enabled, with a recent kick time, so no reset is requested.
            DailyReboot.Instance().Check();
            Assert.Equal(nRequests, OpenNETCF.WindowsCE.PowerManagement.SoftResetRequests);

            // A kick 25 hours ago lies on an earlier day, so one request is added.
            clsLastKick.SetValue(DailyReboot.Instance(), DateTime.Now.AddHours(-25));
            DailyReboot.Instance().Check();
            Assert.Equal(nRequests + 1, OpenNETCF.WindowsCE.PowerManagement.SoftResetRequests);

            // A kick 49 hours ago is past the 48-hour limit, which adds a second request.
            clsLastKick.SetValue(DailyReboot.Instance(), DateTime.Now.AddHours(-49));
            DailyReboot.Instance().Check();
            Assert.Equal(nRequests + 2, OpenNETCF.WindowsCE.PowerManagement.SoftResetRequests);
        }

        [Fact]
        public void CMCPathCombinesWithEachFolder()
        {
            Assert.Equal(Path.Combine(TestSetup.UserPath, "a.txt"), CMCPath.CombineWithUserPath("a.txt"));
            Assert.Equal(Path.Combine(TestSetup.UserPath, "Resources", "a.txt"), CMCPath.CombineWithResourcesPath("a.txt"));
            // The app path is the folder of the assembly that defines CMCPath.
            Assert.Equal(Path.Combine(Path.GetDirectoryName(typeof(CMCPath).Assembly.Location), "a.txt"), CMCPath.CombineWithAppPath("a.txt"));
        }

        [Fact]
        public void UnitIdIsTheSameInBothForms()
        {
            byte[] abyId = PdkApi.Platform.GetUnitId();
            Assert.InRange(abyId.Length, 1, 8);
            // The string form is the same bytes as uppercase hex with no separators; for example,
            // bytes 0x0A and 0x1B give "0A1B".
            Assert.Equal(BitConverter.ToString(abyId).Replace("-", ""), PdkApi.Platform.GetUnitIdStr());
        }
    }
}
