using System;
using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// State to hold while in error e.g. due to an instrument failure.
    /// </summary>
    class ErrorState : AlignmentState
    {
        #region OPERATIONS
        /// <summary>
        /// Evaluate incoming event.
        /// If the event is a re-init request action it and change to init state
        /// otherwise ignore it.
        /// </summary>
        /// <param name="evtAcq">AcquisitionEvent</param>
        public override void Pulse(AcquisitionEvent evtAcq)
        {
            // Event we are interested in?
            if (evtAcq is ReinitEvent)
            {
                // Change to init state
                ChangeState(typeof (InitialiseState));
            }
        }
        /// <summary>
        /// Does this state care about a particular event
        /// </summary>
        /// <param name="evtAcq">OperationEvent</param>
        /// <returns>TRUE - interested in re-init requests only</returns>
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
            get { return(AcqState.eERROR); }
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
        public ErrorState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, CreateStateHandler fncCreateState, SetNextStateHandler fncChangeState) :
            base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        {
        }
        #endregion
    }
}
