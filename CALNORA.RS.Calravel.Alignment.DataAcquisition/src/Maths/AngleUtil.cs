using System;

namespace CALNORA.RS.Calravel.Framework.Maths
{
    /// <summary>
    /// Angle normalisation, averaging, comparison and fitting
    /// </summary>
    public static class AngleUtil
    {
        /// <summary>
        /// Normalises an angle in degrees into [0, 360)
        /// </summary>
        public static double Normalise360(double fDegrees)
        {
            return fDegrees - 360.0 * Math.Floor(fDegrees / 360.0);
        }

        /// <summary>
        /// Normalises an angle in degrees into (-180, 180]
        /// </summary>
        public static double Normalise180(double fDegrees)
        {
            return Normalise(fDegrees, 180.0);
        }

        /// <summary>
        /// Normalises an angle into (-fHalfTurn, fHalfTurn], e.g. fHalfTurn = Math.PI for radians
        /// </summary>
        public static double Normalise(double fAngle, double fHalfTurn)
        {
            return fAngle - 2.0 * fHalfTurn * Math.Ceiling((fAngle - fHalfTurn) / (2.0 * fHalfTurn));
        }

        /// <summary>
        /// Average of two angles in radians, taken on the circle so that it does not break at the wrap-around
        /// </summary>
        public static double AverageAngleR(double fAngle1, double fAngle2)
        {
            return Math.Atan2(Math.Sin(fAngle1) + Math.Sin(fAngle2), Math.Cos(fAngle1) + Math.Cos(fAngle2));
        }

        /// <summary>
        /// True if two angles differ by no more than fDelta, going round the shorter way
        /// </summary>
        public static bool IsAngleEqual(double fAngle1, double fAngle2, double fDelta, double fHalfTurn)
        {
            return Math.Abs(Normalise(fAngle1 - fAngle2, fHalfTurn)) <= fDelta;
        }

        /// <summary>
        /// Least squares fit of y = a.x^2 + b.x + c through the given points
        /// </summary>
        public static void SolveQuadratic(double[] afX, double[] afY, out double rfA, out double rfB, out double rfC)
        {
            MatrixF clsA = new MatrixF(afX.Length, 3);
            MatrixF clsY = new MatrixF(afX.Length, 1);
            for (int nRow = 0; nRow < afX.Length; nRow++)
            {
                clsA[nRow, 0] = afX[nRow] * afX[nRow];
                clsA[nRow, 1] = afX[nRow];
                clsA[nRow, 2] = 1;
                clsY[nRow, 0] = afY[nRow];
            }
            MatrixF clsCoeffs = ((clsA.Transpose() * clsA).Inverse() * clsA.Transpose()) * clsY;
            rfA = clsCoeffs[0, 0];
            rfB = clsCoeffs[1, 0];
            rfC = clsCoeffs[2, 0];
        }
    }
}
