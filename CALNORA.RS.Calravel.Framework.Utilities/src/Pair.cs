using System;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    // ================================================================
    /// <summary>
    /// Pair of objects.
    /// </summary>
    public class Pair<T1, T2> : IEquatable<Pair<T1, T2>>
    {
        // ===========================================================
        /// <summary>
        /// Pair of objects.
        /// </summary>
        public Pair()
        {
            First = default(T1);
            Second = default(T2);

        }// Pair
        // ===========================================================
        /// <summary>
        /// Pair of objects.
        /// </summary>
        public Pair(T1 tFirst, T2 tSecond)
        {
            First = tFirst;
            Second = tSecond;

        }// Pair
        // ===========================================================
        /// <summary>
        /// Indicates whether this instance and a specified object are equal.
        /// </summary>
        /// <param name="clsRHS">The <see cref="System.Object"/> to compare with this instance.</param>
        /// <returns>
        /// true if <paramref name="clsRHS"/> is a <see cref="Pair"/> object that is equal to this instance; otherwise, false.
        /// </returns>
        public override bool Equals(object clsRHS)
        {
            return Equals(clsRHS as Pair<T1, T2>);

        }// Equals
        // ===========================================================
        /// <summary>
        /// Indicates whether the current object is equal to another object of the same type.
        /// </summary>
        /// <param name="clsRHS">An object to compare with this object.</param>
        /// <returns>
        /// true if the current object is equal to the other parameter; otherwise, false.
        /// </returns>
        public bool Equals(Pair<T1, T2> clsRHS)
        {
            bool bEquals;

            if (null == clsRHS)
            {
                bEquals = false;
            }
            else if (object.ReferenceEquals(clsRHS, this))
            {
                bEquals = true;
            }
            else
            {
                bEquals = object.Equals(First, clsRHS.First) &&
                    object.Equals(Second, clsRHS.Second);
            }

            return bEquals;

        }// Equals
        // ===========================================================
        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>
        /// A hash code for the current <see cref="Pair"/> object.
        /// </returns>
        public override int GetHashCode()
        {
            int nRet = 0;

            if (null != First)
            {
                nRet += First.GetHashCode();
            }

            if (null != Second)
            {
                nRet += Second.GetHashCode();
            }

            return nRet;

        }// GetHashCode
        // ===========================================================
        /// <summary>
        /// Gets or sets the first.
        /// </summary>
        /// <value>The first.</value>
        public T1 First { get; set; }
        // ===========================================================
        /// <summary>
        /// Gets or sets the second.
        /// </summary>
        /// <value>The second.</value>
        public T2 Second { get; set; }

    }// Pair
    // ================================================================
}
