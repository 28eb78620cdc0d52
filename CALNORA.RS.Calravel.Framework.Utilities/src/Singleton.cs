using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    /// <summary>
    /// A straight-forward implementation of the Singleton Design Pattern for .NET that supports
    /// the earlier requirements and is thread-safe using double-checked locking.
    /// This implementation of the Singleton pattern should serve all purposes satisfactorily.
    /// </summary>
    public static class Singleton<T> where T : class
    {
        #region Attributes
        private static readonly object m_clsLockObj = new object();

        private static volatile T m_clsInstance;
        #endregion

        #region Operations
        /// <summary>
        /// Returns back the instance
        /// </summary>
        [DebuggerHidden]
        public static T Instance()
        {
            if (m_clsInstance == null)
            {
                lock (m_clsLockObj)
                {
                    if (m_clsInstance == null)
                    {
                            Type clsEnclosingType = typeof(T);

                        // Allocate the instance of the class using the private parameterless constructor.
                        // We need to use reflection here because there is no where clause that can be added to 
                        // constrain the class T to one with a private parameterless constructor.
                        ConstructorInfo clsConstructorInfo = clsEnclosingType.GetConstructor(BindingFlags.NonPublic | BindingFlags.Instance, null, new Type[0], null);
                        if (clsConstructorInfo == null)
                        {
                            throw new NotSupportedException(string.Format(LocalisationManager.Instance().GetCulture(), "No private/static no-args constructor in {0}", clsEnclosingType.Name));
                        }

                        T clsNewInstance = clsConstructorInfo.Invoke(null) as T;
                        if ((clsNewInstance as SingletonManager) == null)
                        {
                            SingletonManager.Instance().Register(clsNewInstance);
                        }

                        m_clsInstance = clsNewInstance;
                    }
                }
            }

            return m_clsInstance;
        }
        #endregion
    }

    /// <summary>
    /// Cleanup class that disposes all the singletons created by the application/library.
    /// </summary>
    public sealed class SingletonManager : IDisposable
    {
        #region Attributes

        private Stack<object> m_aclsSingletons = new Stack<object>();

        private bool m_bIsDisposed = false;

        #endregion

        #region Operations

        /// <summary>
        /// Returns back the singleton manager instance.
        /// </summary>
        /// <returns></returns>
        [DebuggerHidden]
        public static SingletonManager Instance()
        {
            return Singleton<SingletonManager>.Instance();
        }

        /// <summary>
        /// Performs an unmanaged cleanup when the singleton instance is being garbage collected.
        /// </summary>
        ~SingletonManager()
        {
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED);
        }

        /// <summary>
        /// Adds a singleton to a stack so that it can be disposed later.
        /// </summary>
        /// <param name="clsSingleton"></param>
        [DebuggerHidden]
        public void Register(object clsSingleton)
        {
            lock (m_aclsSingletons)
            {
                m_aclsSingletons.Push(clsSingleton);
            }
        }

        #endregion

        #region IDisposable Implementation

        private SingletonManager()
        {
        }

        public void Dispose()
        {
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_ALL);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Support

        private void Dispose(DisposeUtility.DisposeOption eDisposeOption)
        {
            if (m_bIsDisposed == false)
            {
                switch (eDisposeOption)
                {
                    case DisposeUtility.DisposeOption.eDISPOSE_ALL:
                    default:
                        DisposeManaged();
                        DisposeUnmanaged();
                        break;
                    case DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED:
                        DisposeUnmanaged();
                        break;
                }
                m_bIsDisposed = true;
            }
        }

        private void DisposeManaged()
        {
            while (m_aclsSingletons.Count > 0)
            {
                IDisposable clsSingleton = m_aclsSingletons.Pop() as IDisposable;

                if (clsSingleton != null)
                {
                    DisposeUtility.SafeDispose(clsSingleton);
                }
            }
        }

        private void DisposeUnmanaged()
        {
        }

        #endregion
    }
}
