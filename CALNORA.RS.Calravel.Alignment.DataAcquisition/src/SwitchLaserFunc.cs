/*
 * Switches the laser of the head named by Head on or off as the command states. Unlike the other
 * functors, it acts on that head itself rather than on its partner.
 */
using System;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// functor class for the switch lasers command
    /// </summary>
    internal class SwitchLaserFunc : CmdFunc
    {
        #region ctors, etc

        /// <summary>
        /// Constructor for this command will validate the command object
        /// </summary>
        public SwitchLaserFunc(DoSwitchLasersCommand clsCommand, AcquisitionEvent.EventHandler fncClientEvent)
            : base(clsCommand, fncClientEvent)
        {}

        #endregion 

        #region Protected

        protected override OpCodes ExecuteCommandOnSimulator(ref AlignmentData rclsResponseData)
        {
            // Nothing is switched in simulation, and the call returns success.
            return OpCodes.eSUCCESS;
        }

        protected override OpCodes ExecuteCmdOnPhysicalHead(ref AlignmentData rclsResponseData)
        {
            OpCodes eOpCode;
            // A missing or non-PhysicalHead head gives eNO_HEAD with no log entry, before the
            // command type is checked.
            var clsHead = AlignmentHeadsManager.Instance().GetPairedHead(Head) as PhysicalHead;

            if (null == clsHead)
            {
                eOpCode = OpCodes.eNO_HEAD;
            }
            else
            {
                var clsCmd = Command as DoSwitchLasersCommand;
                if (null == clsCmd)
                {
                    Log.Instance().Err("No command object for switch lasers");
                    eOpCode = OpCodes.eINTERNAL_ERROR;
                }
                else
                {
                    // MaxLaserBrightness is passed for both on and off, so a brightness chosen by
                    // autoranging is not used here.
                    eOpCode = clsHead.SwitchLaser(clsCmd.SwitchState, AlignmentHead.MaxLaserBrightness);
                }

            }
            return eOpCode;
        }

        #endregion

        //end class SwitchLaserFunc
        }
}
