/*
 * Abstract base that polls a subclass-supplied battery state on a background thread and raises an
 * event whenever the state differs from the last one seen. A subclass calls StartPollThread once.
 * The loop then waits PollInterval milliseconds between reads, using the timed wait on the
 * "polling done" event as both its sleep and its stop signal. Dispose or the finalizer sets that
 * event and blocks until the loop signals the "thread done" event. Only Dispose also releases the
 * mutex and the two events.
 */
using System;
using System.Threading;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Framework.Platform
{
    public abstract class BatteryPollThread : IDisposable, IBatteryInfo
    {
        /// <summary>
        /// Event declarations
        /// </summary>
        public delegate void BatteryEventHandler(BatteryDefines.State eState);
        /// <summary>
        /// Raised on the poll thread, not the subscriber's thread, and only on a change of state.
        /// The first read fires it unless that read returns eUNKNOWN, which is the initial
        /// remembered state.
        /// </summary>
        public event BatteryEventHandler OnBatteryStateChanged;

        // Get the current battery level
        public abstract BatteryDefines.State GetBatteryState();
        public abstract int GetBatteryLevel();

        /// <summary>
        /// Variable declarations 
        /// </summary>
        private ManualResetEvent m_evtIsBatteryPollingDone = new ManualResetEvent(false);
        /// <summary>
        /// Set by the poll thread as it exits, so StopPollThread can block until the loop has
        /// finished.
        /// </summary>
        private ManualResetEvent m_evtIsBatteryThreadDone = new ManualResetEvent(false);

        /// <summary>
        /// Member variables
        /// </summary>
        private Thread                  m_thrdPoll   = null;
        private bool                    m_bIsDisposed = false;
        /// <summary>
        /// Last state seen by the loop; in this class only BatteryPollLoop reads or writes it. It
        /// starts as eUNKNOWN.
        /// </summary>
        private BatteryDefines.State    m_eBatteryState = BatteryDefines.State.eUNKNOWN;

        /// <summary>
        /// Milliseconds between polls; PollInterval locks the Mutex instance as a monitor around
        /// each read and write, and the loop reads it again before every wait.
        /// </summary>
        private int     m_nPollInterval = 3000;
        private Mutex   m_mtxPollInterval = new Mutex();

        protected BatteryPollThread()
        {
        }
        ~BatteryPollThread()
        {
            // The finalizer path only stops the poll thread; the mutex and events are left for
            // their own finalization.
            DoDispose(DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED);
        }

        /// <summary>
        /// Property declarations
        /// </summary>
        public int PollInterval
        {
            get
            {
                int nInterval;
                lock (m_mtxPollInterval)
                {
                    nInterval = m_nPollInterval;
                }
                return nInterval;
            }
            set
            {
                lock (m_mtxPollInterval)
                {
                    m_nPollInterval = value;
                }
            }
        }
        /// <summary>
        /// Public member functions
        /// </summary>
        public void Dispose()
        {
            DoDispose(DisposeUtility.DisposeOption.eDISPOSE_ALL);
            // Finalization is suppressed only after full disposal, so the finalizer does not try
            // to stop the thread a second time.
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Protected member functions
        /// </summary>
        protected virtual void DoDisposeManaged()
        {
            // Free managed resources
            DisposeUtility.SafeDispose(m_mtxPollInterval);
            DisposeUtility.SafeDispose(m_evtIsBatteryPollingDone);
            DisposeUtility.SafeDispose(m_evtIsBatteryThreadDone);
        }
        protected virtual void DoDisposeUnmanaged()
        {
            // Free unmanaged resources
            StopPollThread();
        }
        /// <summary>
        /// Private member functions
        /// </summary>
        private void DoDispose(DisposeUtility.DisposeOption eDisposeOption)
        {
            // m_bIsDisposed turns repeat calls into no-ops. Unmanaged cleanup runs before managed
            // cleanup, so the thread is stopped before the events it waits on are disposed.
            if (!m_bIsDisposed)
            {
                switch (eDisposeOption)
                {
                    case DisposeUtility.DisposeOption.eDISPOSE_ALL:
                        DoDisposeUnmanaged();
                        DoDisposeManaged();
                        break;

                    case DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED:
                        DoDisposeUnmanaged();
                        break;

                    // An unrecognised option is logged and then treated as a full dispose.
                    default:
                        Log.Instance().Err("Unknown dispose option {0}", eDisposeOption);
                        DoDisposeUnmanaged();
                        DoDisposeManaged();
                        break;
                }

                m_bIsDisposed = true;
            }
        }
        protected void StartPollThread()
        {
            // A second call while m_thrdPoll is set is logged and ignored; the field is not
            // cleared when the thread ends.
            if (m_thrdPoll == null)
            {
                m_thrdPoll = new Thread(BatteryPollLoop);
                if (m_thrdPoll != null)
                {
                    m_thrdPoll.Name = "Battery poll thread: " + ToString();
                    // As a background thread it does not keep the process alive if Dispose is
                    // never called.
                    m_thrdPoll.IsBackground = true;
                    m_thrdPoll.Start();
                }
                else
                {
                    Log.Instance().Err("Could not create the battery poll thread");
                }
            }
            else
            {
                Log.Instance().Err("Battery poll thread is already running");
            }
        }
        private void StopPollThread()
        {
            // Setting the event first wakes the loop out of its timed wait. The wait for the done
            // event happens only if a thread was started, because otherwise nothing would set it.
            m_evtIsBatteryPollingDone.Set();
            if (m_thrdPoll != null)
            {
                m_evtIsBatteryThreadDone.WaitOne();
            }
        }
        private bool IsPollingBattery()
        {
            // WaitOne returns false on timeout, so this returns true when the full interval passed
            // with no stop request. Once the stop event is set, WaitOne returns true at once and
            // the loop ends.
            return (!m_evtIsBatteryPollingDone.WaitOne(PollInterval, false));
        }
        private void BatteryPollLoop()
        {
            try
            {
                while (IsPollingBattery())
                {
                    // Get battery state
                    BatteryDefines.State eNowBatteryState = GetBatteryState();
                    if (m_eBatteryState != eNowBatteryState)
                    {
                        // battery state changed, fire code
                        m_eBatteryState = eNowBatteryState;
                        // The null check skips firing when nothing is subscribed. Handlers run
                        // synchronously on this thread, so a slow handler delays the next poll.
                        if (OnBatteryStateChanged != null)
                        {
                            OnBatteryStateChanged(m_eBatteryState);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from GetBatteryState or a handler ends polling for good and is
                // logged, not rethrown. The thread-done event is still set after the catch, so
                // StopPollThread does not wait forever.
                Log.Instance().Err("Exception [{0}]caught in thread {1}", ex.Message, m_thrdPoll.Name);
            }

            // Finished with our thread so ensure we are disposed
            m_evtIsBatteryThreadDone.Set();
        }
    }
}
