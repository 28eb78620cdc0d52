using System;
using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Base class for states that execute alignment commands
    /// </summary>
    abstract class CommandExecuteState : AlignmentState
    {
        #region PROPERTIES
        /// <summary>
        /// Get/set the command to be executed
        /// </summary>
        public AlignmentCommand Command
        {
            get
            { return (m_cmdExecute); }
            set
            { m_cmdExecute = value; }
        }
        #endregion
        #region OPERATIONS
        /// <summary>
        /// Any error handling
        /// </summary>
        /// <param name="eErrCode">Opcode</param>
        /// <param name="strDescription">Error description</param>
        protected void OnError(OpCodes eErrCode, string strDescription)
        {
            Log.Instance().Err("{0}:{1}", eErrCode, strDescription);
            
            // Change state after issueing event to client
            PostClientEvent((new CommandResponseEvent<OpCodes>(eErrCode, this.Command)));
            ChangeState(typeof (ErrorState));
        }
        #endregion
        #region DATA
        AlignmentCommand m_cmdExecute;
        #endregion
        #region CONSTRUCTORS
        /// <summary>
        /// Minimal constructor
        /// </summary>
        /// <param name="fncClientEvent">Call back to be used when raising client events</param>
        /// <param name="fncSMEvent">Call back to be used when raising state machine events</param>
        /// <param name="fncCreateState">Call back used to instantiate new states</param>
        /// <param name="fncSetNextState">Call back used to change the current state to a new state</param>
        public CommandExecuteState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, CreateStateHandler fncCreateState, SetNextStateHandler fncChangeState) :
            base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        {
        }

        #endregion
    }
}
