using System;

namespace CALNORA.RS.Calravel.Framework.Maths
{
    /// <summary>
    /// Where a value lies against a range
    /// </summary>
    public enum RangeValidation
    {
        eVALID,
        eOVER,
        eUNDER
    }

    /// <summary>
    /// An inclusive range of values
    /// </summary>
    public struct Range<T> where T : IComparable<T>
    {
        public Range(T tMin, T tMax) : this()
        {
            Min = tMin;
            Max = tMax;
        }

        public T Min { get; set; }

        public T Max { get; set; }

        /// <summary>
        /// Checks a value against the range, both limits included
        /// </summary>
        public RangeValidation InRange(T tValue)
        {
            if (tValue.CompareTo(Min) < 0)
            {
                return RangeValidation.eUNDER;
            }
            if (tValue.CompareTo(Max) > 0)
            {
                return RangeValidation.eOVER;
            }
            return RangeValidation.eVALID;
        }

        public override string ToString()
        {
            return String.Format("[{0}, {1}]", Min, Max);
        }
    }
}
