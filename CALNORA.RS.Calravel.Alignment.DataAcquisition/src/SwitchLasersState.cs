/*
 * Switches the lasers on head A and then on head B by reusing one function object, and stops at
 * the first failure by calling OnError. Only when both heads succeed does it post a command
 * response to the client and move the state machine to idle. It never consumes incoming events.
 */
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using System;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// This state will execute the SwitchLasers command.
    /// </summary>
    internal class SwitchLasersState : CommandExecuteState
    {
        public SwitchLasersState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, AcquisitionState.CreateStateHandler fncCreateState, AcquisitionState.SetNextStateHandler fncChangeState)
            : base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        { }
        /// <summary>
        /// State id
        /// </summary>
        public override AcqState Id
        {
            get { return AcqState.eSWITCH_LASERS; }
        }

        public override void Pulse(AcquisitionEvent evtAcq)
        {
            // Command is cast with as, so a command of the wrong type ends in an internal error
            // rather than an exception.
            DoSwitchLasersCommand swCmd = Command as DoSwitchLasersCommand;

            if (swCmd == null)
            {
                OnError(OpCodes.eINTERNAL_ERROR, "Invalid command object for laser switch");
                return;
            }

            SwitchLaserFunc switchLaser = new SwitchLaserFunc(swCmd, PostClientEvent);
            switchLaser.Head = HeadType.eHEAD_A;

            // The same clsData reference goes to both head calls, so whatever head A's call leaves
            // in it is what head B's call receives.
            AlignmentData clsData = null;
            OpCodes eOpCodes = switchLaser.ExecuteCommand(ref clsData);
            if (eOpCodes != OpCodes.eSUCCESS)
            {
                OnError(eOpCodes, "Failed to switch laser for head A");
                return;
            }

            switchLaser.Head = HeadType.eHEAD_B;
            eOpCodes = switchLaser.ExecuteCommand(ref clsData);
            if (eOpCodes != OpCodes.eSUCCESS)
            {
                OnError(eOpCodes, "Failed to switch laser for head B");
                return;
            }

            // eOpCodes can only be success here, because every failure has already returned.
            PostClientEvent(new CommandResponseEvent<OpCodes>(eOpCodes, Command));

            ChangeState(typeof(IdleState));
        }

        public override bool WillConsumeEvent(AcquisitionEvent evtAcq)
        {
            return false;
        }
    }
}
