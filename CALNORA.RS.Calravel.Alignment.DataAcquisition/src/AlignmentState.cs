using System;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Enumeration of acquisition states
    /// </summary>
    public enum AcqState
    {
        eNONE,
        eINIT,
        eIDLE,
        eACQUIRING,
        eAUTORANGING,
        eSWITCH_LASERS,
        eERROR
    }
    /// <summary>
    /// Base class for instrument states
    /// </summary>
    abstract class AlignmentState : AcquisitionState
    {
        #region PROPERTIES
        /// <summary>
        /// Get the unique state identifier
        /// </summary>
        public abstract AcqState Id { get; }
        #endregion
        #region CONSTRUCTORS
        /// <summary>
        /// Minimal constructor
        /// </summary>
        /// <param name="fncClientEvent">Call back to be used when raising client events</param>
        /// <param name="fncSMEvent">Call back to be used when raising state machine events</param>
        /// <param name="fncCreateState">Call back used to instantiate new states</param>
        /// <param name="fncSetNextState">Call back used to change the current state to a new state</param>
        public AlignmentState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, CreateStateHandler fncCreateState, SetNextStateHandler fncChangeState) :
            base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        {
        }
        #endregion
    }
}
