using System;
using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// State achieved after successful instrument initialisation
    /// </summary>
    class IdleState : AlignmentState
    {
        #region OPERATIONS
        /// <summary>
        /// Evaluate incoming event
        /// </summary>
        /// <param name="evtAcq">Idle, stop/restart command or other event</param>
        public override void Pulse(AcquisitionEvent evtAcq)
        {
            // Event we are interested in?
            if (evtAcq is ReinitEvent)
            {
                // Change to init state
                ChangeState(typeof(InitialiseState));
            }
            else if (evtAcq is CommandEvent)
            {
                // See what command we have been sent
                CommandEvent evtCommand = evtAcq as CommandEvent;
                AlignmentCommand cmdAcq = evtCommand.Command as AlignmentCommand;
                if (cmdAcq == null)
                {
                    Log.Instance().Err("Unexpected command type {0}", evtCommand.Command);
                    // Acknowledge the command
                    PostClientEvent(new CommandResponseEvent<OpCodes>(OpCodes.eINTERNAL_ERROR, evtCommand.Command));
                }
                else
                {
                    // Redirect to sub-state appropriate for request
                    switch (cmdAcq.Id)
                    {
                        case AlignmentCommand.CommandId.eACQUIRE_DATA:
                            ChangeToCmdState(typeof(AcquiringState), cmdAcq);
                            break;
                        case AlignmentCommand.CommandId.eDO_AUTORANGING:
                            ChangeToCmdState(typeof(AutorangingState), cmdAcq);
                            break;
                        case AlignmentCommand.CommandId.eSWITCH_LASERS:
                            ChangeToCmdState(typeof (SwitchLasersState), cmdAcq);
                            break;
                        case AlignmentCommand.CommandId.eSTOP_ACQUISITION:
                            // Acknowledge the send command
                            PostClientEvent(new CommandResponseEvent<OpCodes>(OpCodes.eSUCCESS, cmdAcq));
                            break;
                        default:
                            Log.Instance().Err("Unexpected command type {0}", cmdAcq.Id);
                            // Acknowledge the command
                            PostClientEvent(new CommandResponseEvent<OpCodes>(OpCodes.eINTERNAL_ERROR, cmdAcq));
                            break;
                    }
                }
            }
            else if (evtAcq != null)
            {
                Log.Instance().Err("Unexpected event type {0}", evtAcq);
            }
        }
        /// <summary>
        /// Does this state care about a particular event
        /// </summary>
        /// <param name="evtAcq">OperationEvent</param>
        /// <returns>TRUE - interested in command and re-init events</returns>
        public override bool WillConsumeEvent(AcquisitionEvent evtAcq)
        {
            return((evtAcq is CommandEvent) || (evtAcq is ReinitEvent));
        }
        #endregion
        #region PROPERTIES
        /// <summary>
        /// Get state unique id
        /// </summary>
        public override AcqState Id
        {
            get { return (AcqState.eIDLE); }
        }
        #endregion
        #region NON-PUBLIC OPERATIONS
        /// <summary>
        /// Instantiate an acquisition command execute state given an acquisition command
        /// </summary>
        /// <param name="clsStateType">Command execute state to instantiate</param>
        /// <param name="cmdExecute">Command to execute</param>
        void ChangeToCmdState(Type clsStateType, AlignmentCommand cmdExecute)
        {
            CommandExecuteState clsNewState = CreateNewState(clsStateType) as CommandExecuteState;
            if (clsNewState == null)
            {
                Log.Instance().Err("Invalid command state type {0}", clsStateType);
            }
            else
            {
                clsNewState.Command = cmdExecute;
                ChangeState(clsNewState);
            }
        }
        #endregion
        #region CONSTRUCTORS
        /// <summary>
        /// Optimum constructor for interaction management with other states
        /// </summary>
        /// <param name="fncClientEvent">Call back to be used when raising client events</param>
        /// <param name="fncSMEvent">Call back to be used when raising state machine events</param>
        /// <param name="fncCreateState">Call back used to instantiate new states</param>
        /// <param name="fncSetNextState">Call back used to change the current state to a new state</param>
        public IdleState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, CreateStateHandler fncCreateState, SetNextStateHandler fncChangeState) :
            base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        {
        }
        #endregion
    }
}
