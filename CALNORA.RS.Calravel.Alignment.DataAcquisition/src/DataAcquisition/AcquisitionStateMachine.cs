using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Framework.DataAcquisition
{
    /// <summary>
    /// Runs acquisition states on its own thread. Commands and reinit requests are queued and handed to the
    /// current state when it will consume them; a state is pulsed once when it is entered. Events for the client
    /// are handed to OnClientEvent on the thread of the client's control. Safe to call from any thread.
    /// </summary>
    public abstract class AcquisitionStateMachine : IDisposable
    {
        /// <summary>
        /// The client's control: client events are raised on its thread
        /// </summary>
        public Control ClientInvoker { get; private set; }

        public AcquisitionState CurrentState
        {
            get { lock (m_clsLock) { return m_clsCurrentState; } }
        }

        /// <summary>
        /// Starts the machine in its initial state, raising client events on the thread of clsClientInvoker.
        /// Once started, a further call only changes the client.
        /// </summary>
        public void Start(Control clsClientInvoker)
        {
            lock (m_clsLock)
            {
                ClientInvoker = clsClientInvoker;
                if (m_clsThread != null)
                {
                    return;
                }
                m_clsThread = new Thread(Run);
                m_clsThread.Name = GetType().Name;
                m_clsThread.IsBackground = true;
            }
            SetNextState(CreateInitialState());
            m_clsThread.Start();
        }

        /// <summary>
        /// Queues a command for the current or a later state
        /// </summary>
        public void PostCommand(AcquisitionCommand clsCommand)
        {
            PostEvent(new CommandEvent(clsCommand));
        }

        /// <summary>
        /// Queues a request to initialise again
        /// </summary>
        public void Reinit()
        {
            PostEvent(new ReinitEvent());
        }

        public void Dispose()
        {
            if (!m_bIsDisposed)
            {
                m_bIsDisposed = true;
                DisposeManaged();
            }
            GC.SuppressFinalize(this);
        }

        protected AcquisitionStateMachine()
        {
        }

        protected abstract AcquisitionState CreateInitialState();

        /// <summary>
        /// Handles an event for the client, on the client control's thread
        /// </summary>
        protected abstract void OnClientEvent(AcquisitionEvent clsAcqEvt);

        protected AcquisitionState CreateNewState(Type clsStateType)
        {
            return (AcquisitionState)Activator.CreateInstance(clsStateType,
                new AcquisitionEvent.EventHandler(PostClientEvent),
                new AcquisitionEvent.EventHandler(PostEvent),
                new AcquisitionState.CreateStateHandler(CreateNewState),
                new AcquisitionState.SetNextStateHandler(SetNextState));
        }

        protected virtual void DisposeManaged()
        {
            Thread clsThread;
            lock (m_clsLock)
            {
                m_bStop = true;
                clsThread = m_clsThread;
                Monitor.PulseAll(m_clsLock);
            }
            if (clsThread != null && clsThread != Thread.CurrentThread)
            {
                clsThread.Join(5000);
            }
            DisposeRetiredStates();
            (m_clsCurrentState as IDisposable).SafeDispose();
        }

        private void PostEvent(AcquisitionEvent evtAcq)
        {
            lock (m_clsLock)
            {
                m_lstEvents.Add(evtAcq);
                Monitor.PulseAll(m_clsLock);
            }
        }

        private void SetNextState(AcquisitionState clsNextState)
        {
            lock (m_clsLock)
            {
                Log.Instance().Info("{0}: {1} -> {2}", GetType().Name, m_clsCurrentState, clsNextState);
                if (m_clsCurrentState != null && m_clsCurrentState != clsNextState)
                {
                    m_lstRetiredStates.Add(m_clsCurrentState);
                }
                m_clsCurrentState = clsNextState;
                m_bEnterPending = true;
                Monitor.PulseAll(m_clsLock);
            }
        }

        private void PostClientEvent(AcquisitionEvent evtClient)
        {
            Control clsInvoker = ClientInvoker;
            if (clsInvoker != null && !clsInvoker.IsDisposed && clsInvoker.IsHandleCreated)
            {
                try
                {
                    clsInvoker.BeginInvoke(new AcquisitionEvent.EventHandler(RaiseClientEvent), evtClient);
                    return;
                }
                catch (Exception e)
                {
                    Log.Instance().Err(e, "{0}: cannot pass {1} to the client's thread", GetType().Name, evtClient);
                }
            }
            RaiseClientEvent(evtClient);
        }

        private void RaiseClientEvent(AcquisitionEvent evtClient)
        {
            try
            {
                OnClientEvent(evtClient);
            }
            catch (Exception e)
            {
                Log.Instance().Err(e, "{0}: client failed on {1}", GetType().Name, evtClient);
            }
        }

        /// <summary>
        /// Disposes the states left, here on the machine's thread: a state may leave from a thread it owns
        /// </summary>
        private void DisposeRetiredStates()
        {
            List<AcquisitionState> lstRetired;
            lock (m_clsLock)
            {
                lstRetired = new List<AcquisitionState>(m_lstRetiredStates);
                m_lstRetiredStates.Clear();
            }
            foreach (AcquisitionState clsState in lstRetired)
            {
                (clsState as IDisposable).SafeDispose();
            }
        }

        private void Run()
        {
            while (true)
            {
                AcquisitionState clsState;
                AcquisitionEvent evtAcq = null;
                bool bEntering = false;
                lock (m_clsLock)
                {
                    while (true)
                    {
                        if (m_bStop)
                        {
                            return;
                        }
                        clsState = m_clsCurrentState;
                        if (m_bEnterPending)
                        {
                            m_bEnterPending = false;
                            bEntering = true;
                            break;
                        }
                        int nIndex = m_lstEvents.FindIndex(clsState.WillConsumeEvent);
                        if (nIndex >= 0)
                        {
                            evtAcq = m_lstEvents[nIndex];
                            m_lstEvents.RemoveAt(nIndex);
                            break;
                        }
                        Monitor.Wait(m_clsLock);
                    }
                }
                if (bEntering)
                {
                    DisposeRetiredStates();
                }
                try
                {
                    clsState.Pulse(evtAcq);
                }
                catch (Exception e)
                {
                    Log.Instance().Err(e, "{0}: {1} failed on {2}", GetType().Name, clsState, evtAcq);
                }
            }
        }

        private readonly object m_clsLock = new object();
        private readonly List<AcquisitionEvent> m_lstEvents = new List<AcquisitionEvent>();
        private readonly List<AcquisitionState> m_lstRetiredStates = new List<AcquisitionState>();
        private AcquisitionState m_clsCurrentState;
        private bool m_bEnterPending;
        private bool m_bStop;
        private bool m_bIsDisposed;
        private Thread m_clsThread;
    }
}
