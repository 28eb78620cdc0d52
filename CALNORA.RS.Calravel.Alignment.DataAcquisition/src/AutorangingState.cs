using System;
using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Commands each head in turn to autorange.
    /// </summary>
    class AutorangingState : CommandExecuteState
    {
        #region OPERATIONS
        /// <summary>
        /// Evaluate incoming event.
        /// Will autorange each head in turn then change to the idle state.
        /// </summary>
        /// <param name="evtAcq">Unused.</param>
        public override void Pulse(AcquisitionEvent evtAcq)
        {
            // Load command parameters
            DoAutorangingCommand clsCommand = Command as DoAutorangingCommand;
            if (clsCommand == null)
            {
                OnError(OpCodes.eINTERNAL_ERROR, "Invalid command object for autoranging");
            }
            else
            {
                // Autorange head A
                AutorangingFunc clsCmdFunc = new AutorangingFunc(clsCommand, PostClientEvent);
                clsCmdFunc.Head = HeadType.eHEAD_A;
                AlignmentData clsData = null;
                OpCodes eOpCodes = clsCmdFunc.ExecuteCommand(ref clsData);
                if (eOpCodes != OpCodes.eSUCCESS)
                {
                    // Failed - this state ends
                    OnError(eOpCodes, "Failed to autorange head A");
                }
                else
                {
                    // Autorange head B
                    clsCmdFunc.Head = HeadType.eHEAD_B;
                    eOpCodes = clsCmdFunc.ExecuteCommand(ref clsData);
                    if (eOpCodes != OpCodes.eSUCCESS)
                    {
                        // Failed - this state ends
                        OnError(eOpCodes, "Failed to autorange head B");
                    }
                    else
                    {
                        // Success
                        PostClientEvent(new CommandResponseEvent<OpCodes>(eOpCodes, this.Command));
                        ChangeState(typeof(IdleState));
                    }
                }
            }
        }
        /// <summary>
        /// Does this state care about a particular event
        /// </summary>
        /// <param name="evtAcq">OperationEvent</param>
        /// <returns>FALSE - not interested in this event</returns>
        public override bool WillConsumeEvent(AcquisitionEvent evtAcq)
        {
            return (false);
        }
        #endregion
        #region PROPERTIES
        /// <summary>
        /// Get state unique id
        /// </summary>
        public override AcqState Id
        {
            get { return (AcqState.eAUTORANGING); }
        }
        #endregion
        #region CONSTRUCTORS
        /// <summary>
        /// Minimal constructor
        /// </summary>
        /// <param name="fncClientEvent">Call back to be used when raising client events</param>
        /// <param name="fncSMEvent">Call back to be used when raising state machine events</param>
        /// <param name="fncCreateState">Call back used to instantiate new states</param>
        /// <param name="fncSetNextState">Call back used to change the current state to a new state</param>
        public AutorangingState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, CreateStateHandler fncCreateState, SetNextStateHandler fncChangeState) :
            base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        {
        }
        #endregion
    }
}
