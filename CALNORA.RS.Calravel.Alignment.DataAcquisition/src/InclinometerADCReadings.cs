using System;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Stores the ADC reading for each axis of the inclinometer.
    /// Range is -32768 to 32767
    /// </summary>
    public struct InclinometerADCReadings
    {
        /// <summary>
        /// Empty invalid readings object
        /// </summary>
        public static readonly InclinometerADCReadings Empty = new InclinometerADCReadings();

        /// <summary>
        /// Construct an object from properties
        /// </summary>
        public InclinometerADCReadings( InclinometerADCReadings stcCopy )
            :this(stcCopy.X, stcCopy.Y, stcCopy.Z)
        {
        }

        /// <summary>
        /// Construct an object from properties
        /// </summary>
        public InclinometerADCReadings( double fX, double fY, double fZ )
        {
            // Initialise readings to invalid values
            this = new InclinometerADCReadings();
            X = fX;
            Y = fY;
            Z = fZ;
        }

        /// <summary>
        /// Determines whether the readings are valid or not
        /// </summary>
        /// <returns></returns>
        public bool Validate()
        {
            return InRange(X) && InRange(Y) && InRange(Z);
        }

        /// <summary>
        /// Get X axis reading
        /// </summary>
        /// <returns></returns>
        public double X { get { return m_fX; } set { m_fX = value; } }

        /// <summary>
        /// Get Y axis reading
        /// </summary>
        /// <returns></returns>
        public double Y { get { return m_fY; } set { m_fY = value; } }

        /// <summary>
        /// Get Z axis reading
        /// </summary>
        /// <returns></returns>
        public double Z { get { return m_fZ; } set { m_fZ = value; } }

        /// <summary>
        /// Debug formatter
        /// </summary>
        public override string ToString()
        {
            return string.Format("X:{0:+0.000;-0.000} Y:{1:+0.000;-0.000} Z:{2:+0.000;-0.000}", X, Y, Z);
        }

        /// <summary>
        /// Equality
        /// </summary>
        public override bool Equals(object clsCompareTo)
        {
            if (clsCompareTo is InclinometerADCReadings)
            {
                InclinometerADCReadings clsReadings = (InclinometerADCReadings)clsCompareTo;
                if (m_fX == clsReadings.m_fX && m_fY == clsReadings.m_fY && m_fZ == clsReadings.m_fZ)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The standard override
        /// </summary>
        public override int GetHashCode()
        {
            return (int)(m_fX*m_fY);
        }

        /// <summary>
        /// true if fAxisReading is within the range for the chip
        /// </summary>
        private static bool InRange(double fAxisReading)
        {
            return (fAxisReading >= -32768 && fAxisReading < 32768);
        }

        /// <summary>
        /// Comparison operator for = 
        /// </summary>
        public static bool operator ==(InclinometerADCReadings stcLeft, InclinometerADCReadings stcRight)
        {
            return (stcLeft.m_fX == stcRight.m_fX && stcLeft.m_fY == stcRight.m_fY && stcLeft.m_fZ == stcRight.m_fZ);
        }

        /// <summary>
        /// Comparison operator for !=
        /// </summary>
        public static bool operator !=(InclinometerADCReadings stcLeft, InclinometerADCReadings stcRight)
        {
            return !(stcLeft == stcRight);
        }

        private double m_fX;
        private double m_fY;
        private double m_fZ;
    }
}
