/*
 * Relays the device's suspend and resume events to registered IPowerNotify objects. The one
 * instance comes from Singleton and subscribes to DevicePower's Suspending and Resumed in its
 * constructor. Each event is logged, then every listener registered at that moment is called in
 * the order of registering. Dispose unsubscribes both events.
 */
namespace CALNORA.RS.Calravel.Framework.Platform
{
    using System;
    using System.Collections.Generic;
    using PowerNotifications;
    using CALNORA.RS.Calravel.Framework.Utilities;

    /// <summary>
    /// Passes the device's suspend and resume notifications on to every registered IPowerNotify.
    /// Register and Deregister may be called from any thread.
    /// </summary>
    public sealed class PowerHandler : IDisposable
    {
        /// <summary>
        /// Also the lock for every access to itself, so Register, Deregister and the copy taken for
        /// an event never overlap.
        /// </summary>
        private readonly List<IPowerNotify> m_aclsRegistered = new List<IPowerNotify>();

        /// <summary>PowerHandler smart interface.</summary>
        /// <returns>Instance of PowerHandler</returns>
        [System.Diagnostics.DebuggerHidden]
        public static PowerHandler Instance()
        {
            return Singleton<PowerHandler>.Instance();
        }

        /// <summary>Calls OnPowerDown and OnPowerUp of clsNotify from now on.</summary>
        public void Register(IPowerNotify clsNotify)
        {
            lock (m_aclsRegistered)
            {
                // A listener registered twice is held once, so it is called once per event.
                if (!m_aclsRegistered.Contains(clsNotify))
                {
                    m_aclsRegistered.Add(clsNotify);
                }
            }
        }

        /// <summary>Stops calling clsNotify.</summary>
        public void Deregister(IPowerNotify clsNotify)
        {
            lock (m_aclsRegistered)
            {
                // Removing a listener that was never registered does nothing.
                m_aclsRegistered.Remove(clsNotify);
            }
        }

        /// <summary>Disposer.</summary>
        public void Dispose()
        {
            DevicePower.Suspending -= OnSuspending;
            DevicePower.Resumed -= OnResumed;
        }

        private IPowerNotify[] Registered()
        {
            lock (m_aclsRegistered)
            {
                // A copy, so listeners run outside the lock and may register or deregister from
                // inside a callback.
                return m_aclsRegistered.ToArray();
            }
        }

        private void OnSuspending(object clsSender, EventArgs clsEvtArgs)
        {
            Log.Instance().Info("Power down");
            foreach (IPowerNotify clsNotify in Registered())
            {
                clsNotify.OnPowerDown();
            }
        }

        private void OnResumed(object clsSender, EventArgs clsEvtArgs)
        {
            Log.Instance().Info("Power up");
            foreach (IPowerNotify clsNotify in Registered())
            {
                clsNotify.OnPowerUp();
            }
        }

        /// <summary>Constructor.</summary>
        private PowerHandler()
        {
            // The constructor is private, so these subscriptions are made once, when Singleton
            // creates the instance.
            DevicePower.Suspending += OnSuspending;
            DevicePower.Resumed += OnResumed;
        }
    }
}
