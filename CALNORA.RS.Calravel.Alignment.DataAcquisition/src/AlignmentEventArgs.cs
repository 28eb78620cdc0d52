/*
 * Wraps one acquisition data object of type T for event handlers. The shared Empty instance, one
 * per T, carries null Data, because T must derive from the AcquisitionData class and so default(T)
 * is null.
 */
using System;

using CALNORA.RS.Calravel.Framework.DataAcquisition;


namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    public class AlignmentEventArgs<T> : EventArgs where T : AcquisitionData
    {
        /// <summary>
        /// Returns an empty AlignmentEventArgs object - used for incrementing events
        /// </summary>
        public static readonly AlignmentEventArgs<T> Empty = new AlignmentEventArgs<T>(default(T));

        public AlignmentEventArgs(T clsTData)
        {
            Data = clsTData;
        }

        public T Data
        {
            get;
            private set;
        }
    }
}
