namespace CALNORA.RS.Calravel.Framework.Platform
{
    using System;
    using OpenNETCF.WindowsCE;
    using CALNORA.RS.Calravel.Framework.Utilities;

    /// <summary>
    /// Reboot the device periodically to keep things nice and fresh,
    /// avoid any memory leaks and so forth.
    /// </summary>
    public sealed class DailyReboot
    {
        private DateTime m_stcLastKickTime = DateTime.Now;
        private DateTime m_stcWatchdogStartTime = DateTime.Now;
        
        private bool m_bIsEnabeld = true;
        
        /// <summary>DailyReboot smart interface.</summary>
        /// <returns>Instance of DailyReboot</returns>
        public static DailyReboot Instance()
        {
            return Singleton<DailyReboot>.Instance();
        }
        
        /// <summary>Call this for a successful kick -- i.e. the Device is OK</summary>
        public void Kick()
        {
            m_stcLastKickTime = DateTime.Now;
            Log.Instance().Info("Kicked ResetWatchdog at {0} on {1}", m_stcLastKickTime.ToShortTimeString(), m_stcLastKickTime.ToShortDateString());
        }
        
        /// <summary>Check and perform a soft reset if the watchdog has expired</summary>
        public void Check()
        {
            if (IsEnabled)
            {
                DateTime clsCurrentTime = DateTime.Now;
                TimeSpan clsWatchdogKickElapsedTime = clsCurrentTime - m_stcLastKickTime;
                TimeSpan clsCurrentTimeSpan = clsCurrentTime - m_stcWatchdogStartTime;
                
                Log.Instance().Info("Last kick {0:0.0} hrs ago, running for {1:0.0} hrs",
                                    clsWatchdogKickElapsedTime.TotalHours,
                                    clsCurrentTimeSpan.TotalHours);
                
                bool isDayChange = (clsCurrentTime.Day != m_stcLastKickTime.Day ||
                                    clsCurrentTime.Month != m_stcLastKickTime.Month ||
                                    clsCurrentTime.Year != m_stcLastKickTime.Year);
                
                if ((clsWatchdogKickElapsedTime.TotalHours > 1 && isDayChange) || 
                  clsWatchdogKickElapsedTime.TotalHours > 48)
                {
                    Log.Instance().Info("Watchdog barking -- time for a reset");
                    PowerManagement.SoftReset();
                }
            }
        }
        
        /// <summary>Whether the watchdog is enabled; setting it kicks the watchdog</summary>        
        public bool IsEnabled
        {
            get
            {
                return m_bIsEnabeld;
            }
            
            set
            {
                m_bIsEnabeld = value;
                Kick();
            }
        }
        
        /// <summary>Constructor.</summary>
        private DailyReboot()
        {
        }
    }
}
