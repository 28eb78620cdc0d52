/*
 * Client event carrying one head's battery state; CmdFunc.CheckBatteryStatus raises one per head
 * after each successful battery read. Because the setters are private, only the constructor fills
 * the two values.
 */
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Platform;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// client event fpor pairedhead battery status
    /// </summary>
    public class HeadBatteryStatusEvent: AcquisitionEvent
    {
        #region ctors, etc

        public HeadBatteryStatusEvent(HeadType eHead, BatteryDefines.State eBattState)
        {
            Head = eHead;
            BatteryStatus = eBattState;
        }

        #endregion

        #region public members

        public HeadType Head
        {
            get
            {
                return m_eHead;
            }
            private set
            {
                m_eHead = value;
            }
        }
        public BatteryDefines.State BatteryStatus
        {
            get 
            {
                return m_eBattState; 
            }
            private set
            {
                m_eBattState = value;
            }
        }

        #endregion
     
        #region members
        
        private BatteryDefines.State m_eBattState;
        /// <summary>
        /// The default eHEAD_UNKNOWN is overwritten, because the only constructor assigns Head.
        /// </summary>
        private HeadType m_eHead = HeadType.eHEAD_UNKNOWN;

        #endregion

        //end class HeadBatteryStatusEvent
    }
}
