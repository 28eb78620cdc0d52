/*
 * Shared fixture for the test assembly. The static constructor of TestSetup runs the first time
 * any test calls the empty Once method. It makes a unique folder under the temp path, marks it
 * with IsEmulating.txt, and points CMCPath at it. It then starts a background thread that creates
 * Emulation, captures a WinForms synchronisation context and runs a message loop, and it waits
 * until that context exists before returning. RegistryRestore snapshots a registry key when it is
 * constructed and restores it on Dispose.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;

[assembly: System.Runtime.InteropServices.Guid("5b7c3e2a-4f1d-4c8e-9a6b-2d3f4e5a6b7c")]

namespace CALNORA.RS.Calravel.Framework.Platform.Tests
{
    /// <summary>
    /// User folder of every test: emulating (IsEmulating.txt), as on a desktop try. Emulation starts
    /// on a UI thread of its own, as in the program, so that its timer ticks whichever thread runs a test.
    /// </summary>
    internal static class TestSetup
    {
        /// <summary>
        /// The "N" format gives the GUID as 32 digits with no dashes, so each run gets its own
        /// folder.
        /// </summary>
        public static readonly string UserPath = Path.Combine(Path.GetTempPath(), "PlatformTests" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Send or Post on this context runs code on the UI thread that owns Emulation's timer.
        /// </summary>
        public static SynchronizationContext UiThread;

        static TestSetup()
        {
            Directory.CreateDirectory(UserPath);
            File.WriteAllText(Path.Combine(UserPath, "IsEmulating.txt"), string.Empty);
            CMCPath.UserPath = UserPath;
            CMCPath.ResourcesPath = Path.Combine(UserPath, "Resources");
            SynchronizationContext clsUiThread = null;
            using (ManualResetEvent evtReady = new ManualResetEvent(false))
            {
                Thread thrdUi = new Thread(() =>
                {
                    // Emulation is created on this thread before its message loop starts, so its
                    // timer ticks there.
                    Emulation.Instance();
                    clsUiThread = new WindowsFormsSynchronizationContext();
                    // The event is set only after clsUiThread is assigned, so the read after
                    // WaitOne sees the context.
                    evtReady.Set();
                    Application.Run();
                });
                // A background thread, so the endless Application.Run loop does not keep the test
                // process alive.
                thrdUi.IsBackground = true;
                thrdUi.Start();
                evtReady.WaitOne();
            }
            UiThread = clsUiThread;
        }

        /// <summary>
        /// Empty on purpose: calling it is enough to make the runtime run the static constructor
        /// first.
        /// </summary>
        public static void Once()
        {
        }
    }

    /// <summary>Puts a registry key (its values and subkeys, or its absence) back as it was.</summary>
    internal sealed class RegistryRestore : IDisposable
    {
        private readonly RegistryKey m_clsRoot;
        private string m_strKey;
        /// <summary>
        /// Null when the key did not exist at construction, and Dispose then deletes it instead of
        /// restoring it.
        /// </summary>
        private readonly Dictionary<string, object> m_aclsValues;
        private readonly Dictionary<string, RegistryValueKind> m_aclsKinds = new Dictionary<string, RegistryValueKind>();
        private string[] m_astrSubKeys;

        public RegistryRestore(RegistryKey clsRoot, string strKey)
        {
            m_clsRoot = clsRoot;
            m_strKey = strKey;
            using (RegistryKey clsKey = clsRoot.OpenSubKey(strKey))
            {
                if (clsKey != null)
                {
                    m_aclsValues = new Dictionary<string, object>();
                    m_astrSubKeys = clsKey.GetSubKeyNames();
                    foreach (string strName in clsKey.GetValueNames())
                    {
                        m_aclsValues[strName] = clsKey.GetValue(strName);
                        m_aclsKinds[strName] = clsKey.GetValueKind(strName);
                    }
                }
            }
            // An absent key goes again from its first absent parent
            for (int i = strKey.IndexOf('\\'); m_aclsValues == null && i > 0; i = strKey.IndexOf('\\', i + 1))
            {
                // Walks the prefixes at each backslash from the left and stops at the first one
                // that is missing. For example, if neither "SOFTWARE\A" nor "SOFTWARE\A\B" exists,
                // m_strKey becomes "SOFTWARE\A", so Dispose removes the whole branch a test
                // creates.
                using (RegistryKey clsParent = clsRoot.OpenSubKey(strKey.Substring(0, i)))
                {
                    if (clsParent == null)
                    {
                        m_strKey = strKey.Substring(0, i);
                        break;
                    }
                }
            }
        }

        public void Dispose()
        {
            if (m_aclsValues == null)
            {
                // Passing false means it does not throw if the key was never created.
                m_clsRoot.DeleteSubKeyTree(m_strKey, false);
                return;
            }
            using (RegistryKey clsKey = m_clsRoot.CreateSubKey(m_strKey))
            {
                // Only subkeys added since the snapshot are deleted. Subkeys that existed before
                // are left as they are.
                foreach (string strName in clsKey.GetSubKeyNames())
                {
                    if (Array.IndexOf(m_astrSubKeys, strName) < 0)
                    {
                        clsKey.DeleteSubKeyTree(strName);
                    }
                }
                // All current values are removed before the saved ones are written back, so values
                // a test added do not survive.
                foreach (string strName in clsKey.GetValueNames())
                {
                    clsKey.DeleteValue(strName);
                }
                foreach (KeyValuePair<string, object> clsValue in m_aclsValues)
                {
                    // Rewritten with the saved kind, so a DWORD stays a DWORD rather than becoming
                    // a string.
                    clsKey.SetValue(clsValue.Key, clsValue.Value, m_aclsKinds[clsValue.Key]);
                }
            }
        }
    }
}
