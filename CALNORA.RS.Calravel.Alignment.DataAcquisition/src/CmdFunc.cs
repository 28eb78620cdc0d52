/*
 * Base for alignment command functors. ExecuteCommand first runs a battery check on both heads
 * once the shared check time has passed, then calls the simulator or physical-head override, as
 * chosen by the heads manager. Before a physical command it also sends the low-battery voltage
 * limit to each paired head while a shared flag asks for it. The check time and the flag are
 * static, so all instances share them, and the two static methods arm them for the next command.
 */
using System;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Platform;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Base Class for all Alignment CmdFunc functors
    /// </summary>
    internal abstract class CmdFunc
    {
        #region ctors, etc

        protected CmdFunc(AlignmentCommand clsCommand, AcquisitionEvent.EventHandler fncClientEvent)
            : this()
        {
            m_clsCommand = clsCommand;
            m_fncClientEvent = fncClientEvent;
        }

        private CmdFunc()
        {}

        #endregion

        #region Public Static

        /// <summary>
        /// Setting the time to now makes the next ExecuteCommand of any instance run the battery
        /// check.
        /// </summary>
        public static void CheckBattStateNextCmd()
        {
            ms_stcBattCheckTime = DateTime.Now;
        }

        public static void SetLowBattVLevelNextCmd()
        {
            ms_bSetLowBattLevels = true;
        }

        #endregion

        #region public methods

        /// <summary>
        /// The head the command targets; each subclass decides whether it is the laser side or the
        /// sensor side.
        /// </summary>
        public HeadType Head
        {
            get
            {
                return m_eHead;
            }
            set
            {
                m_eHead = value;
            }
        }

        /// <summary>
        /// execute the command
        /// </summary>
        /// <param name="rclsResponseData"></param>
        /// <returns>the status code</returns>
        public OpCodes ExecuteCommand(ref AlignmentData rclsResponseData)
        {
            var eOpCode = OpCodes.eSUCCESS;

            // Heads are checked A then B. A failure skips B, returns that code without running the
            // command, and leaves the check time unchanged so the next command checks again. On
            // success the next check comes HeadBatteryCheckInterval seconds later; an interval of
            // 60 allows at most one check per minute.
            if (DateTime.Now >= ms_stcBattCheckTime)
            {
                eOpCode = CheckBatteryStatus(HeadType.eHEAD_A);

                if (OpCodes.eSUCCESS == eOpCode)
                {
                    eOpCode = CheckBatteryStatus(HeadType.eHEAD_B);

                    if (OpCodes.eSUCCESS == eOpCode)
                    {
                        ms_stcBattCheckTime = DateTime.Now + TimeSpan.FromSeconds(AlignmentHead.HeadBatteryCheckInterval);
                    }
                }
            }

            if (OpCodes.eSUCCESS == eOpCode)
            {
                if (AlignmentHeadsManager.Instance().IsSimulating)
                {
                    eOpCode = ExecuteCommandOnSimulator(ref rclsResponseData);
                }
                else
                {
                    // Cleared before the loop and set again if any head rejects the limit, so the
                    // limit is resent on the next physical command. Such a failure does not stop
                    // this command.
                    if (ms_bSetLowBattLevels)
                    {
                        ms_bSetLowBattLevels = false;
                        var clsHeads = AlignmentHeadsManager.Instance().GetPairedHeads();

                        var dLowBattLimit = AlignmentHead.GetBatteryVoltageLimits().LowCriticalBoundary;

                        foreach(PhysicalHead clsHead in clsHeads)
                        {
                            if (clsHead != null && OpCodes.eSUCCESS != clsHead.SetLowBatteryVoltageLevel(dLowBattLimit))
                            {
                                ms_bSetLowBattLevels = true;
                            }
                        }

                    }

                    eOpCode = ExecuteCmdOnPhysicalHead(ref rclsResponseData);
                }
            }

            return eOpCode;
        }

        #endregion

        #region Abstract

        /// <summary>
        /// implementors do the actual work
        /// </summary>
        /// <param name="rclsResponseData"></param>
        /// <returns>status code</returns>
        protected abstract OpCodes ExecuteCmdOnPhysicalHead(ref AlignmentData rclsResponseData);

       
        /// <summary>
        /// implementors do the actual work
        /// </summary>
        /// <param name="rclsResponseData"></param>
        /// <returns>status code</returns>
        protected abstract OpCodes ExecuteCommandOnSimulator(ref AlignmentData rclsResponseData);
        
        #endregion

        #region Protected

        protected AlignmentCommand Command
        {
            get
            {
                return m_clsCommand;
            }
        }

        /// <summary>
        /// notifies any registered observers that an event has happened
        /// </summary>
        /// <param name="clsAcqEvent"></param>
        protected void RaiseClientEvent(AcquisitionEvent clsAcqEvent)
        {
            // A missing delegate is only logged. Exceptions thrown by the client handler are
            // caught and logged, so they do not reach the command.
            if (null == m_fncClientEvent)
            {
                Log.Instance().Err("No delegate defined for event notification");
                return;
            }

            try
            {
                m_fncClientEvent(clsAcqEvent);
            }
            catch (Exception e)
            {
                Log.Instance().Err(e,"Failed to raise event {0}", clsAcqEvent);
            }
        }


        #endregion

        #region private methods

        /// <summary>
        /// Raises one HeadBatteryStatusEvent after each successful read, and returns eNO_HEAD when
        /// no head is paired for the type.
        /// </summary>
        private OpCodes CheckBatteryStatus(HeadType eHeadType)
        {
            OpCodes eOpCode;

            var clsHead = AlignmentHeadsManager.Instance().GetPairedHead(eHeadType);

            if (null == clsHead)
            {
                eOpCode = OpCodes.eNO_HEAD;
            }
            else
            {
                BatteryDefines.State eBattState;

                eOpCode = clsHead.GetBatteryState(out eBattState);

                if (OpCodes.eSUCCESS == eOpCode)
                {
                    RaiseClientEvent(new HeadBatteryStatusEvent(eHeadType, eBattState));
                }
            }

            return eOpCode;
        }
        #endregion

        #region Members

        /// <summary>
        /// Initialised to the time of type load, so the first command checks batteries.
        /// ms_bSetLowBattLevels likewise starts true, so the first physical command sends the
        /// limits.
        /// </summary>
        private static DateTime ms_stcBattCheckTime = DateTime.Now;
        private static bool ms_bSetLowBattLevels = true; 

        private AcquisitionEvent.EventHandler m_fncClientEvent;
        private HeadType m_eHead;
        private AlignmentCommand m_clsCommand;

        #endregion

        //end class CmdFunc
    }
}
