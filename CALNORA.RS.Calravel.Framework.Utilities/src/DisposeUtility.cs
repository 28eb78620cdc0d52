using System;
using System.Collections.Generic;
using System.Linq;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    public static class DisposeUtility
    {
        public enum DisposeOption
        {
            eDISPOSE_ALL,
            eDISPOSE_UNMANAGED
        }

        public static void SafeDispose(this IDisposable clsDisposable)
        {
            if (null != clsDisposable)
            {
                clsDisposable.Dispose();
            }
        }

        public static void SafeDispose<T>(this IEnumerable<T> aclsDisposables)
            where T : IDisposable
        {
            if (null != aclsDisposables)
            {
                foreach (T clsDisposable in aclsDisposables)
                {
                    SafeDispose(clsDisposable);
                }
            }
        }

        /// <summary>
        /// Add a new disposable instance to this map, and dispose of the
        /// existing instance if being tracked by the map and the old object
        /// is no longer held by the map.
        /// </summary>
        public static void ReplaceAndDispose<TKey, TData>(
            Dictionary<TKey, TData> mapInstance,
            TKey keyVal,
            TData clsNew)
            where TData : class, IDisposable
        {
            TData clsCurrent;
            mapInstance.TryGetValue(keyVal, out clsCurrent);

            mapInstance[keyVal] = clsNew;
            if (null != clsCurrent)
            {
                if (false == mapInstance.Values.Any(clsInUse => object.ReferenceEquals(clsInUse, clsCurrent)))
                {
                    SafeDispose(clsCurrent);
                }
            }
        }
    }
}
