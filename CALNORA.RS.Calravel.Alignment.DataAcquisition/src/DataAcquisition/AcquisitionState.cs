using System;

namespace CALNORA.RS.Calravel.Framework.DataAcquisition
{
    /// <summary>
    /// Base of the states an AcquisitionStateMachine runs. A state is pulsed once with a null event when it is
    /// entered, then with each queued event it will consume.
    /// </summary>
    public abstract class AcquisitionState
    {
        public delegate AcquisitionState CreateStateHandler(Type clsStateType);

        public delegate void SetNextStateHandler(AcquisitionState clsNextState);

        protected AcquisitionState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent,
                                   CreateStateHandler fncCreateState, SetNextStateHandler fncSetNextState)
        {
            m_fncClientEvent = fncClientEvent;
            m_fncSMEvent = fncSMEvent;
            m_fncCreateState = fncCreateState;
            m_fncSetNextState = fncSetNextState;
        }

        /// <summary>
        /// Handles an event: null when the state is entered
        /// </summary>
        public abstract void Pulse(AcquisitionEvent evtAcq);

        /// <summary>
        /// True if the state handles this event; other events wait in the machine's queue for a state that does
        /// </summary>
        public abstract bool WillConsumeEvent(AcquisitionEvent evtAcq);

        /// <summary>
        /// Sends an event to the client, on the client's thread
        /// </summary>
        protected void PostClientEvent(AcquisitionEvent evtClient)
        {
            m_fncClientEvent(evtClient);
        }

        protected AcquisitionState CreateNewState(Type clsStateType)
        {
            return m_fncCreateState(clsStateType);
        }

        protected void ChangeState(Type clsStateType)
        {
            ChangeState(CreateNewState(clsStateType));
        }

        protected void ChangeState(AcquisitionState clsNextState)
        {
            m_fncSetNextState(clsNextState);
        }

        public override string ToString()
        {
            return GetType().Name;
        }

        private readonly AcquisitionEvent.EventHandler m_fncClientEvent;
        // Queues an event to the state machine
        private readonly AcquisitionEvent.EventHandler m_fncSMEvent;
        private readonly CreateStateHandler m_fncCreateState;
        private readonly SetNextStateHandler m_fncSetNextState;
    }
}
