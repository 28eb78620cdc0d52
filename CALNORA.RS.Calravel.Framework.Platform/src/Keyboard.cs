namespace CALNORA.RS.Calravel.Framework.Platform
{
    using System;
    using Microsoft.Win32;
    using CALNORA.RS.Calravel.Framework.Utilities;

    /// <summary>
    /// Manages the global keyboard properties
    /// See the CE5 training example
    /// \Program Files\Microsoft eMbedded Tools\Samples\Platform Manager Samples (x86)\Platform Manager Samples\C#\RegistrySettings\RegistrySettings.cs
    /// which teaches you how to get/set keyboard properties like repeat rate through the registry.
    /// </summary>
    public static class Keyboard
    {
        private const int k_nDeleteValue = -1;
        
        /// <summary>
        /// Enable keyboard repeat and set the repeat rate
        /// </summary>
        /// <param name="nRepeatRate">rate at which the keys will repeat</param>
        /// <param name="nDispDly">display delay</param>
        /// <param name="nInitialDelay">initial delay</param>
        public static void EnableKbdRepeat(int nRepeatRate, int nDispDly, int nInitialDelay)
        {
            SetKbdRepeat(nRepeatRate, nDispDly, nInitialDelay);
        }
        
        /// <summary>
        /// Disable keyboard repeat
        /// </summary>
        public static void DisableKbdRepeat()
        {
            SetKbdRepeat(0, k_nDeleteValue, 0xb1); //177
        }

        /// <summary>
        /// Enable keyboard repeat and set the repeat rate
        /// </summary>
        /// <param name="nRepeatRate">rate at which the keys will repeat</param>
        /// <param name="nDispDly">display delay</param>
        /// <param name="nInitialDelay">initial delay</param>
        private static void SetKbdRepeat(int nRepeatRate, int nDispDly, int nInitialDelay)
        {
            // Set the repeat based on key preference.
            try
            {
                using (RegistryKey clsKeybdKey = Registry.CurrentUser.OpenSubKey(@"ControlPanel\Keybd", true))
                {
                    if (clsKeybdKey == null)
                    {
                        Log.Instance().Err("Failed to set keyboard repeat");
                    }
                    else
                    {
                        SetKbdRepeatValue(clsKeybdKey, "RepeatRate", nRepeatRate);
                        SetKbdRepeatValue(clsKeybdKey, "DispDly", nDispDly);
                        SetKbdRepeatValue(clsKeybdKey, "InitialDelay", nInitialDelay);

                        // Flush to registry immediately
                        clsKeybdKey.Flush();

                        // Notify that the system regsettings have changed.
                        W32API.NotifyWinUserSystem(W32API.NWUS_EVENT.NWUSE_KEYBOARD_RATE);
                    }
                }
            }
            catch (Exception clsException)
            {
                Log.Instance().Err(clsException, "Failed to set keyboard repeat");
            }
        }

        /// <summary>Set a key to a value, deleting it if it is the delete value</summary>        
        private static void SetKbdRepeatValue(RegistryKey clsKeybdKey, string strName, int nValue)
        {
            if (nValue == k_nDeleteValue)
            {
                clsKeybdKey.DeleteValue(strName, false);
            }
            else
            {
                clsKeybdKey.SetValue(strName, nValue, RegistryValueKind.DWord);
            }
        }
    }
}
