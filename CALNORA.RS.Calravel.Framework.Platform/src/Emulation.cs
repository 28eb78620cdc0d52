namespace CALNORA.RS.Calravel.Framework.Platform
{
    using System;   
    using System.Windows.Forms;
    using CALNORA.RS.Calravel.Framework.Utilities;
    
    /// <summary>
    /// Determines if the application is running in the emulator and 
    /// provides support for emulation. 
    /// 
    /// Emulation class documentation
    ///
    /// Emulation support:
    /// 1) To run in "Emulation mode", a file called IsEmulating.txt must be 
    /// placed in the user folder.
    /// 2) Battery level emulation.
    ///    Decrements the battery level at regular intervals when Emulating.
    ///    Detect low battery levels while running in the emulator.
    /// </summary>    
    public sealed class Emulation : IDisposable
    {
        /// <summary>IsEmulating.txt file used to set Emulation mode</summary>
        private const string k_strIsEmulatingFile = "IsEmulating.txt";

        private bool m_bIsDisposed;
        private bool m_bIsEmulating;
        private int m_nBattLevel = 100;
        private object m_clsLockBattLevel = new object(); // Lock to give thread safety to the battery level 
        private Timer m_tmrBattLevelDecrement;
        
        /// <summary>Creates a new Emulation instance.</summary>
        /// <returns>New instance of Emulation</returns>
        [System.Diagnostics.DebuggerHidden]
        public static Emulation Instance()
        {
            return Singleton<Emulation>.Instance();
        }
        
        /// <summary>
        /// Gets whether running in Emulation mode.
        /// </summary>
        public bool IsEmulating
        {
            get
            {
                return m_bIsEmulating;
            }
            
            private set
            {
                m_bIsEmulating = value;
            }
        }

        /// <summary>Stores the Battery Level in an integer. Used to emulate battery level</summary>        
        public int BatteryLevel
        {
            get
            {
                int nBatteryLevel;
                
                lock (m_clsLockBattLevel)
                { 
                    nBatteryLevel = m_nBattLevel;
                }
                
                return nBatteryLevel;
            }
            
            set
            {
                lock (m_clsLockBattLevel)
                { 
                    m_nBattLevel = value;
                }
            }
        }
        
        /// <summary>Cleans up instance of Emulation.</summary>
        public void Dispose()
        {
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_ALL);
            
            GC.SuppressFinalize(this);
        }
        
        /// <summary>Constructor.</summary>
        private Emulation()
        {
            IsEmulating = System.IO.File.Exists(CMCPath.CombineWithUserPath(k_strIsEmulatingFile));
            Log.Instance().Info("Emulating = {0}", IsEmulating);
             
            if (IsEmulating)
            {
                m_tmrBattLevelDecrement = new Timer();
                m_tmrBattLevelDecrement.Tick += OnBattLevelDecrement;
                m_tmrBattLevelDecrement.Interval = 60000; // 1 minute (i.e. 60000ms)
                m_tmrBattLevelDecrement.Enabled = true;
            }
        }

        /// <summary>Destructor.</summary>
        ~Emulation()
        {
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED);
        }

        /// <summary>Called by the Timer decrementTimer.Tick eventHandler. 
        /// Decrements the Emulated Battery level. Battery level will not drop below 0.</summary>
        /// <param name="clsSender">Default sender instance</param>
        /// <param name="clsEvtArgs"> Event Arguments</param>
        private void OnBattLevelDecrement(object clsSender, EventArgs clsEvtArgs)
        {
            // Decrement battery level
            int nTempBattLevel = BatteryLevel;

            if (nTempBattLevel == 0)
            {
                // Reset battery
                BatteryLevel = 100;
            }
            else
            {
                BatteryLevel = nTempBattLevel - 1;
            }
        }
        
        /// <summary>
        /// Implements disposing both managed and unmanaged resources.
        /// </summary>
        /// <param name="eDisposeOption">Disposing or finalising</param>
        private void Dispose(DisposeUtility.DisposeOption eDisposeOption)
        {
            if (!m_bIsDisposed)
            {
                switch (eDisposeOption)
                {
                    case DisposeUtility.DisposeOption.eDISPOSE_ALL:
                        DisposeUnmanaged();
                        DisposeManaged();
                        break;
                    
                    case DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED:
                        DisposeUnmanaged();
                        break;
                        
                    default:
                        Log.Instance().Err("Unknown dispose option {0}", eDisposeOption);
                        DisposeUnmanaged();
                        DisposeManaged();
                        break;
                }
                
                m_bIsDisposed = true;
            }
        }
        
        /// <summary>
        /// Implements disposing managed resources from within Dispose call.
        /// </summary>
        private void DisposeManaged()
        {
            DisposeUtility.SafeDispose(m_tmrBattLevelDecrement);
        }
        
        /// <summary>
        /// Implements disposing unmanaged resources from within Dispose or Finalise calls.
        /// </summary>
        private void DisposeUnmanaged()
        {
        }
    }
}
