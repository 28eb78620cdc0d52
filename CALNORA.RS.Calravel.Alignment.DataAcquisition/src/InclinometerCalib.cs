using System;
using System.Collections.Generic;
using System.Linq;
using OpenNETCF;
using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.Maths;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Encapsulates the inclinometer calibration data for a chip
    /// </summary>
    public class InclinometerCalib
    {
        /// <summary>
        /// Chip calibration point positions
        /// </summary>
        public enum Position
        {
            /// <summary>
            /// Head upright
            /// </summary>
            eUP,
            /// <summary>
            /// Head turned right
            /// </summary>
            eRIGHT,
            /// <summary>
            /// Head upside down
            /// </summary>
            eDOWN,
            /// <summary>
            /// Head turned left
            /// </summary>
            eLEFT,
        }

        /// <summary>
        /// Construct data about this chip's calibration
        /// </summary>
        public InclinometerCalib(ChipOrientation eOrientation, HeadType eHead, InclinometerCalibData clsCalibData)
            : this()
        {
            m_clsCalibData = clsCalibData;
            m_eOrientation = eOrientation;
            m_eHead = eHead;
        }

        /// <summary>
        /// Clear the calibration data, but keep orientation and chip id
        /// </summary>
        public void Clear()
        {
            m_clsErrors.Clear();
            m_fCentreX = 0.0;
            m_fCentreY = 0.0;
            m_fRadius = 0.0;
            m_fXRange = 0.0;
            m_fYRange = 0.0;
            m_astcTempOffsets = null;
        }

        /// <summary>
        /// Set a position for the inclinometer's calibration
        /// </summary>
        public void SetPosition(Position ePosition, InclinometerADCReadings stcReadings)
        {
            // Look to update any existing row in the underlying datatable
            InclinometerCalibData.CalibReadingRow clsCalib = null;
            foreach (var clsIter in m_clsCalibData.CalibReading)
            {
                if (!clsIter.IsHeadTypeNull() && clsIter.HeadType == m_eHead.ToString() && !clsIter.IsPositionNull() && clsIter.Orientation == m_eOrientation.ToString() && clsIter.Position == ePosition.ToString())
                {
                    clsCalib = clsIter;
                    break;
                }
            }

            // Not found, add a new record
            if (null == clsCalib)
            {
                clsCalib = m_clsCalibData.CalibReading.NewCalibReadingRow();
                m_clsCalibData.CalibReading.AddCalibReadingRow(clsCalib);
                clsCalib.HeadType = m_eHead.ToString();
                clsCalib.Orientation = m_eOrientation.ToString();
                clsCalib.Position = ePosition.ToString();
            }
            // Copy the new readings into the underlying datatable
            clsCalib.X = stcReadings.X;
            clsCalib.Y = stcReadings.Y;
            clsCalib.Z = stcReadings.Z;
            Log.Instance().Info("{0}: Calib point {1} for {2} - X={3}, Y={4}, Z={5}", GetType(), ePosition, m_eHead, 
                                                                                      stcReadings.X, stcReadings.Y, stcReadings.Z);
        }

        /// <summary>
        /// Has this inclinometer got a valid setting for this position?
        /// </summary>
        public bool HasPosition(Position ePosition)
        {
            return ValidateCalibPoint(GetCalibPoint(ePosition));
        }

        /// <summary>
        /// Is the given reading object valid for calibration?
        /// </summary>
        public static bool ValidateCalibPoint(InclinometerADCReadings stcReadings)
        {
            if (InclinometerADCReadings.Empty == stcReadings)
            {
                Log.Instance().Err("Invalid readings object");
                return false;
            }
            return stcReadings.Validate();
        }

        /// <summary>
        /// Does the chip have all positions it needs for calibration?
        /// </summary>
        public bool HasAllPositions()
        {
            bool bHasAll = false;
            foreach (Position ePosition in Enum2.GetValues(typeof(Position)))
            {
                bHasAll = HasPosition(ePosition);
                if (!bHasAll)
                {
                    break;
                }
            }
            return bHasAll;
        }

        /// <summary>
        /// Layout the TempOffset data structure, this must be called after loading, but before temp adjust calls
        /// </summary>
        public void LayoutTempOffsetData()
        {
            // Look to see if there's already a record
            if (null == m_clsCalibData)
            {
                Log.Instance().Err("{0}: Invalid calibration data set", GetType());
                return;
            }
            var tblTempOffsets = m_clsCalibData.TempOffsets.Rows.Cast<InclinometerCalibData.TempOffsetsRow>();
            var queryTempOffsets = from clsRow in tblTempOffsets
                         where (!clsRow.IsHeadTypeNull() && !clsRow.IsTempNull() && !clsRow.IsXOffsetNull() && !clsRow.IsYOffsetNull() && clsRow.HeadType == m_eHead.ToString())
                         orderby clsRow.Temp
                         select new TempOffset(clsRow.XOffset, clsRow.YOffset, clsRow.Temp);
            m_astcTempOffsets = queryTempOffsets.ToArray();
        }

        /// <summary>
        /// Calculate the circle from the current chip calibration points
        /// </summary>
        public bool CalculateCircle()
        {
            if (HasAllPositions())
            {
                DoCalculateCircle();
                return true;
            }
            Log.Instance().Err("{0}: Can't calc circle for {1} due to missing calib points", GetType(), m_eHead);
            return false;
        }

        /// <summary>
        /// True if this chip has temperature adjustment data recorded over a range of temperatures
        /// </summary>
        public bool HasTempAdjustData
        {
            get 
            {
                HeadPairInclinometerCalib clsMachineCalib = InclinometerCalibMgr.Instance().GetCalibData();
                return (!clsMachineCalib.CalibFileHeader.IsCalibTempNull() && 
                        null != m_astcTempOffsets && 0 != m_astcTempOffsets.Length &&
                        m_astcTempOffsets[0].Temp != m_astcTempOffsets[m_astcTempOffsets.Length - 1].Temp);
            }
        }

        /// <summary>
        /// Adjust the readings for temperature effects
        /// </summary>
        public InclinometerADCReadings AdjustForTemp(InclinometerADCReadings stcRawReadings, double fCurrentTemp)
        {
            InclinometerADCReadings stcAdjustReadings = new InclinometerADCReadings(stcRawReadings);
            if (HasTempAdjustData)
            {
                // Calibration temperature
                HeadPairInclinometerCalib clsMachineCalib = InclinometerCalibMgr.Instance().GetCalibData();
                double fCalibTemp = clsMachineCalib.CalibFileHeader.CalibTemp;

                // Take the first and last pairs - there should only be 2, but who knows?
                int nEndPair = m_astcTempOffsets.Length - 1;
                double fTempRange = m_astcTempOffsets[nEndPair].Temp - m_astcTempOffsets[0].Temp;
                double fChangeInYOffsets = ( (m_astcTempOffsets[nEndPair].YOffset - m_astcTempOffsets[0].YOffset) / fTempRange );
                double fChangeInXOffsets = ( (m_astcTempOffsets[nEndPair].XOffset - m_astcTempOffsets[0].XOffset) / fTempRange );

                // Adjust x & y for temp
                stcAdjustReadings.X += ( (fCalibTemp - fCurrentTemp) * fChangeInXOffsets );
                stcAdjustReadings.Y += ( (fCalibTemp - fCurrentTemp) * fChangeInYOffsets );
            }
            else
            {
                Log.Instance().Warn("{0}: No temperature offset data available for head {1}", GetType(), m_eHead);
            }
            return stcAdjustReadings;
        }

        /// <summary>
        /// Get the angle calculated from the readings, using the chip's previously calculated centre and radius
        /// </summary>
        /// <returns>The calibrated angle</returns>
        public double GetCalibratedAngle(InclinometerADCReadings stcReadings)
        {
            // Normalise the raw x y readings
            InclinometerADCReadings stcNorm = Normalise(stcReadings);

            // Calc the angle from the calib table
            double fAngle = GetInitialAngle(stcNorm);
            Log.Instance().Info( "Calibrated Reading [{0}] gives angle {1:0.0}° Head:{2} Chip:{3}", stcReadings, fAngle, 
                                m_eHead, m_eOrientation);

            return fAngle;
        }

        /// <summary>
        /// Debug formatter
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0} {1}", m_eHead, m_eOrientation);
        }

        /// <summary>
        /// Hide default constructor
        /// </summary>
        private InclinometerCalib()
        {
        }

        /// <summary>
        /// Calculate the circle from the current chip calibration points
        /// </summary>
        private void DoCalculateCircle()
        {
            // Get the max & min of X & Y so we can normalise into a unit box for calculations
            GetXYRange();

            // Normalise the calib points
            Dictionary<Position, InclinometerADCReadings> clsNormIncCalib = new Dictionary<Position, InclinometerADCReadings>();
            Log.Instance().Info("DoCalculateCircle({0},{1})", m_eHead, m_eOrientation);
            foreach (Position ePosition in Enum2.GetValues(typeof(Position)))
            {
                InclinometerADCReadings stcReadings = GetCalibPoint(ePosition);
                if (InclinometerADCReadings.Empty != stcReadings)
                {
                    InclinometerADCReadings stcNorm = Normalise(stcReadings);
                    Log.Instance().Info("{0} {1}", ePosition.ToString().PadRight(8), stcNorm);
                    clsNormIncCalib.Add(ePosition, stcNorm);
                }
            }

            // Read the normalised calib points
            InclinometerADCReadings stcDown = clsNormIncCalib[Position.eDOWN];
            double fXDown = stcDown.X;
            double fYDown = stcDown.Y;

            InclinometerADCReadings stcLeft = clsNormIncCalib[Position.eLEFT];
            double fXLeft = stcLeft.X;
            double fYLeft = stcLeft.Y;

            InclinometerADCReadings stcUp = clsNormIncCalib[Position.eUP];
            double fXUp = stcUp.X;
            double fYUp = stcUp.Y;

            InclinometerADCReadings stcRight = clsNormIncCalib[Position.eRIGHT];
            double fXRight = stcRight.X;
            double fYRight = stcRight.Y;

            // Make the B vector
            MatrixF clsB = new MatrixF(4, 1);
            clsB[0, 0] = fXDown * fXDown + fYDown * fYDown;
            clsB[1, 0] = fXLeft * fXLeft + fYLeft * fYLeft;
            clsB[2, 0] = fXUp * fXUp + fYUp * fYUp;
            clsB[3, 0] = fXRight * fXRight + fYRight * fYRight;
                                          
            // Make the A matrix
            MatrixF clsA = new MatrixF(4, 3);
            clsA[0, 0] = fXDown; clsA[0, 1] = fYDown; clsA[0, 2] = 1;
            clsA[1, 0] = fXLeft; clsA[1, 1] = fYLeft; clsA[1, 2] = 1;
            clsA[2, 0] = fXUp; clsA[2, 1] = fYUp; clsA[2, 2] = 1;
            clsA[3, 0] = fXRight; clsA[3, 1] = fYRight; clsA[3, 2] = 1;

            // Solve the equation
            MatrixF clsX = ((clsA.Transpose() * clsA).Inverse() * clsA.Transpose()) * clsB;

            // Calculate the radius & centre of the circle
            m_fCentreX = clsX[0, 0] / 2;
            m_fCentreY = clsX[1, 0] / 2;
            m_fRadius = Math.Sqrt(m_fCentreX * m_fCentreX + m_fCentreY * m_fCentreY + clsX[2, 0]);
            Log.Instance().Info("{0}({1}) Centre X={2}, Centre Y={3}, Radius={4}", m_eHead, m_eOrientation, 
                                                                                m_fCentreX, m_fCentreY, m_fRadius);

            // For each calib point store the error for 0% calibration
            foreach (KeyValuePair<Position, InclinometerADCReadings> clsIter in clsNormIncCalib)
            {
                double fAngle = GetInitialAngle(clsIter.Value);
                m_clsErrors[clsIter.Key] = CalculateErr(clsIter.Key, fAngle);
                Log.Instance().Info("{0}: Error for {1} at position {2} is {3}", GetType(), m_eHead, clsIter.Key, m_clsErrors[clsIter.Key]);
            }
        }

        /// <summary>
        /// Get the angle from the X Y readings as if they're from a circular pickup
        /// Note: this requires the X,Y readings to be normalised
        /// </summary>
        /// <returns>The angle found, in the range (-180, 180]</returns>
        private double GetInitialAngle(InclinometerADCReadings stcNormalised)
        {
            // Get readings relative to the centre
            double fCenterX = stcNormalised.X - m_fCentreX;
            double fCenterY = stcNormalised.Y - m_fCentreY;

            // Calc angle acting on circle, Atan2() here returns with the upright direction as the zero
            double fAngle = Math.Atan2(fCenterY, fCenterX);
            fAngle *= RADS_TO_DEGS;
            Log.Instance().Info("Math.Atan2(Y:={0:0.000}, X:={1:0.000}) = {2}°", fCenterY, fCenterX, fAngle);
            double fNewAngle = fAngle;
            switch( m_eOrientation )
            {
                case ChipOrientation.eOFFSET45:
                    // 45 degree mounting: 360-angle+45 '360-angle' to convert sawtooth action of sine waves into continuous line
                    fNewAngle = 360 - fAngle;
                    fNewAngle += 45;
                    break;
                default:
                    // Inline mounting, take 90 degrees off Atan2() return value 
                    fNewAngle -= 90;
                    break;
            }

            // Then normalise180, because Atan2() can return -179 which is actually quite close to 91
            fAngle = AngleUtil.Normalise180(fNewAngle);

            // That's our initial angle guess
            return fAngle;
        }

        /// <summary>
        /// Get the error for a given angle at a given calib position
        /// </summary>
        /// <param name="ePos">The position for this reading in the calib</param>
        /// <param name="fAngle">What the angle reads as for this position, before adjustments</param>
        private static double CalculateErr(Position ePos, double fAngle)
        {
            double fErr;
            switch (ePos)
            {
                case Position.eUP:
                    // eUP should read +0°
                    fErr = fAngle;
                    break;

                case Position.eDOWN:
                    if (fAngle > 0.0)
                    {
                        // eDOWN should read +180°
                        fErr = fAngle - 180.0;
                    }
                    else
                    {
                        // eDOWN should read -180°
                        fErr = fAngle + 180.0;
                    }
                    break;

                case Position.eLEFT:
                    // eLEFT should read -90°
                    fErr = fAngle + 90.0;
                    break;

                case Position.eRIGHT:
                    // eRIGHT should read +90°
                    fErr = fAngle - 90.0;
                    break;

                default:
                    Log.Instance().Err("Invalid inclinometer calib position {0}", ePos);
                    fErr = fAngle;
                    break;
            }
            return fErr;
        }

        /// <summary>
        /// Get one calibration point from the calibration data
        /// </summary>
        private InclinometerADCReadings GetCalibPoint(Position ePosition)
        {
            InclinometerADCReadings stcReadings = InclinometerADCReadings.Empty;
            foreach (var clsIter in m_clsCalibData.CalibReading)
            {
                if (!clsIter.IsHeadTypeNull() && clsIter.HeadType == m_eHead.ToString() && !clsIter.IsPositionNull() && 
                     clsIter.Orientation == m_eOrientation.ToString() && clsIter.Position == ePosition.ToString() && 
                    !clsIter.IsXNull() && !clsIter.IsYNull() && !clsIter.IsZNull())
                {
                    stcReadings = new InclinometerADCReadings( clsIter.X, clsIter.Y, clsIter.Z );
                    break;
                }
            }
            return stcReadings;
        }

        /// <summary>
        /// Get the error for the given calibration position
        /// </summary>
        private double GetErr(Position ePos)
        {
            double fErr = 0.0;
            m_clsErrors.TryGetValue(ePos, out fErr);
            return fErr;
        }

        /// <summary>
        /// Get the X & Y range from the calibration points
        /// </summary>
        private void GetXYRange()
        {
            double fMinX = 0.0;
            double fMaxX = 0.0;
            double fMinY = 0.0;
            double fMaxY = 0.0;
            bool bFirst = true;
            foreach (Position ePosition in Enum2.GetValues(typeof(Position)))
            {
                InclinometerADCReadings stcReadings = GetCalibPoint(ePosition);
                if (InclinometerADCReadings.Empty != stcReadings)
                {
                    if (bFirst)
                    {
                        bFirst = false;
                        fMinX = fMaxX = stcReadings.X;
                        fMinY = fMaxY = stcReadings.Y;
                        continue;
                    }

                    if (stcReadings.X < fMinX) fMinX = stcReadings.X;
                    if (stcReadings.X > fMaxX) fMaxX = stcReadings.X;
                    if (stcReadings.Y < fMinY) fMinY = stcReadings.Y;
                    if (stcReadings.Y > fMaxY) fMaxY = stcReadings.Y;
                }
            }
            m_fXRange = fMaxX - fMinX;
            m_fYRange = fMaxY - fMinY;
            Log.Instance().Info("{0}: {1} X-range={2}, Y-range={3}", GetType(), m_eHead, m_fXRange, m_fYRange);
        }

        /// <summary>
        /// Normalise the readings into a unit
        /// </summary>
        private InclinometerADCReadings Normalise(InclinometerADCReadings stcReadings)
        {
            InclinometerADCReadings stcNormalised = new InclinometerADCReadings();
            stcNormalised.X = stcReadings.X / m_fXRange;
            stcNormalised.Y = stcReadings.Y / m_fYRange;
            return stcNormalised;
        }

        /// <summary>
        /// Represents temperature adjustment for a given temperature
        /// </summary>
        private struct TempOffset
        {
            /// <summary>
            /// Construct from parms
            /// </summary>
            public TempOffset(double fXOffset, double fYOffset, double fTemp)
            {
                m_fXOffset = fXOffset;
                m_fYOffset = fYOffset;
                m_fTemp = fTemp;
            }

            /// <summary>
            /// Debug format output
            /// </summary>
            public override string ToString()
            {
                return string.Format("Temp: {0:+000.000;-000.000}, XOffset: {1:+000.000;-000.000}, YOffset: {2:+000.000;-000.000}",
                                    Temp, XOffset, YOffset
                                    );
            }

            /// <summary>
            /// X axis offset
            /// </summary>
            public double XOffset { get { return m_fXOffset; } set { m_fXOffset = value; } }
            
            /// <summary>
            /// Y axis offset
            /// </summary>
            public double YOffset { get { return m_fYOffset; } set { m_fYOffset = value; } }

            /// <summary>
            /// Temperature
            /// </summary>
            public double Temp { get { return m_fTemp; } set { m_fTemp = value; } }

            private double m_fXOffset;
            private double m_fYOffset;
            private double m_fTemp;
        }

        private const double RADS_TO_DEGS = 180.0 / Math.PI;

        private InclinometerCalib.TempOffset[] m_astcTempOffsets;
        private InclinometerCalibData m_clsCalibData;
        private HeadType m_eHead = HeadType.eHEAD_UNKNOWN;
        private ChipOrientation m_eOrientation;
        private double m_fCentreX;
        private double m_fCentreY;
        private Dictionary<Position, double> m_clsErrors = new Dictionary<Position, double>();
        private double m_fRadius;
        private double m_fXRange;
        private double m_fYRange;
    }
}
