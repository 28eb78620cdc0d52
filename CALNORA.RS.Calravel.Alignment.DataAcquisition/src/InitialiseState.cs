using System;
using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Initialises the instrument
    /// </summary>
    class InitialiseState : AlignmentState
    {
        #region OPERATIONS
        /// <summary>
        /// Do instrument initialisation when a pulse arrives
        /// </summary>
        /// <param name="evtAcq">AcquisitionEvent, not used</param>
        public override void Pulse(AcquisitionEvent evtAcq)
        {
            OpCodes eOpCodes = AlignmentHeadsManager.Instance().InitHeads();
            if (eOpCodes == OpCodes.eSUCCESS)
            {
                ChangeState(typeof(IdleState));
            }
            else
            {
                PostClientEvent(new ErrorEvent<OpCodes>(eOpCodes));
                ChangeState(typeof(ErrorState));
            }
        }
        /// <summary>
        /// Does this state care about a particular event
        /// </summary>
        /// <param name="evtAcq">OperationEvent</param>
        /// <returns>TRUE - support re-init events only</returns>
        public override bool WillConsumeEvent(AcquisitionEvent evtAcq)
        {
            return (evtAcq is ReinitEvent);
        }
        #endregion
        #region PROPERTIES
        /// <summary>
        /// Get state unique id
        /// </summary>
        public override AcqState Id
        {
            get { return(AcqState.eINIT); }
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
        public InitialiseState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, CreateStateHandler fncCreateState, SetNextStateHandler fncChangeState) :
            base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        {
        }
        #endregion
    }
}
