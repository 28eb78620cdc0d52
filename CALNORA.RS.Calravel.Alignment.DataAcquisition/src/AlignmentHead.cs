/*
 * Base for a laser alignment head: a partial abstract class that combines per-head state with
 * process-wide static settings shared by every head. Per-head state covers designation, head type,
 * laser brightness and autoranged distance; the shared settings include centroid averaging counts,
 * battery type, check intervals, peak and threshold levels and the laser brightness table.
 * Hardware access is left to subclasses through abstract members for init, pairing, status,
 * firmware, battery voltage and temperature reads. The base turns a voltage reading into a battery
 * state using the limits of the currently selected battery type. Disposal follows the dispose
 * pattern, with subclass hooks guarded by a disposed flag so repeat calls do nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Maths;
using CALNORA.RS.Calravel.Framework.Platform;
using CALNORA.RS.Calravel.Framework.Utilities;


namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    // -------------------------------------------------------------------
    // AlignmentHead : abstract
    // -------------------------------------------------------------------
    #region AlignmentHead : abstract
    public abstract partial class AlignmentHead : IDisposable
    {
        /// <summary>
        /// All supported Centroid Averaging settings must be added to this range.
        /// </summary>
        public static Range<int> RangeCentroidAverages { get { return k_stcRangeCentroidAvgs; } }


        /// <summary>
        /// All supported Inclinometer Averaging settings must be added to this range
        /// </summary>
        public static Range<int> RangeInclinometerAverages { get { return k_stcRangeInclinometerAvgs; } }


        /// <summary>
        /// The centroid averaging setting.
        /// </summary>
        public static CentroidAveraging CentroidAveraging
        {
            get { return c_eCentroidAveraging; }
            set { c_eCentroidAveraging = value; }
        }


        /// <summary>
        /// Per-setting overrides of the averaging count; settings absent from this map fall back to
        /// DefaultNumAverages. The dictionary is static, so replacing or editing it affects every
        /// head.
        /// </summary>
        public static Dictionary<CentroidAveraging, int> NumCentroidAverages
        {
            get { return c_mapNumCentroidAvgs; }
            set { c_mapNumCentroidAvgs = value; }
        }
        

        /// <summary>
        /// Built-in counts are low 3, standard 5 and high 10; any other value is logged and treated
        /// as standard.
        /// </summary>
        public static int DefaultNumAverages(CentroidAveraging eSetting)
        {
            switch (eSetting)
            {
                case CentroidAveraging.eLOW:        return k_nDefaultNumCentroidAvgsLow;
                case CentroidAveraging.eSTANDARD:   return k_nDefaultNumCentroidAvgsStandard;
                case CentroidAveraging.eHIGH:       return k_nDefaultNumCentroidAvgsHigh;
            }

            Log.Instance().Err("AlignmentHead: Invalid centroid averaging setting {0}", eSetting);
            return k_nDefaultNumCentroidAvgsStandard;
        }


        /// <summary>
        /// Override first, default second: with an empty map, eHIGH yields 10; after
        /// NumCentroidAverages[eHIGH] = 20 it yields 20.
        /// </summary>
        public static int GetNumAverages(CentroidAveraging eCentroidAveraging)
        {
            if (NumCentroidAverages.ContainsKey(eCentroidAveraging))
            {
                return NumCentroidAverages[eCentroidAveraging];
            }
            else
            {
                return DefaultNumAverages(eCentroidAveraging);
            }
        }


        /// <summary>
        /// Subclasses may override this; the base returns 36.05 mm converted to base units.
        /// </summary>
        public virtual double CcdLength
        {
            get { return k_fDefaultCcdLength; }
        }


        public virtual HeadDesignation Designation
        {
            get { return m_eDesignation; }
            set { m_eDesignation = value; }
        }


        /// <summary>
        /// Gets the discrete head type of this head
        /// </summary>
        /// <returns></returns>
        public virtual HeadType GetTypeOfHead()
        {
            // Virtual, so a subclass may report a different type from the one stored through
            // SetTypeOfHead.
            return m_eType;
        }


        /// <summary>
        /// Non-virtual HeadType accessor used for determining exactly what type of head
        /// this is.
        /// </summary>
        protected void SetTypeOfHead(HeadType eHeadType)
        {
            m_eType = eHeadType;
        }


        /// <summary>
        /// A flag indicating whether or not this head is autoranging (autoscaling fringes).
        /// </summary>
        public bool IsAutoranged
        {
            get;
            set;
        }


        /// <summary>
        /// Stores the value to which the laser is set.
        /// </summary>
        public int LaserBrightness
        {
            get { return m_nLaserBrightness; }
            // Values outside MinLaserBrightness to MaxLaserBrightness (1 to 255) are logged and
            // dropped, keeping the previous brightness. Setting 0 or 300 leaves it unchanged,
            // while setting 128 stores and logs it.
            set
            {
                if (value < MinLaserBrightness || value > MaxLaserBrightness)
                {
                    Log.Instance().Err("{0}: Laser brightness out of range {1}", GetType().Name, value);
                    return;
                }
                m_nLaserBrightness = value;
                Log.Instance().Info("{0}: Laser brightness set to {1}", GetType().Name, m_nLaserBrightness);
            }
        }


        /// <summary>
        /// Stores the distance to the other head from this one.
        /// </summary>
        public double AutorangedDistance
        {
            get { return m_fAutorangedDistance; }
            set { m_fAutorangedDistance = value; }
        }


        public string GetHeadLabel()
        {
            // Labels by the possibly overridden GetTypeOfHead rather than the stored field.
            return GetHeadLabel(GetTypeOfHead());
        }


        /// <summary>
        /// Reads the voltage through the subclass's GetBatteryVoltage, then classifies it against
        /// the limits for the static BatteryType. The returned OpCodes is the read's own result,
        /// and reState is eUNKNOWN when that read fails.
        /// </summary>
        public OpCodes GetBatteryState(out BatteryDefines.State reState)
        {
            double fVoltage = 0;
            OpCodes eRet = GetBatteryVoltage(ref fVoltage);
            if (eRet == OpCodes.eSUCCESS)
            {
                BatteryVoltageLimits stcVLimits = GetBatteryVoltageLimits();
                // Comparisons are strict, so a voltage exactly on a boundary falls into the lower
                // band. With alkaline limits (2.72, 2.14, 2.02): 2.80 is full, 2.72 is good, 2.10
                // is low, and 2.02 or below is critical. ShutdownLevel plays no part here.
                if (fVoltage > stcVLimits.FullGoodBoundary)
                {
                    reState = BatteryDefines.State.eFULL;
                }
                else if (fVoltage > stcVLimits.GoodLowBoundary)
                {
                    reState = BatteryDefines.State.eGOOD;
                }
                else if (fVoltage > stcVLimits.LowCriticalBoundary)
                {
                    reState = BatteryDefines.State.eLOW;
                }
                else
                {
                    reState = BatteryDefines.State.eCRITICAL;
                }
            }
            else
            {
                Log.Instance().Err("Failed({0}) to retrieve battery voltage level, cannot determine battery state", eRet);
                reState = BatteryDefines.State.eUNKNOWN;
            }
            return eRet;
        }


        /// <summary>
        /// Only the two known head types get a letter; anything else, including eHEAD_UNKNOWN,
        /// gives "?".
        /// </summary>
        public static string GetHeadLabel(HeadType eHeadType)
        {
            switch (eHeadType)
            {
                case HeadType.eHEAD_A: return "A";
                case HeadType.eHEAD_B: return "B";
            }

            return "?";
        }


        /// <summary>
        /// Returns the enum member name, e.g. "eHEAD_A", which the string overload parses back.
        /// </summary>
        public static string ConvertHeadType(HeadType eHeadType)
        {
            return eHeadType.ToString();
        }


        /// <summary>
        /// Accepts either the integer value of eHEAD_A or eHEAD_B as text, or a member name matched
        /// case-insensitively. Text that fails to parse, including null, is logged and yields
        /// eHEAD_UNKNOWN.
        /// </summary>
        public static HeadType ConvertHeadType(string strHeadType)
        {
            // Accept the numeric form of the head type first
            if (strHeadType == ((int)HeadType.eHEAD_A).ToString())
            {
                return HeadType.eHEAD_A;
            }
            else if (strHeadType == ((int)HeadType.eHEAD_B).ToString())
            {
                return HeadType.eHEAD_B;
            }

            try
            {
                return (HeadType) Enum.Parse(typeof(HeadType), strHeadType, true);
            }
            catch (Exception e)
            {
                Log.Instance().Err(e, "Failed to convert {0} to HeadType", strHeadType);
                return HeadType.eHEAD_UNKNOWN;
            }
        }


        /// <summary>
        /// Returns phi (in base units) that is mirrored over the sensor normal.
        /// </summary>
        /// <param name="fPhi"></param>
        /// <returns></returns>
        public static double MirrorAngle(double fPhi)
        {
            // Works in degrees: a base-unit angle equal to 30° becomes 360 − 30 = 330° before
            // normalisation, and is then converted back to base units.
            double fMirrored = UnitsManager.Instance().FromBase(fPhi, UnitsManager.Unit.eDEGREES);
            fMirrored = AngleUtil.Normalise360(360 - fMirrored);

            return UnitsManager.Instance().ToBase(fMirrored, UnitsManager.Unit.eDEGREES);
        }


        #region Private & Protected Methods

        /// <summary>
        /// Protected so that only subclasses construct heads; fields keep their initialiser values:
        /// designation unassigned, type unknown, brightness 255.
        /// </summary>
        protected AlignmentHead()
        { }


        #endregion
        #region Protected/Private Fields

        /// <summary>
        /// NaN until a distance is stored, marking that no autorange result is available.
        /// </summary>
        private double m_fAutorangedDistance = double.NaN;

        // V1 head battery levels
        private static readonly BatteryVoltageLimits k_stcDisposableVLimits = new BatteryVoltageLimits( 2.72, 2.14, 2.02, 1.86 );
        /// <summary>
        /// Argument order is full/good, good/low and low/critical boundaries, then the shutdown
        /// level. GetBatteryVoltageLimits picks between this table and the one above by battery
        /// type.
        /// </summary>
        private static readonly BatteryVoltageLimits k_stcRechargeableVLimits = new BatteryVoltageLimits( 2.6, 2.2, 2.07, 1.86 );


        /// <summary>
        /// Default battery type for all heads; changed through BatteryType.
        /// </summary>
        private static HeadBatteryType c_eBatteryType = HeadBatteryType.eALKALINE;

        // All centroid averaging variables
        private static Dictionary<CentroidAveraging, int> c_mapNumCentroidAvgs = new Dictionary<CentroidAveraging, int>();
        /// <summary>
        /// Averaging setting shared by every head; it starts at standard, which gives 5 averages
        /// unless overridden.
        /// </summary>
        private static CentroidAveraging c_eCentroidAveraging = CentroidAveraging.eSTANDARD;
        private static readonly Range<int> k_stcRangeCentroidAvgs = new Range<int>(1, 100);

        // All inclinometer averaging variables
        private static readonly Range<int> k_stcRangeInclinometerAvgs = new Range<int>(1, 100);

        /// <summary>
        /// Shared brightness table; replacing it through the LaserBrightnessTable property affects
        /// every head.
        /// </summary>
        private static LaserBrightnessTable c_clsLaserBrightnessTable = new LaserBrightnessTable();
        #endregion
        #region Protected/Private Fields - constants

        // Sensor is inverted (away from target)
        protected readonly double k_fSensorToMeasDatumAdjustmentV1 = UnitsManager.Instance().ToBase(-18.18, UnitsManager.Unit.eMM);
        
        /// <summary>
        /// Instance fields like this are converted when each head is constructed, so
        /// UnitsManager.Instance() must already be usable at that point.
        /// </summary>
        private readonly double k_fDefaultCcdLength = UnitsManager.Instance().ToBase(36.05, UnitsManager.Unit.eMM);

        /// <summary>
        /// Fallback averaging counts returned by DefaultNumAverages.
        /// </summary>
        private const int k_nDefaultNumCentroidAvgsLow          = 3;
        private const int k_nDefaultNumCentroidAvgsStandard     = 5;
        private const int k_nDefaultNumCentroidAvgsHigh         = 10;

        private const int k_nDefaultNumInclinometerAvgsFast     = 1;
        private const int k_nDefaultNumInclinometerAvgsAccurate = 1;

        #endregion
    }


    // -------------------------------------------------------------------
    // AlignmentHead - RemoveReferences
    // -------------------------------------------------------------------
    #region AlignmentHead - RemoveReferences
    public partial class AlignmentHead
    {
        /// <summary>
        /// Lower bound enforced by the LaserBrightness setter.
        /// </summary>
        public static int MinLaserBrightness
        {
            get { return 1; }
        }


        public static int MaxLaserBrightness
        {
            get { return 255; }
        }


        public static LaserBrightnessTable LaserBrightnessTable
        {
            get { return c_clsLaserBrightnessTable; }
            set { c_clsLaserBrightnessTable = value; }
        }


        /// <summary>
        /// Seeds c_nMinPeakRange, so the shared minimum peak range starts at 150 until MinPeakRange
        /// changes it for all heads.
        /// </summary>
        public static int DefaultMinPeakRange
        {
            get { return 150; }
        }


        /// <summary>
        /// Static, so a new threshold applies to every head; it starts at 40.
        /// </summary>
        public static int ThresholdLevel
        {
            get { return c_nThresholdLevel; }
            set { c_nThresholdLevel = value; }
        }


        public static int MinPeakRange
        {
            get { return c_nMinPeakRange; }
            set { c_nMinPeakRange = value; }
        }


        private static int c_nMinPeakRange = DefaultMinPeakRange;
        private static int c_nThresholdLevel = 40;
    }
    #endregion


    // -------------------------------------------------------------------
    // AlignmentHead - Dispose
    // -------------------------------------------------------------------
    #region AlignmentHead - Dispose
    public partial class AlignmentHead
    {
        /// <summary>
        /// Gets a value indicating whether the AlignmentHead has been disposed or not.
        /// </summary>
        public bool IsDisposed
        {
            get { return m_bIsDisposed; }
            private set { m_bIsDisposed = value; }
        }


        /// <summary>
        /// Finalizer path: only unmanaged clean-up runs, since managed objects this head refers to
        /// may already have been finalised.
        /// </summary>
        ~AlignmentHead()
        {
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED);
            // Do not re-create Dispose clean-up code here.  
            // Calling Dispose(false) is optimal in terms of  
            // readability and maintainability.
        }


        /// <summary>
        /// Explicit path runs both hooks, then suppresses the finalizer so unmanaged clean-up does
        /// not run a second time from the garbage collector.
        /// </summary>
        public void Dispose()
        {
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_ALL);
            GC.SuppressFinalize(this);
        }


        /// <summary>
        /// Override to release managed resources; it is called only from Dispose(), never from the
        /// finalizer.
        /// </summary>
        protected virtual void DisposeManaged()
        { }


        /// <summary>
        /// Override to release unmanaged resources; it is called from both Dispose() and the
        /// finalizer.
        /// </summary>
        protected virtual void DisposeUnmanaged()
        { }


        #region Protected/Private Methods - Disposal of Head

        /// <summary>
        /// Executes the dispose method.
        /// </summary>
        /// <param name="disposeOption"></param>
        private void Dispose(DisposeUtility.DisposeOption disposeOption)
        {
            // Once the flag is set, further Dispose calls and a later finalizer do nothing, so in
            // sequential use each hook runs at most once per head.
            if (IsDisposed)
                return;

            switch (disposeOption)
            {
                case DisposeUtility.DisposeOption.eDISPOSE_ALL:
                    // Unmanaged clean-up runs before managed clean-up in every branch.
                    DisposeUnmanaged();
                    DisposeManaged();
                    break;

                case DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED:
                    DisposeUnmanaged();
                    break;

                // Unknown options are logged and treated as a full dispose.
                default:
                    Log.Instance().Err("Invalid dispose option {0}", disposeOption);
                    DisposeUnmanaged();
                    DisposeManaged();
                    break;
            }

            // Set after the hooks return; if a hook throws, the flag stays false and a later call
            // runs the hooks again.
            IsDisposed = true;
        }


        #endregion
        #region Private Fields

        private bool m_bIsDisposed = false;

        #endregion
    }
    #endregion
    
    
    // -------------------------------------------------------------------
    // AlignmentHead - FirmwareUpdate
    // -------------------------------------------------------------------
    #region AlignmentHead - FirmwareUpdate
    public partial class AlignmentHead
    {
        /// <summary>
        /// Gets the firmware version
        /// </summary>
        public abstract OpCodes GetFirmwareVersion(out int rnFwVer);


        /// <summary>
        /// Static, so switching the type changes the voltage limits used by every head's
        /// GetBatteryState.
        /// </summary>
        public static HeadBatteryType BatteryType
        {
            get { return AlignmentHead.c_eBatteryType; }
            set { AlignmentHead.c_eBatteryType = value; }
        }


        /// <summary>
        /// Shared check interval, starting at 60.
        /// </summary>
        public static int HeadBatteryCheckInterval
        {
            get { return c_nHeadBattCheckInterval; }
            set { c_nHeadBattCheckInterval = value; }
        }


        /// <summary>
        /// Shared check interval, starting at 30.
        /// </summary>
        public static int HeadTemperatureCheckInterval
        {
            get { return c_nHeadTemperatureCheckInterval; }
            set { c_nHeadTemperatureCheckInterval = value; }
        }

        /// <summary>
        /// Gets/Sets the long exposure threshold.
        /// </summary>
        public static double LongExposureThreshold
        {
            get { return c_fLongExposureThreshold; }
            set { c_fLongExposureThreshold = value; }
        }


        /// <summary>
        /// Reads the battery voltage of the head.
        /// </summary>
        /// <param name="rfBatteryVoltage"></param>
        /// <returns></returns>
        protected abstract OpCodes GetBatteryVoltage(ref double rfBatteryVoltage);


        #region Battery Voltage
        /// <summary>
        /// Auto-property with no initialiser, so it reads 0.0 until set.
        /// </summary>
        public static double MaxAutorangeDistance { get; set; }


        /// <summary>
        /// Uses the static BatteryType, so the result follows the current global setting.
        /// </summary>
        public static BatteryVoltageLimits GetBatteryVoltageLimits()
        {
            return GetBatteryVoltageLimits(BatteryType);
        }


        /// <summary>
        /// Alkaline maps to the disposable table and NiMH to the rechargeable one; any other type
        /// is logged and gets the alkaline limits.
        /// </summary>
        public static BatteryVoltageLimits GetBatteryVoltageLimits(HeadBatteryType eBattType)
        {
            switch (eBattType)
            {
                case HeadBatteryType.eALKALINE:   return k_stcDisposableVLimits;
                case HeadBatteryType.eNIMH:       return k_stcRechargeableVLimits;
            }
            
            Log.Instance().Err("Invalid head battery type {0}", eBattType);
            return k_stcDisposableVLimits;
        }


        /// <summary>
        /// Value type holding four voltage thresholds that split readings into full, good, low and
        /// critical bands. In both tables above the thresholds descend. Being a struct, callers
        /// receive a copy, so setting a property on a returned value does not change the stored
        /// tables.
        /// </summary>
        public struct BatteryVoltageLimits
        {
            public BatteryVoltageLimits(double fFullGoodBoundary, double fGoodLowBoundary, double fLowCriticalBoundary, double fShutdownLevel)
            {
                m_fFullGoodBoundary     = fFullGoodBoundary;
                m_fGoodLowBoundary      = fGoodLowBoundary;
                m_fLowCriticalBoundary  = fLowCriticalBoundary;
                m_fShutdownLevel        = fShutdownLevel;
            }

            public double FullGoodBoundary
            {
                get { return m_fFullGoodBoundary; }
                set { m_fFullGoodBoundary = value; }
            }


            public double GoodLowBoundary
            {
                get { return m_fGoodLowBoundary; }
                set { m_fGoodLowBoundary = value; }
            }


            public double LowCriticalBoundary
            {
                get { return m_fLowCriticalBoundary; }
                set { m_fLowCriticalBoundary = value; }
            }


            public double ShutdownLevel
            {
                get { return m_fShutdownLevel; }
                set { m_fShutdownLevel = value; }
            }


            private double m_fFullGoodBoundary;
            private double m_fGoodLowBoundary;
            private double m_fLowCriticalBoundary;
            private double m_fShutdownLevel;
        }
        #endregion

        private static int c_nHeadBattCheckInterval = 60;
        private static int c_nHeadTemperatureCheckInterval = 30;
        /// <summary>
        /// Converted to base units when the class's static fields are first initialised.
        /// </summary>
        private static double c_fLongExposureThreshold = UnitsManager.Instance().ToBase(2.75, UnitsManager.Unit.eSECONDS);
    }
    #endregion
    
    
    // -------------------------------------------------------------------
    // AlignmentHead - Start/Cease/Preamble
    // -------------------------------------------------------------------
    #region AlignmentHead - Start/Cease/Preamble
    public partial class AlignmentHead
    {
        /// <summary>
        /// Initialises the head.
        /// </summary>
        public abstract OpCodes Init();


        /// <summary>
        /// Forwards to CmdFunc without touching any head instance.
        /// </summary>
        public static void SetLowBattVLevelNextCmd()
        {
            CmdFunc.SetLowBattVLevelNextCmd();
        }


        /// <summary>
        /// Forwards to CmdFunc without touching any head instance.
        /// </summary>
        public static void CheckBatteryStateNextCmd()
        {
            CmdFunc.CheckBattStateNextCmd();
        }
        #endregion


        #region Public Abstract Methods

        public abstract HeadVariant GetVariant();


        public abstract HeadPairedStatus GetPairedStatus();


        public abstract bool IsOnPAN { get; }


        public abstract DateTime GetCalibrationDate();


        public abstract int ShortAddress { get; }


        public abstract bool Pair();


        /// <summary>
        /// Gets the adjustment to convert sensor position data to measurement datum.
        /// </summary>
        public abstract double SensorToMeasDatumAdjustment { get; }


        public abstract OpCodes SendFirmwareUpdate(string strHexData);


        public abstract OpCodes WriteFirmwareUpdate(int nNumLinesSent);


        /// <summary>
        /// Gets the zigbit firmware version
        /// </summary>
        public abstract OpCodes GetZigbitFwVersion(out Version rclsSerialNetVer, out Version rclsBitCloudVer);


        #region Status Data
        public abstract OpCodes GetStatusData(out StatusData rclsStatusData);


        /// <summary>
        /// Snapshot of a head's reported status; every setter except IsZigBitCorrupted and Variant
        /// is private, so most fields are fixed at construction.
        /// </summary>
        public class StatusData
        {
            /// <summary>
            /// Chains to the private constructor. Fields not passed here keep their initialisers:
            /// the ZigBit flags are false and both versions are 0.0.0.
            /// </summary>
            public StatusData(HeadType eHeadType, long nPANId, bool bIsBatteryLow) : this()
            {
                HeadType = eHeadType;
                PANId = nPANId;
                IsBatteryLow = bIsBatteryLow;
            }


            /// <summary>
            /// Full form: sets the three basic fields through the shorter constructor, then the
            /// ZigBit, calibration, version and variant details.
            /// </summary>
            public StatusData(bool bIsCorrupt, HeadType eHeadType, long nPANId, bool bIsBatteryLow, bool bIsZigBitProgrammedOK,
                                DateTime stcCalibrationDate, Version clsSerialNetVer, Version clsBitCloudVer, HeadVariant eVariant)
                : this(eHeadType, nPANId, bIsBatteryLow)
            {
                IsZigBitCorrupted       = bIsCorrupt;
                IsZigBitProgrammedOK    = bIsZigBitProgrammedOK;
                CalibrationDate         = stcCalibrationDate;
                SerialNetVersion        = clsSerialNetVer;
                BitCloudVersion         = clsBitCloudVer;
                Variant                 = eVariant;
            }


            /// <summary>
            /// Private so StatusData can only be built through the public constructors, which both
            /// chain here.
            /// </summary>
            private StatusData()
            {
            }


            public HeadType HeadType
            {
                get { return m_eHeadType; }
                private set { m_eHeadType = value; }
            }

            public long PANId
            {
                get { return m_nPANId; }
                private set { m_nPANId = value; }
            }

            public bool IsZigBitCorrupted
            {
                get { return m_bIsZigBitCorrupt; }
                set { m_bIsZigBitCorrupt = value; }
            }

            public bool IsBatteryLow
            {
                get { return m_bIsBatteryLow; }
                private set { m_bIsBatteryLow = value; }
            }

            public bool IsZigBitProgrammedOK
            {
                get { return m_bIsZigBitProgrammedOK; }
                private set { m_bIsZigBitProgrammedOK = value; }
            }

            public DateTime CalibrationDate
            {
                get { return m_stcCalibrationDate; }
                private set { m_stcCalibrationDate = value; }
            }

            public Version SerialNetVersion
            {
                get { return m_clsSerialNetVer; }
                private set { m_clsSerialNetVer = value; }
            }

            public Version BitCloudVersion
            {
                get { return m_clsBitCloudVer; }
                private set { m_clsBitCloudVer = value; }
            }

            public HeadVariant Variant
            {
                get { return m_eHeadVariant; }
                set { m_eHeadVariant = value; }
            }


            private bool m_bIsBatteryLow;
            private bool m_bIsZigBitCorrupt;
            private bool m_bIsZigBitProgrammedOK;

            private HeadType m_eHeadType                = HeadType.eHEAD_UNKNOWN;
            /// <summary>
            /// -1 until a PAN id is supplied.
            /// </summary>
            private long m_nPANId                       = -1;
            /// <summary>
            /// Left at DateTime's default when the short constructor is used.
            /// </summary>
            private DateTime m_stcCalibrationDate;
            private Version m_clsSerialNetVer           = new Version(0, 0, 0);
            private Version m_clsBitCloudVer            = new Version(0, 0, 0);
            private HeadVariant m_eHeadVariant;
        }
        #endregion
        #endregion

        #region Abstract Protected
        /// <summary>
        /// Implemented by subclasses to read both temperatures in one call into the ref arguments.
        /// </summary>
        protected abstract OpCodes GetTemperatures(ref double rfInternal, ref double rfExternal);
        #endregion


        /// <summary>
        /// Per-head fields: designation starts unassigned, type unknown until a subclass calls
        /// SetTypeOfHead, and brightness at the maximum, 255.
        /// </summary>
        private HeadDesignation m_eDesignation      = HeadDesignation.eUNASSIGNED;
        private HeadType m_eType                    = HeadType.eHEAD_UNKNOWN;
        private int m_nLaserBrightness              = AlignmentHead.MaxLaserBrightness;
    }
    #endregion
}
