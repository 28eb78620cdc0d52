/*
 * Turns paired static and moveable head readings into shaft misalignment, live shim corrections
 * and power-loss figures, and smooths angle readings to shift centroids for one head variant.
 * Measurement carries two HeadData records in which NaN marks a missing reading. CalcMisalignment
 * fits a least-squares model across every pair of readings to fill a Misalignment.
 * HorizontalCorrections calls CalcMisalignment once in Initialise and fixes centroid targets from
 * the second reading; each Update then recomputes one plane's misalignment and the front and back
 * foot values. The singleton's CompensateBacklash keeps running averages in instance fields
 * between calls, so readings must arrive in order, and ResetBacklashCompensation clears that
 * history.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using CALNORA.RS.Calravel.Framework.Maths;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Singleton that hosts the static misalignment maths and the stateful backlash smoothing; the
    /// nested types hold readings and results and have public constructors of their own.
    /// </summary>
    public class AlignmentPostProcessor
    {
        // Class to store Misalignment info
        public class Misalignment
        {
            // private storage for members
            private bool m_bAngHorIsValid;
            private bool m_bAngVerIsValid;
            private bool m_bParHorIsValid;
            private bool m_bParVerIsValid;
            /// <summary>
            /// Each value means something only while its flag is set; SwitchMisalignmentDirection
            /// writes these fields directly, bypassing the setters, so it leaves the flags as they
            /// were.
            /// </summary>
            private double m_fAngHor;
            private double m_fAngVer;
            private double m_fParHor;
            private double m_fParVer;

            //--------------------------------------------------
            // Constructors
            //--------------------------------------------------

            /// <summary>
            /// Class constructor
            /// </summary>
            public Misalignment()
            {
                // Starts with every value zero and every flag false, so IsValid stays false until
                // all four properties have been assigned.
                Clear();
            }

            public Misalignment(double fAngularHorizontal, double fParallelHorizontal, double fAngularVerical, double fParallelVertical)
                :
                this()
            {
                // Assigning through the properties rather than the fields sets all four flags, so
                // an instance built here is always valid.
                AngularHorizontal = fAngularHorizontal;
                ParallelHorizontal = fParallelHorizontal;
                AngularVertical = fAngularVerical;
                ParallelVertical = fParallelVertical;
            }

            /// <summary>
            /// Clears all values and invalidates them
            /// </summary>
            public void Clear()
            {
                // CalcMisalignment calls this on failure, so a failed fit comes back with IsValid
                // false rather than with partial values.
                m_bAngHorIsValid = false;
                m_bAngVerIsValid = false;
                m_bParHorIsValid = false;
                m_bParVerIsValid = false;
                m_fAngHor = 0;
                m_fAngVer = 0;
                m_fParHor = 0;
                m_fParVer = 0;
            }

            //--------------------------------------------------
            // Methods
            //--------------------------------------------------

            /// <summary>
            /// Returns true if all the required values to generate an' alignment are available
            /// </summary>
            /// <returns></returns>
            public bool IsValid { get { return m_bAngHorIsValid && m_bAngVerIsValid && m_bParHorIsValid && m_bParVerIsValid; } }

            /// <summary>
            /// Property to store the angular horizontal
            /// </summary>
            public double AngularHorizontal
            {
                get { return m_fAngHor; }
                // Any assignment, including 0 or NaN, marks the value as present; only Clear
                // removes the mark.
                set { m_bAngHorIsValid = true; m_fAngHor = value; }
            }

            /// <summary>
            /// Property to store the angular vertical
            /// </summary>
            public double AngularVertical
            {
                get { return m_fAngVer; }
                set { m_bAngVerIsValid = true; m_fAngVer = value; }
            }

            /// <summary>
            /// Property to stoer the parrallel horizontal
            /// </summary>
            public double ParallelHorizontal
            {
                get { return m_fParHor; }
                set { m_bParHorIsValid = true; m_fParHor = value; }
            }

            /// <summary>
            /// Property to stoer the parrallel vertical
            /// </summary>
            public double ParallelVertical
            {
                get { return m_fParVer; }
                set { m_bParVerIsValid = true; m_fParVer = value; }
            }

            /// <summary>
            /// Function to change the misalignment value for a reverse alignment
            /// </summary>
            /// <param name="fADistance">Separation</param>
            /// <param name="fDDistance">Distance from static to moveable</param>
            /// <returns></returns>
            public double SwitchMisalignmentDirection(double fADistance, double fDDistance)
            {
                // Flips the sign of the vertical parallel and horizontal angular values and keeps
                // the other two. The returned difference is computed from the two arguments only;
                // for example, 500 and 120 give 380.
                double fStaticToCouplingLen = fADistance - fDDistance;
                m_fParVer = ParallelVertical * -1;
                m_fParHor = ParallelHorizontal;
                m_fAngVer = AngularVertical;
                m_fAngHor = -AngularHorizontal;
                return fStaticToCouplingLen;
            }

            /// <summary>
            /// Returns a nice string
            /// </summary>
            /// <returns></returns>
            public override string ToString()
            {
                // Each placeholder has three sections, for positive, negative and zero values. So
                // 1.5 prints as +1.500, -0.25 as -0.250, and 0 as a space followed by 0.000, which
                // keeps the columns aligned.
                return String.Format("Av: {0:+0.000;-0.000; 0.000} Ah: {1:+0.000;-0.000; 0.000}\r\n" +
                    "Pv: {2:+0.000;-0.000; 0.000} Ph: {3:+0.000;-0.000; 0.000}", AngularVertical, AngularHorizontal, ParallelVertical, ParallelHorizontal);
            }
        }

        /// <summary>
        /// Nested class holding a pair of head readings (static and moveable)
        /// </summary>
        public class Measurement
        {
            /// <summary>
            /// Readings from a single head
            /// </summary>
            public class HeadData
            {
                /// <summary>
                /// A new head starts with every reading set to NaN, which the Is...Valid properties
                /// read as missing.
                /// </summary>
                public HeadData()
                {
                    Clear();
                }

                /// <summary>
                /// Copies the four values one by one; a null argument throws NullReferenceException
                /// on the first read.
                /// </summary>
                public HeadData(HeadData clsData)
                {
                    Centroid = clsData.Centroid;
                    Angle = clsData.Angle;
                    InternalTemp = clsData.InternalTemp;
                    ExternalTemp = clsData.ExternalTemp;
                }

                /// <summary>
                /// All four readings are held in the units manager's base units; ToString converts
                /// them for display.
                /// </summary>
                public double Centroid { get; set; }
                public double Angle { get; set; }
                public double InternalTemp { get; set; }
                public double ExternalTemp { get; set; }

                public void Clear()
                {
                    ClearCentroid();
                    ClearAngle();
                    ClearTemperatures();
                }

                public void ClearCentroid()
                {
                    Centroid = double.NaN;
                }

                public void ClearAngle()
                {
                    Angle = double.NaN;
                }

                public void ClearTemperatures()
                {
                    InternalTemp = double.NaN;
                    ExternalTemp = double.NaN;
                }

                /// <summary>
                /// Validity is the NaN test alone, so any finite or infinite value counts as
                /// present.
                /// </summary>
                public bool IsCentroidValid { get { return !double.IsNaN(Centroid); } }
                public bool IsAngleValid { get { return !double.IsNaN(Angle); } }
                public bool IsTemperaturesValid { get { return !double.IsNaN(InternalTemp) && !double.IsNaN(ExternalTemp); } }
                /// <summary>
                /// Needs the centroid, the angle and both temperatures; Measurement.IsValid needs
                /// this from both heads.
                /// </summary>
                public bool IsValid { get { return IsCentroidValid && IsAngleValid && IsTemperaturesValid; } }

                /// <summary>
                /// Appends only the valid parts, so a fully cleared head gives an empty string and
                /// a head with only an angle gives just the angle text.
                /// </summary>
                public override string ToString()
                {
                    StringBuilder clsBuilder = new StringBuilder();
                    UnitsManager clsUnits = UnitsManager.Instance();
                    if (IsCentroidValid)
                    {
                        clsBuilder.Append(String.Format("centroid:{0:0.000} ", clsUnits.FromBase(Centroid, UnitsManager.Unit.eMM)));
                    }
                    if (IsAngleValid)
                    {
                        clsBuilder.Append(String.Format("angle:{0:0.000}° ", clsUnits.FromBase(Angle, UnitsManager.Unit.eDEGREES)));
                    }
                    if (IsTemperaturesValid)
                    {
                        clsBuilder.Append(String.Format("internal_temp:{0:0.000}°C external_temp:{1:0.000}°C",
                            clsUnits.FromBase(InternalTemp, UnitsManager.Unit.eDEGREES_C),
                            clsUnits.FromBase(ExternalTemp, UnitsManager.Unit.eDEGREES_C)));
                    }
                    return clsBuilder.ToString();
                }
            }

            /// <summary>
            /// Both heads start fully cleared, so every Are...Available property is false.
            /// </summary>
            public Measurement()
            {
                DataS = new HeadData();
                DataM = new HeadData();
            }

            /// <summary>
            /// Builds new HeadData copies, so changing the copy's centroids, as
            /// CompensateForSensorOffset does, leaves the original measurement untouched.
            /// </summary>
            public Measurement(Measurement clsMeas)
            {
                DataS = new HeadData(clsMeas.DataS);
                DataM = new HeadData(clsMeas.DataM);
            }

            /// <summary>
            /// Sets only angles and centroids. Temperatures stay NaN, so IsValid is false while
            /// AreAnglesAvailable and AreCentroidsAvailable are true.
            /// </summary>
            public Measurement(double fAngleS, double fAngleM, double fCentroidS, double fCentroidM)
                :
                this()
            {
                DataS.Angle = fAngleS;
                DataM.Angle = fAngleM;
                DataS.Centroid = fCentroidS;
                DataM.Centroid = fCentroidM;
            }

            /// <summary>
            /// Average of the static and moveable angles, NaN if either is missing
            /// </summary>
            public double AverageAngle
            {
                get
                {
                    // NaN from either head short-circuits to NaN, and the sine and cosine terms
                    // built from it in CalcMisalignment become NaN too.
                    if (DataS.IsAngleValid && DataM.IsAngleValid)
                    {
                        // Both angles go to radians before averaging and the result goes back to
                        // base units; AngleUtil.AverageAngleR receives the moveable angle first.
                        double fAngleS = UnitsManager.Instance().FromBase(DataS.Angle, UnitsManager.Unit.eRADIAN);
                        double fAngleM = UnitsManager.Instance().FromBase(DataM.Angle, UnitsManager.Unit.eRADIAN);
                        return UnitsManager.Instance().ToBase(AngleUtil.AverageAngleR(fAngleM, fAngleS), UnitsManager.Unit.eRADIAN);
                    }
                    return double.NaN;
                }
            }

            public void Clear()
            {
                DataS.Clear();
                DataM.Clear();
            }

            /// <summary>
            /// IsValid requires every reading on both heads. The three narrower checks let callers
            /// proceed with partial data, as HorizontalCorrections.Update does with centroids only.
            /// </summary>
            public bool IsValid { get { return DataS.IsValid && DataM.IsValid; } }
            public bool AreCentroidsAvailable { get { return DataS.IsCentroidValid && DataM.IsCentroidValid; } }
            public bool AreAnglesAvailable { get { return DataS.IsAngleValid && DataM.IsAngleValid; } }
            public bool AreTemperaturesAvailable { get { return DataS.IsTemperaturesValid && DataM.IsTemperaturesValid; } }

            /// <summary>
            /// DataS is the static head and DataM the moveable head; only the constructors assign
            /// them, so Clear resets values in place.
            /// </summary>
            public HeadData DataS { get; private set; }
            public HeadData DataM { get; private set; }

            /// <summary>
            /// Two lines, prefixed S and M, each built by HeadData.ToString.
            /// </summary>
            public override string ToString()
            {
                StringBuilder clsBuilder = new StringBuilder();
                clsBuilder.AppendLine("S - " + DataS.ToString());
                clsBuilder.AppendLine("M - " + DataM.ToString());
                return clsBuilder.ToString();
            }
        }

        /// <summary>
        /// Nested inner class representing a shafts misalignment and shims calculated, for use by mount.
        /// </summary>
        public class HorizontalCorrections
        {
            /// <summary>
            /// Chosen in Update from the moveable head's angle; it decides which pair of
            /// misalignment values and targets every later step reads and writes.
            /// </summary>
            public enum CorrectionPlane
            {
                eVERTICAL,
                eLATERAL
            }

            /// <summary>
            /// Distances passed to Initialise. m_fA and m_fD go to CalcMisalignment as the
            /// static-to-moveable and coupling-to-moveable distances, and Update adds m_fB and m_fC
            /// to reach the front and back feet.
            /// </summary>
            private double m_fA;
            private double m_fD;
            private double m_fB;
            private double m_fC;
            /// <summary>
            /// Targets stay 0 until SetTargets is called; GetTargets hands Update the angular and
            /// parallel pair for the current plane.
            /// </summary>
            private double m_fTargetAV;
            private double m_fTargetPV;
            private double m_fTargetAH;
            private double m_fTargetPH;
            /// <summary>
            /// Centroid readings that mean zero drop for each head, fixed once by Initialise from
            /// the second initial measurement.
            /// </summary>
            private double m_fTargetS;
            private double m_fTargetM;
            /// <summary>
            /// Last shim results; they keep their previous values when an Update has no centroids.
            /// </summary>
            private double m_fFF;
            private double m_fBF;
            private CorrectionPlane m_eCorrectionPlane;

            public void Initialise(IList<Measurement> aclsInitialMeas, double fA, double fD, double fB, double fC)
            {
                // With fewer than three readings the method only logs, and distances, targets and
                // misalignment from any earlier call stay in place. The readings at index 1 and 2
                // are used directly, so three is also the minimum that keeps that indexing in
                // range.
                if (aclsInitialMeas.Count < k_nMinNumDataPoints)
                {
                    Log.Instance().Err("Cannot init corrections, invalid number of meas points: {0}", aclsInitialMeas.Count);
                    return;
                }

                m_fA = fA;
                m_fD = fD;
                m_fB = fB;
                m_fC = fC;

                // The fit uses every initial reading. If it fails, the returned Misalignment is
                // cleared to zeros, and for finite angles the initial drops below then come out as
                // zero.
                m_clsMisalignment = AlignmentPostProcessor.CalcMisalignment(aclsInitialMeas, m_fA, m_fD);


                // we determine intial targets by figuring out how much droop there would be if we just 
                // adjusted vertically. This prevents the necessity of setting up the jack levels
                // and making the manual jacking adjustment simpler.
                m_fTargetS = aclsInitialMeas[1].DataS.Centroid - GetInitialDropS(aclsInitialMeas[1]);
                // Each target is the second reading's centroid minus the drop the fitted
                // misalignment predicts at that head's angle; for example, a centroid of 1.20 with
                // a predicted drop of 0.35 gives a target of 0.85. The third reading then goes
                // through Update, so the plane, the misalignment and the shims are current on
                // return.
                m_fTargetM = aclsInitialMeas[1].DataM.Centroid - GetInitialDropM(aclsInitialMeas[1]);

                // now we can work out the correct shim values for the current measurement
                Update(aclsInitialMeas[2]);
            }

            /// <summary>
            /// Only stores the four targets; nothing is recomputed until the next Update, which
            /// reads the pair for the current plane.
            /// </summary>
            public void SetTargets(double fTargetAV, double fTargetPV, double fTargetAH, double fTargetPH)
            {
                m_fTargetAV = fTargetAV;
                m_fTargetPV = fTargetPV;
                m_fTargetAH = fTargetAH;
                m_fTargetPH = fTargetPH;
            }

            /// <summary>
            /// The plane is set first because the correction factor, the misalignment pair written
            /// and the targets read all depend on it.
            /// </summary>
            public void Update(Measurement clsMeasurement)
            {
                // Update the current correction plane before doing any other calcs.
                // a normalised angle close to 180 or 0 are considered vertical, others are lateral
                double fMoveableAngleNormalised = AngleUtil.Normalise(clsMeasurement.DataM.Angle, Math.PI);
                // Three bands give vertical: above the 315° mark and at most the 45° mark, above
                // the 135° mark up to π, and below the 225° mark; every other angle gives lateral.
                // The marks go through the same Normalise call as the angle, so both sides are
                // compared in one range.
                if ((fMoveableAngleNormalised > k_f315Degrees && fMoveableAngleNormalised <= k_f045Degrees) ||
                    (fMoveableAngleNormalised > k_f135Degrees && fMoveableAngleNormalised <= Math.PI) ||
                    fMoveableAngleNormalised < k_f225Degrees)
                {
                    CurrentCorrectionPlane = CorrectionPlane.eVERTICAL;
                }
                else
                {
                    CurrentCorrectionPlane = CorrectionPlane.eLATERAL;
                }

                // Without both centroids only the plane changes; misalignment and shim values keep
                // their last results.
                if (clsMeasurement.AreCentroidsAvailable)
                {
                    // Calc current drop
                    double fStaticDrop = -(clsMeasurement.DataS.Centroid - m_fTargetS);
                    // The static drop is taken with the opposite sign to the moveable one. For
                    // example, static 0.50 against a target of 0.40 gives -0.10, and moveable 0.70
                    // against 0.40 gives +0.30.
                    double fMoveableDrop = (clsMeasurement.DataM.Centroid - m_fTargetM);

                    // Scales the raw drops by 1/cos or 1/sin of the heads' average angle. When the
                    // factor is 0, both corrected drops and so the misalignment written below
                    // become zero.
                    double fAngleCorrFactor = GetAngleCorrFactor(clsMeasurement);

                    double fStaticDropCorrected = fStaticDrop * fAngleCorrFactor;
                    double fMoveableDropCorrected = fMoveableDrop * fAngleCorrFactor;

                    // Slope and intercept of the line through the two corrected drops. For
                    // example, static 0.1, moveable 0.3, m_fA 200 and m_fD 50 give a slope of
                    // 0.001 and an offset of 0.3 - 0.05 = 0.25.
                    double fA = (fMoveableDropCorrected - fStaticDropCorrected) / m_fA;
                    double fD = fMoveableDropCorrected - fA * m_fD;
                    
                    // The slope is stored per 100 distance units, so 0.001 becomes 0.1; this
                    // matches the /100 used wherever an angular value is applied to a distance.
                    fA *= 100;

                    // Writes only the pair for the current plane; the other plane's pair keeps its
                    // value from Initialise or an earlier Update.
                    UpdateMisalignment(fD, fA);

                    
                    // Calc Shims
                    // Now need to produce values in the following form:

                    // the shims required in the front feet
                    // FrontFeet = A1 - A2

                    // the shims required at the back feet
                    // BackFeet = A3 - A4

                    // where A1..A4 are required shim values measured along the vertical or horizpntal planes


                    // First need to convert our current droops into angles in the same plane as our targets
                    // convert misalignment (fD in, fA in 1/100) to centroid drops

                    double fAngularTarget;
                    double fParallelTarget;
                    GetTargets(out fAngularTarget, out fParallelTarget);

                    // Drops the target line gives at the front and back feet, using the same /100
                    // scaling as the stored angular values.
                    double fTargetDropDtoB = fParallelTarget + (fAngularTarget / 100) * (m_fD + m_fB);
                    double fTargetDropDtoC = fParallelTarget + (fAngularTarget / 100) * (m_fD + m_fB + m_fC);

                    // Current drops at the feet, projected from the corrected static drop along
                    // the fitted slope. For example, static 0.1, slope 0.1, m_fA 200 and m_fB 100
                    // give 0.1 + 0.001 × 300 = 0.4.
                    double fDropDtoB = fStaticDropCorrected + (fA / 100) * (m_fA + m_fB);
                    double fDropDtoC = fStaticDropCorrected + (fA / 100) * (m_fA + m_fB + m_fC);

                    // Each foot value is the current drop minus the target drop, so with zero
                    // targets the example above gives FrontFeet 0.4; a result of 0 means that foot
                    // already matches its target.
                    FrontFeet = fDropDtoB - fTargetDropDtoB;
                    BackFeet = fDropDtoC - fTargetDropDtoC;
                }
            }

            /// <summary>
            /// Defaults to eVERTICAL, the enum's zero value, until the first Update.
            /// </summary>
            public CorrectionPlane CurrentCorrectionPlane 
            { 
                get { return m_eCorrectionPlane; } 
                private set { m_eCorrectionPlane = value; } 
            }

            public double FrontFeet
            {
                get { return m_fFF; }
                private set { m_fFF = value; }
            }

            public double BackFeet
            {
                get { return m_fBF; }
                private set { m_fBF = value; }
            }

            /// <summary>
            /// Initialise replaces this object with CalcMisalignment's result, and Update then
            /// edits that same instance, so a caller holding the reference sees later changes.
            /// </summary>
            public Misalignment Misalignment 
            { 
                get { return m_clsMisalignment; } 
                private set { m_clsMisalignment = value;}
            }

            public double AngularMisalignment
            {
                get
                {
                    // Reads the value for the current plane; the log-and-return-0 path is reached
                    // only for a value outside the two enum members.
                    switch (CurrentCorrectionPlane)
                    {
                        case CorrectionPlane.eLATERAL:
                            return Misalignment.AngularHorizontal;
                        case CorrectionPlane.eVERTICAL:
                            return Misalignment.AngularVertical;
                        default:
                            Log.Instance().Err("Invalid correction plane {0}", CurrentCorrectionPlane);
                            break;
                    }
                    return 0;
                }
            }

            public double ParallelMisalignment
            {
                get
                {
                    switch (CurrentCorrectionPlane)
                    {
                        case CorrectionPlane.eLATERAL:
                            return Misalignment.ParallelHorizontal;
                        case CorrectionPlane.eVERTICAL:
                            return Misalignment.ParallelVertical;
                        default:
                            Log.Instance().Err("Invalid correction plane {0}", CurrentCorrectionPlane);
                            break;
                    }
                    return 0;
                }
            }

            /// <summary>
            /// Any plane other than eVERTICAL writes the horizontal pair, and each setter also
            /// marks its value valid.
            /// </summary>
            private void UpdateMisalignment(double fParallel, double fAngular)
            {
                switch (CurrentCorrectionPlane)
                {
                    case CorrectionPlane.eVERTICAL:
                         m_clsMisalignment.ParallelVertical = fParallel;
                         m_clsMisalignment.AngularVertical = fAngular;
                         break;
                    default:
                         m_clsMisalignment.ParallelHorizontal = fParallel;
                         m_clsMisalignment.AngularHorizontal = fAngular;
                         break;
                }
            }

            /// <summary>
            /// ndecimals sets the 10^-19 cutoff used below.
            /// </summary>
            private double GetAngleCorrFactor(Measurement clsMeasurement)
            {
                const int ndecimals = 19;

                double fResult;
                double fAvgAngle = CalcAvgAngle(clsMeasurement);

                switch (CurrentCorrectionPlane)
                {
                    case CorrectionPlane.eVERTICAL:
                        fResult = 1.0 / Math.Cos(fAvgAngle);
                        break;
                    default:
                        fResult = 1.0 / Math.Sin(fAvgAngle);
                        break;
                }

                // Because fResult is a reciprocal, 1/fResult recovers the cosine or sine. Only a
                // magnitude under 10^-19 swaps the factor for 0; an exact zero also lands here,
                // since 1/0 is infinity and 1/infinity is 0.
                if ((Math.Abs(1.0 / fResult) < Math.Pow(10.0, -ndecimals)))
                {
                    Log.Instance().Err("Can't correct for {0} orientation at {1}radians", CurrentCorrectionPlane, fAvgAngle);
                    fResult = 0.0;
                }
                
                return fResult;
            }

            private double CalcAvgAngle(Measurement clsMeasurement)
            {
                // Both angles go to radians and are averaged with the static angle passed first,
                // and the result returns in base units; unlike Measurement.AverageAngle, NaN
                // inputs are not checked here.
                double fAngleLeft = UnitsManager.Instance().FromBase(clsMeasurement.DataS.Angle, UnitsManager.Unit.eRADIAN);
                double fAngleRight = UnitsManager.Instance().FromBase(clsMeasurement.DataM.Angle, UnitsManager.Unit.eRADIAN);
                double fAvAngleR = AngleUtil.AverageAngleR(fAngleLeft, fAngleRight); 
                return UnitsManager.Instance().ToBase(fAvAngleR, UnitsManager.Unit.eRADIAN);
            }

            /// <summary>
            /// Always assigns both out values; an unknown plane logs an error and yields 0 for
            /// both.
            /// </summary>
            private void GetTargets(out double rfAngularTarget, out double rfParallelTarget)
            {
                switch (CurrentCorrectionPlane)
                {
                    case CorrectionPlane.eLATERAL:
                        rfAngularTarget = m_fTargetAH;
                        rfParallelTarget = m_fTargetPH;
                        return;
                    case CorrectionPlane.eVERTICAL:
                        rfAngularTarget = m_fTargetAV;
                        rfParallelTarget = m_fTargetPV;
                        return;
                    default:
                        Log.Instance().Err("GetTargets: Invalid correction plane {0}", CurrentCorrectionPlane);
                        rfAngularTarget = rfParallelTarget = 0;
                        break;
                }
            }

            private double GetInitialDropS(Measurement clsRefMeas)
            {
                // Predicts the static head's drop from the fitted misalignment over the distance
                // m_fA - m_fD, for example 200 - 50 = 150. The parallel terms enter negated and
                // the angular terms do not.
                return CalcTotalDrop(
                    clsRefMeas.DataS.Angle,
                    -m_clsMisalignment.ParallelVertical,
                    -m_clsMisalignment.ParallelHorizontal,
                    m_clsMisalignment.AngularVertical,
                    m_clsMisalignment.AngularHorizontal,
                    m_fA - m_fD
                    );
            }

            private double GetInitialDropM(Measurement clsRefMeas)
            {
                // The moveable head's prediction uses the misalignment unchanged and the distance
                // m_fD.
                return CalcTotalDrop(
                    clsRefMeas.DataM.Angle,
                    m_clsMisalignment.ParallelVertical,
                    m_clsMisalignment.ParallelHorizontal,
                    m_clsMisalignment.AngularVertical,
                    m_clsMisalignment.AngularHorizontal,
                    m_fD
                    );
            }

            /// <summary>
            /// Band edges for Update, in the same normalised form as the angle they are compared
            /// with; as readonly instance fields, they are computed once for each object.
            /// </summary>
            readonly double k_f045Degrees = AngleUtil.Normalise(Math.PI / 4, Math.PI);
            readonly double k_f135Degrees = AngleUtil.Normalise(Math.PI * 3 / 4, Math.PI);
            readonly double k_f225Degrees = AngleUtil.Normalise(Math.PI * 5 / 4, Math.PI);
            readonly double k_f315Degrees = AngleUtil.Normalise(Math.PI * 7 / 4, Math.PI);

            /// <summary>
            /// Starts cleared and all-zero until Initialise replaces it.
            /// </summary>
            Misalignment m_clsMisalignment = new Misalignment();
        }

        /// <summary>
        /// Shared by CalcMisalignment and HorizontalCorrections.Initialise; three readings give
        /// three pairs, and so three rows in the fit.
        /// </summary>
        private const int k_nMinNumDataPoints = 3;
        private const int k_nNumMeasPlanes = 2; // horizontal and vertical
               
        #region Singleton Pattern

        /// <summary>
        /// Private, so instances come only through Instance(); the reset sets the averaging count
        /// to 1 before any reading arrives.
        /// </summary>
        private AlignmentPostProcessor()
        {
            ResetBacklashCompensation();
        }

        [System.Diagnostics.DebuggerNonUserCode]
        public static AlignmentPostProcessor Instance()
        {
            return Singleton<AlignmentPostProcessor>.Instance();
        }

        /// <summary>
        /// Plain stored settings; the mode is read on every CompensateBacklash call, so a change
        /// takes effect on the next reading.
        /// </summary>
        public BacklashCompensationMode BacklashCompMode { get { return m_eBacklashCompMode; } set { m_eBacklashCompMode = value; } }
        public double HeadElevationM { get { return m_fHeadElevationM; } set { m_fHeadElevationM = value; } }
        public double HeadElevationS { get { return m_fHeadElevationS; } set { m_fHeadElevationS = value; } }

        #endregion

        #region Calcs for Results


        /// <summary>
        /// Calculats the alignment power loss factor for a given misalignment and coupling thickness
        /// </summary>
        /// <param name="clsRes"></param>
        /// <param name="fCouplingThickness"></param>
        /// <returns></returns>
        public static double CalcPowerLossFactor(Misalignment clsRes, double fCouplingThickness)
        {
            double fAngPowerLossFactorV, fProMisGradientV, fProMisGradientH, fProMisAngPowerLossFactorV;

            // Angular and parallel misalignment each become a loss fraction, and the two are
            // combined as 1 - (1 - a)(1 - p). For example, a = 0.01 and p = 0.02 give 1 - 0.99 ×
            // 0.98 = 0.0298.
            try
            {
                // Angular Misalignment
                fAngPowerLossFactorV = AngularPowerLossFactor(clsRes.AngularVertical, clsRes.AngularHorizontal);

                // Parallel Misalignment
                fProMisGradientV = CalcGradient(clsRes.ParallelVertical, fCouplingThickness);
                // Parallel offsets become gradients as a percentage of the coupling thickness, so
                // they can go through the same angular formula. Double division does not throw, so
                // a zero thickness gives an infinite or NaN gradient rather than an exception.
                fProMisGradientH = CalcGradient(clsRes.ParallelHorizontal, fCouplingThickness);
                fProMisAngPowerLossFactorV = AngularPowerLossFactor(fProMisGradientV, fProMisGradientH);

                // Overall loss calculation
                return 1 - ((1 - fAngPowerLossFactorV) * (1 - fProMisAngPowerLossFactorV));
            }
            catch (Exception e)
            {
                // Any exception, such as a null clsRes, is logged and 0 is returned, the same
                // value as no loss.
                Log.Instance().Err(e, "CalcPowerLossFactor error, returning 0");
            }
            return 0;
        }

        /// <summary>
        /// Calculates the misalignment for a given set of measurements and static to moveable distance
        /// </summary>
        /// <param name="aclsMeas"></param>
        /// <param name="fDistStaticToMoveable"></param>
        /// <param name="fDistCouplingToMoveable"></param>
        /// <returns></returns>
        public static Misalignment CalcMisalignment(IList<Measurement> aclsMeas, double fDistStaticToMoveable, double fDistCouplingToMoveable)
        {
            // The result starts invalid. Each branch below either fills all four values or clears
            // it, so IsValid tells callers whether the fit worked.
            Misalignment clsResult = new Misalignment();
            if (aclsMeas.Count >= k_nMinNumDataPoints)
            {
                try
                {
                    // Sums 0 + 1 + ... + (n - 1) = n(n - 1)/2, one row for each pair i < j; for
                    // example, 4 readings give 6 rows.
                    int nNumProcessedMeasurements = 0;
                    for (int i = 0; i < aclsMeas.Count; i++)
                    {
                        nNumProcessedMeasurements += i;
                    }

                    // A holds the centroid changes to explain and B the matching changes in the
                    // sine and cosine of the average angle, one row per pair, so a constant offset
                    // in either head's centroid cancels out.
                    MatrixF A = new MatrixF(nNumProcessedMeasurements, 2);
                    MatrixF B = new MatrixF(nNumProcessedMeasurements, 2);
                    int nRowIdx = 0;
                    for (int i = 0; i < aclsMeas.Count; i++)
                    {
                        for (int j = i + 1; j < aclsMeas.Count; j++)
                        {
                            A[nRowIdx, 0] = aclsMeas[i].DataS.Centroid - aclsMeas[j].DataS.Centroid;
                            // Negating both terms makes this reading j's moveable centroid minus
                            // reading i's.
                            A[nRowIdx, 1] = -aclsMeas[i].DataM.Centroid - -aclsMeas[j].DataM.Centroid;
                            // A missing angle makes AverageAngle NaN and so makes these entries
                            // NaN; no reading is filtered out here.
                            B[nRowIdx, 0] = Math.Sin(aclsMeas[i].AverageAngle) - Math.Sin(aclsMeas[j].AverageAngle);
                            B[nRowIdx, 1] = Math.Cos(aclsMeas[i].AverageAngle) - Math.Cos(aclsMeas[j].AverageAngle);
                            nRowIdx++;
                        }
                    }

                    // Least-squares solution of B·X = A through the normal equations. X is 2×2:
                    // row 0 holds the sine and row 1 the cosine coefficients, column 0 the static
                    // head and column 1 the moveable head. If all readings share one angle, B is
                    // zero and BᵀB is singular; any exception from that lands in the catch below.
                    MatrixF X = ((B.Transpose() * B).Inverse() * B.Transpose()) * A;
                    // The coefficients are negated and converted to millimetres. As the indices
                    // show, X[0,0] and X[0,1] are the static and moveable sine terms, and X[1,0]
                    // and X[1,1] the static and moveable cosine terms.
                    double fSMAngSin = UnitsManager.Instance().FromBase(-X[0, 0], UnitsManager.Unit.eMM);
                    double fSMAngCos = UnitsManager.Instance().FromBase(-X[0, 1], UnitsManager.Unit.eMM);
                    double fSCParSin = UnitsManager.Instance().FromBase(-X[1, 0], UnitsManager.Unit.eMM);
                    double fSCParCos = UnitsManager.Instance().FromBase(-X[1, 1], UnitsManager.Unit.eMM);

                    double fDistStaticToMoveableInMm = UnitsManager.Instance().FromBase(fDistStaticToMoveable, UnitsManager.Unit.eMM);
                    double fDistCouplingToMoveableInMm = UnitsManager.Instance().FromBase(fDistCouplingToMoveable, UnitsManager.Unit.eMM);

                    // Each slope is the moveable coefficient minus the static one, divided by the
                    // static-to-moveable distance; sine terms give horizontal and cosine terms
                    // vertical. For example, static 0.1, moveable 0.3 and 200 mm give 0.001.
                    double fASM = (fSMAngCos - fSMAngSin) / (fDistStaticToMoveableInMm);
                    double fBSM = (fSCParCos - fSCParSin) / (fDistStaticToMoveableInMm);
                    // Each offset extrapolates the moveable coefficient back along its slope by
                    // the coupling-to-moveable distance, for example 0.3 - 0.001 × 50 = 0.25 mm.
                    double fDSM = fSMAngCos - fASM * (fDistCouplingToMoveableInMm);
                    double fCSM = fSCParCos - fBSM * (fDistCouplingToMoveableInMm);

                    // Slopes are scaled by 100 before conversion, so 0.001 is stored as 0.1 in the
                    // hundredths unit; CalcTotalDrop and CalcFootOffset divide that 100 back out.
                    clsResult.AngularHorizontal = UnitsManager.Instance().ToBase(fASM * 100.0, UnitsManager.Unit.eONEOVERONEHUNDRENTHSDEGREE);
                    clsResult.AngularVertical = UnitsManager.Instance().ToBase(fBSM * 100.0, UnitsManager.Unit.eONEOVERONEHUNDRENTHSDEGREE);
                    clsResult.ParallelHorizontal = UnitsManager.Instance().ToBase(fDSM, UnitsManager.Unit.eMM);
                    clsResult.ParallelVertical = UnitsManager.Instance().ToBase(fCSM, UnitsManager.Unit.eMM);
                }
                catch (Exception ex)
                {
                    // Any failure clears the result so no partial fit is returned; the second
                    // handler catches exceptions that do not derive from System.Exception.
                    Log.Instance().Err(ex);
                    clsResult.Clear();
                }
                catch
                {
                    Log.Instance().Err("AlignmentPostProcessor.CalcMisalignment, non-CLSCompliant caught!");
                    clsResult.Clear();
                }
            }
            else
            {
                Log.Instance().Err("AlignmentPostProcessor.CalcMisalignment needs at least 3 data points.");
                clsResult.Clear();
            }
            return clsResult;
        }

        /// <summary>
        /// Calculates the feet offset based on misalignment and distance
        /// </summary>
        /// <param name="fOffset">Misalignment offset</param>
        /// <param name="fGradient">Misalignment gradient</param>
        /// <param name="fDistance">Distance from the</param>
        /// <returns></returns>
        public static double CalcFootOffset(double fOffset, double fGradient, double fDistance)
        {
            // Everything is converted to millimetres and hundredths first, and the distance is
            // divided by 100 to match the gradient's scale. For example, offset 0.2 mm, gradient
            // 0.05 and 400 mm give 0.2 + 0.05 × 4 = 0.4 mm.
            fGradient = UnitsManager.Instance().FromBase(fGradient, UnitsManager.Unit.eONEOVERONEHUNDRENTHSDEGREE);
            fDistance = (UnitsManager.Instance().FromBase(fDistance, UnitsManager.Unit.eMM)) / 100;
            fOffset = UnitsManager.Instance().FromBase(fOffset, UnitsManager.Unit.eMM);
            double fFootOffset = fOffset + (fGradient * fDistance);
            return UnitsManager.Instance().ToBase(fFootOffset, UnitsManager.Unit.eMM);
        }

        /// <summary>
        /// Calculates the total drop for a misslignment
        /// </summary>
        /// <param name="fAngle"></param>
        /// <param name="fPvMisalignment"></param>
        /// <param name="fPhMisalignment"></param>
        /// <param name="fAvMisalignment"></param>
        /// <param name="fAhMisalignment"></param>
        /// <param name="fDistanceFromCoupling"></param>
        /// <returns></returns>
        public static double CalcTotalDrop(double fAngle, double fPvMisalignment, double fPhMisalignment, 
                                            double fAvMisalignment, double fAhMisalignment, double fDistanceFromCoupling)
        {
            // The angle goes straight into Math.Cos and Math.Sin, so it is treated as radians: at
            // 0 only the vertical terms count, and at π/2 only the horizontal ones.
            double parallelPart = Math.Cos(fAngle) * fPvMisalignment + Math.Sin(fAngle) * fPhMisalignment;
            double angularPart = Math.Cos(fAngle) * fAvMisalignment + Math.Sin(fAngle) * fAhMisalignment;

            // The angular part is per 100 distance units; for example, Pv 0.1, Av 0.2 and a
            // distance of 150 at angle 0 give 0.1 + 150 × 0.2 / 100 = 0.4.
            return parallelPart + (fDistanceFromCoupling * angularPart / 100.0);
        }

        #endregion

        #region Backlash Compensation

        /// <summary>
        /// PARTIAL is the default, so readings pass through sensor-offset compensation unless the
        /// mode is changed.
        /// </summary>
        private BacklashCompensationMode m_eBacklashCompMode = BacklashCompensationMode.eBACKLASH_COMP_PARTIAL;

        /// <summary>
        /// OFF and unknown modes return the very instance passed in, not a copy; FULL logs an error
        /// and uses the PARTIAL method.
        /// </summary>
        public Measurement CompensateBacklash(Measurement clsRawMeas)
        {
            Measurement clsMeasurment;

            switch (BacklashCompMode)
            {
                case BacklashCompensationMode.eBACKLASH_COMP_OFF:
                    clsMeasurment = clsRawMeas;
                    break;

                case BacklashCompensationMode.eBACKLASH_COMP_PARTIAL:
                    clsMeasurment = CompensateForSensorOffset(clsRawMeas);
                    break;

                case BacklashCompensationMode.eBACKLASH_COMP_FULL:
                    Log.Instance().Err("FULL backlash comp not yet implemented");
                    clsMeasurment = CompensateForSensorOffset(clsRawMeas);
                    break;

                default:
                    Log.Instance().Err("Unsupported backlash compensation mode {0}", BacklashCompMode);
                    clsMeasurment = clsRawMeas;
                    break;
            }

            return clsMeasurment;
        }

        /// <summary>
        /// The cleared flag makes the next GetSmoothedDeltaAngle call take its reset branch. There
        /// the count of 1 gives the new delta a weight of 1/1, which replaces the old average.
        /// </summary>
        public void ResetBacklashCompensation()
        {
            m_bPreviousAngleValid = false;
            m_nNumAnglesAveraged = 1;
            m_nAngleBiasCount = 0;
        }

        #endregion

        #region Sensor Offset Method - Backlash Compensation

        /// <summary>
        /// Defaults: the average restarts once the net count of readings on one side of it passes
        /// 5, and at most 50 readings are averaged.
        /// </summary>
        private int m_nMaxAngleBiasCount = 5;
        private int m_nMaxNumAnglesAveraged = 50;
        private double m_fAverageDeltaAngle;
        private double m_fPreviousAngleM;
        private double m_fPreviousAngleS;
        private bool m_bPreviousAngleValid = false;
        private int m_nAngleBiasCount = 0;
        /// <summary>
        /// Starts at 0, but the constructor's reset sets it to 1 before any use; the reset check
        /// also restarts whenever it is 0 or less.
        /// </summary>
        private int m_nNumAnglesAveraged = 0;
        private double m_fHeadElevationM;
        private double m_fHeadElevationS;

        private Measurement CompensateForSensorOffset(Measurement clsRawMeas)
        {
            Measurement clsMeasurment;
            // For the latest heads, no comp is required - sensors measure parallel to shaft
            if (AlignmentHeadsManager.Instance().GetPairedHeadsVariant() == HeadVariant.eHEAD_v1)
            {
                double fDeltaAngle = GetSmoothedDeltaAngle(clsRawMeas.DataM.Angle, clsRawMeas.DataS.Angle);
                double fCentroidDelta = GetSensorOffsetBacklashCompensation(fDeltaAngle);

                // Works on a copy, so the raw measurement is left unchanged, and shifts both
                // centroids by the same amount, computed from the smoothed angle difference
                // between the heads.
                clsMeasurment = new Measurement(clsRawMeas);
                clsMeasurment.DataS.Centroid += fCentroidDelta;
                clsMeasurment.DataM.Centroid += fCentroidDelta;
            }
            else
            {
                // Other head variants return the same instance and leave the smoothing state
                // untouched.
                clsMeasurment = clsRawMeas;
            }

            return clsMeasurment;
        }

        private double GetSmoothedDeltaAngle(double fMoveableAngle, double fStaticAngle)
        {
            // Converted to radians, as the eRADIAN unit and the 180/π factor in the log below
            // show.
            double fDegMoveableAngle = UnitsManager.Instance().FromBase(fMoveableAngle, UnitsManager.Unit.eRADIAN);
            double fDegStaticAngle = UnitsManager.Instance().FromBase(fStaticAngle, UnitsManager.Unit.eRADIAN);

            double fDeltaAngle = AngleUtil.Normalise(fDegMoveableAngle - fDegStaticAngle, Math.PI); // ensure rad between -phi and +phi
            // Moves by one as each delta lands above or below the running average, before any
            // reset check; a steady drift in one direction passes MaxAngleBiasCount and restarts
            // the average. A NaN delta makes Math.Sign throw ArithmeticException.
            m_nAngleBiasCount += Math.Sign(fDeltaAngle - m_fAverageDeltaAngle);

            // The smoothing threshold is converted to radians so it can be compared with the
            // angles directly.
            double fDelta = UnitsManager.Instance().FromBase(AngleSmoothingThreshold, UnitsManager.Unit.eRADIAN);
            // Restarts when the state is fresh, when the bias count has run past its limit, or
            // when either head has moved more than the threshold since the last call. For example,
            // with the 0.5° default, a 1° step on either head restarts the average.
            if (m_nNumAnglesAveraged <= 0
                || false == m_bPreviousAngleValid
                || Math.Abs(m_nAngleBiasCount) > MaxAngleBiasCount
                || false == AngleUtil.IsAngleEqual(fDegMoveableAngle, m_fPreviousAngleM, fDelta, Math.PI)
                || false == AngleUtil.IsAngleEqual(fDegStaticAngle, m_fPreviousAngleS, fDelta, Math.PI))
            {
              Log.Instance().Info("Resetting delta angle avg: prev {0:0.000}°, {1:0.000}° now {2:0.000}°, {3:0.000}°", m_fPreviousAngleM * 180.0/Math.PI, m_fPreviousAngleS * 180.0/Math.PI, 
                  fDegMoveableAngle * 180.0/Math.PI, fDegStaticAngle * 180.0/Math.PI);
              ResetBacklashCompensation();
            }
            else if (m_nNumAnglesAveraged < MaxNumAnglesAveraged)
            {
                // While the count grows toward the cap this is a plain running mean; after that,
                // each new delta keeps a fixed weight of 1/MaxNumAnglesAveraged.
                m_nNumAnglesAveraged += 1;
            }

            double fNewWeightFactor = 1.0 / m_nNumAnglesAveraged;
            double fOldAverageWeightFactor = 1 - fNewWeightFactor;
            // For example, with an average of 0.01, a count of 4 and a new delta of 0.02: 0.25 ×
            // 0.02 + 0.75 × 0.01 = 0.0125.
            m_fAverageDeltaAngle = fNewWeightFactor * fDeltaAngle + fOldAverageWeightFactor * m_fAverageDeltaAngle;
            m_bPreviousAngleValid = true;
            m_fPreviousAngleM = fDegMoveableAngle;
            m_fPreviousAngleS = fDegStaticAngle;

            // The stored average stays in radians; only the returned value goes back to base
            // units.
            return UnitsManager.Instance().ToBase(m_fAverageDeltaAngle, UnitsManager.Unit.eRADIAN);
        }

        private double GetSensorOffsetBacklashCompensation(double fDeltaAngle)
        {
            fDeltaAngle = UnitsManager.Instance().FromBase(fDeltaAngle, UnitsManager.Unit.eRADIAN);
            double fBacklashCompensation;
            // A delta beyond 10° gives no compensation. Otherwise the shift is the sensor offset
            // times tan(delta); for example, 6 mm and 2° give about 0.21 mm.
            if (Math.Abs(fDeltaAngle) > 10 * Math.PI / 180.0) // 10 degrees
            {
                Log.Instance().Warn("Comp angle {0:0.0}° too large, ignore", fDeltaAngle * 180.0 / Math.PI);
                fBacklashCompensation = 0;
            }
            else
            {
                double fHeadOffset = UnitsManager.Instance().FromBase(SensorOffset, UnitsManager.Unit.eMM);
                fBacklashCompensation = fHeadOffset * Math.Tan(fDeltaAngle);
                // Clamped to ±5 mm. At the 6 mm default the 10° cap already keeps the result near
                // 1.06 mm, so the clamp only acts when SensorOffset is above about 28.4 mm.
                if (Math.Abs(fBacklashCompensation) > 5)
                {
                    Log.Instance().Warn("Compensation {0:0.0}mm is too much, limit to ±{1:0.0}mm", fBacklashCompensation, 5.0);
                    fBacklashCompensation = 5.0 * Math.Sign(fBacklashCompensation);
                }

                Log.Instance().Info("Delta Angle {0:0.000}° - Compensation = {1:0.000}mm", fDeltaAngle * 180.0 / Math.PI, fBacklashCompensation);
            }
            return UnitsManager.Instance().ToBase(fBacklashCompensation, UnitsManager.Unit.eMM);
        }

        /// <summary>
        /// Default sensor offset of 6 mm, held in base units and read afresh on every compensation.
        /// </summary>
        private double m_fSensorOffset = UnitsManager.Instance().ToBase(6.0, UnitsManager.Unit.eMM);
        public double SensorOffset { get { return m_fSensorOffset; } set { m_fSensorOffset = value; } }
        
        /// <summary>
        /// Default step of 0.5° between consecutive readings; a larger jump on either head restarts
        /// the smoothed average.
        /// </summary>
        private double m_fAngleSmoothingThreshold = UnitsManager.Instance().ToBase(0.5, UnitsManager.Unit.eDEGREES);
        public double AngleSmoothingThreshold { get { return m_fAngleSmoothingThreshold; } set { m_fAngleSmoothingThreshold = value; } }
        public int MaxAngleBiasCount { get { return m_nMaxAngleBiasCount; } set { m_nMaxAngleBiasCount = value; } }
        public int MaxNumAnglesAveraged { get { return m_nMaxNumAnglesAveraged; } set { m_nMaxNumAnglesAveraged = value; } }
 
        #endregion

        #region Calc Helpers
        
        /// <summary>
        /// Calculates the angle power loss factor from the vertical and horizontal components
        /// </summary>
        /// <param name="fAVM"></param>
        /// <param name="fAHM"></param>
        /// <returns></returns>
        private static double AngularPowerLossFactor(double fAVM, double fAHM)
        {
            try 
            {                
                // Using formula A=sin(arctan(X)) where x = SQRT(Av^2 + Ah^2)
                double fAVMPlane = UnitsManager.Instance().FromBase(fAVM, UnitsManager.Unit.eONEOVERONEHUNDRENTHSDEGREE);
                fAVMPlane /= 100.0;
                double fAHMPlane = UnitsManager.Instance().FromBase(fAHM, UnitsManager.Unit.eONEOVERONEHUNDRENTHSDEGREE);
                fAHMPlane /= 100.0;
                // The components are combined into one magnitude x, and sin(atan(x)) equals x/√(1
                // + x²), so the factor rises with x but stays below 1. For example, 3 and 4 become
                // 0.03 and 0.04, which give x = 0.05 and a factor of about 0.0499.
                double fX = Math.Sqrt((fAVMPlane * fAVMPlane) + (fAHMPlane * fAHMPlane));
                return Math.Sin(Math.Atan(fX));
            }
            catch (Exception e)
            {
                Log.Instance().Err(e, "AngularPowerLossFactor error, returning 0");
            }
            // Reached only after a logged exception; 0 reads as no loss.
            return 0;
        }

        /// <summary>
        /// Calculates a gradient
        /// </summary>
        /// <param name="fY"></param>
        /// <param name="fX"></param>
        /// <returns></returns>
        private static double CalcGradient(double fY, double fX)
        {
            // Based on a %.
            double fResult = 100.0 * UnitsManager.Instance().FromBase(fY, UnitsManager.Unit.eMM) / UnitsManager.Instance().FromBase(fX, UnitsManager.Unit.eMM);
            // Percentage gradient, 100 × y / x in millimetres; for example, 0.5 mm over 100 mm
            // gives 0.5, stored in the hundredths unit that AngularPowerLossFactor reads back.
            return UnitsManager.Instance().ToBase(fResult, UnitsManager.Unit.eONEOVERONEHUNDRENTHSDEGREE);
        }

        #endregion
    }
}
