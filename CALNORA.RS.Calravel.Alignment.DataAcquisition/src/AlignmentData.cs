/*
 * Holds the readings an alignment head returns for one acquisition: separate objects for a
 * centroid, an inclinometer angle and internal/external temperatures, each tagged with the head it
 * came from. CombinedData bundles one of each, plus the AcquireDataCommand.Data flags saying which
 * were actually read. HeadData keeps one CombinedData per head designation for a single acquire
 * command. When a second bundle arrives tagged with a head already taken, HeadData moves the
 * earlier bundle to the opposite head, so two bundles with the same tag end up one under each
 * head. The unit-aware ToString overrides format values through the UnitsManager singleton.
 */
using System;
using System.Collections.Generic;
using System.Text;

using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.DataAcquisition;


namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    // -------------------------------------------------------------------
    // Alignment Data
    // -------------------------------------------------------------------
    #region AlignmentData

	public abstract class AlignmentData
    {
		#region Public - Members

        /// <summary>
        /// Returned by each subclass's Id override; eCOMBINED marks a CombinedData bundle.
        /// </summary>
        public enum DataId
        {
            eCENTROID_VALUE = 0,
            eTEMPERATURES,
            eINCLINOMETER,
            eSENSOR_BUFFER,
            eCOMBINED
        }

		#endregion

		#region Public - Properties

        public abstract DataId Id
        {
            get;
        }

        /// <summary>
        /// The setter is internal so HeadData can re-tag a stored bundle when it flips its head.
        /// </summary>
        public HeadDesignation SourceHead
        {
            get { return m_eSourceHead; }
            internal set { m_eSourceHead = value; }
        }

		#endregion

		#region Public - Methods - Base Members

        /// <summary>
        /// Gives, for example, "CentroidData DataId:eCENTROID_VALUE".
        /// </summary>
        public override string ToString()
        {
            return String.Format("{0} DataId:{1}", GetType().Name, Id);
        }

		#endregion

		#region Constructor

        protected AlignmentData(HeadDesignation eSourceHead)
        {
            SourceHead = eSourceHead;
        }

		#endregion

		#region Private - Fields

        // Source of the data
        private HeadDesignation m_eSourceHead = HeadDesignation.eUNASSIGNED;

        #endregion		
	}
	#endregion
	
	
	// -------------------------------------------------------------------
    // Centroid Data
    // -------------------------------------------------------------------
    #region CentroidData
    public class CentroidData : AlignmentData
    {
        #region Public - Methods/Properties

        public CentroidData(HeadDesignation eSourceHead) : base(eSourceHead)
        {
        }

        /// <summary>
        /// Centroid value IN METERS.
        /// </summary>
        public double Centroid
        {
            get { return m_fCentroid; }
            set { m_fCentroid = value; }
        }

        /// <summary>
        /// Starts as NaN, so a reading whose peak was never assigned can be told apart from a real
        /// zero.
        /// </summary>
        public double Peak
        {
            get { return m_fPeak; }
            set { m_fPeak = value; }
        }

        public SensorState Sensor
        {
            get { return m_eSensorState; }
            set { m_eSensorState = value; }
        }

        public override DataId Id
        {
            get { return DataId.eCENTROID_VALUE; }
        }


        /// <summary>
        /// Gets the centroid value using the input distance units
        /// </summary>
        /// <param name="eUnits"></param>
        public double this[UnitsManager.Unit eUnits]
        {
            // Converts from the distance base unit to eUnits, so the stored Centroid is treated as
            // a base-unit value.
            get { return UnitsManager.Instance().Convert(Centroid, UnitsManager.Instance().GetBaseUnit(UnitsManager.MeasType.eDISTANCE), eUnits); }
        }


        public override string ToString()
        {
            // Display unit and precision come from the shared UnitsManager settings for general
            // distances.
            UnitsManager.Unit eDisplayUnit = UnitsManager.Instance().GetDisplayUnit(UnitsManager.MeasType.eDISTANCE, UnitsManager.MeasCategory.eGENERAL);
            // Starting value passed by reference; GetDisplayPrecision may replace it.
            int nDisplayPrecision          = 4;
            UnitsManager.Instance().GetDisplayPrecision(eDisplayUnit, ref nDisplayPrecision);

            // Rounds after conversion, then appends the unit string. With a precision of 2, a
            // converted value of 1.23456 prints as 1.23 followed by the unit's display text.
            return String.Format("{0}{1}", Math.Round(this[eDisplayUnit], nDisplayPrecision), UnitsManager.Instance().GetDisplayString(eDisplayUnit));
        }
		#endregion	
		
		#region Public - Types

        public enum SensorState
        { 
            eUNKNOWN = 0, 
            eOK, 
            eSATURATED,
            eLASER_TOO_DIM
        }

		#endregion

        #region Fields

        private double m_fCentroid          = 0;
        private double m_fPeak              = double.NaN;
        /// <summary>
        /// The state stays eUNKNOWN until the producer of the reading assigns one.
        /// </summary>
        private SensorState m_eSensorState  = SensorState.eUNKNOWN;

        #endregion
    }
    #endregion
    
    
    // -------------------------------------------------------------------
    // Combined Data - for Centroid, Temperature and inclinometer readings
    // -------------------------------------------------------------------
    #region CombinedData
    public class CombinedData : AlignmentData
    {
        #region Public - Methods/Properties

        public CombinedData(HeadDesignation eSourceHead) : base(eSourceHead)
        {}


        /// <summary>
        /// Takes the three readings in a different order than they are stored, inclinometer first;
        /// any of them may be null, and ToString reports null ones.
        /// </summary>
        public CombinedData(HeadDesignation eSourceHead,
                            InclinometerData clsInclinometer,
                            CentroidData clsCentroid,
                            TemperatureData clsTemperatures,
                            AcquireDataCommand.Data eDataRead)
            : this(eSourceHead)
        {
            Centroid = clsCentroid;
            Inclinometer = clsInclinometer;
            Temperatures = clsTemperatures;
            DataRead = eDataRead;
        }


        public InclinometerData Inclinometer
        {
            get;set;
        }


        public CentroidData Centroid
        {
            get;set;
        }


        public TemperatureData Temperatures
        {
            get;set;
        }


        /// <summary>
        /// Records which parts were actually read. With the one-argument constructor it stays 0, so
        /// WasDataRead returns false for any non-zero flag.
        /// </summary>
        public AcquireDataCommand.Data DataRead
        {
            get;set;
        }


        /// <summary>
        /// Same all-bits test as AcquireDataCommand.IsRequested: every flag in eData must be
        /// present in DataRead.
        /// </summary>
        public bool WasDataRead(AcquireDataCommand.Data eData)
        {
            return ((DataRead & eData) == eData);
        }


        public override DataId Id
        {
            get { return DataId.eCOMBINED; }
        }

        #endregion

        #region Methods - Base

        /// <summary>
        /// Lists which parts are present by type name only, e.g. "CombinedData(InclinometerData,
        /// null, TemperatureData)" when no centroid is attached; no reading values are printed.
        /// </summary>
        public override string ToString()
        {
            return String.Format("{0}({1}, {2}, {3})", GetType().Name, 
                                                        Inclinometer == null ? "null" : typeof(InclinometerData).Name, 
                                                        Centroid == null ? "null" : typeof(CentroidData).Name, 
                                                        Temperatures == null ? "null" : typeof(TemperatureData).Name);
        }

        #endregion
    }
    #endregion
    
    
    // -------------------------------------------------------------------
    // Head Data
    // -------------------------------------------------------------------
    #region HeadData
    public class HeadData : AcquisitionData
    {
        #region Public Methods

        /// <summary>
        /// The acquire command is handed to the AcquisitionData base; the head map starts empty.
        /// </summary>
        public HeadData(AcquireDataCommand cmdAcquire) : base(cmdAcquire)
        { }


        /// <summary>
        /// Returns null when nothing is stored for eHead, since TryGetValue leaves the out value at
        /// its default.
        /// </summary>
        public CombinedData GetData(HeadDesignation eHead)
        {
            CombinedData clsData;
            m_mapHeadData.TryGetValue(eHead, out clsData);
            return clsData;
        }


        /// <summary>
        /// Stores a bundle under its SourceHead; null input is logged and ignored.
        /// </summary>
        public void AddData(CombinedData clsData)
        {
            if (clsData == null)
            {
                Log.Instance().Err("HeadData: Invalid data object");
                return;
            }

            // Any existing source head that conflicts with the new one will be flipped
            if (m_mapHeadData.ContainsKey(clsData.SourceHead))
            {
                // Worked case: a moveable bundle is stored, then another tagged moveable arrives.
                // The first is re-tagged stationary and stored there, replacing any stationary
                // entry, and the new one then takes the moveable slot. For eUNASSIGNED the
                // opposing head is also eUNASSIGNED, so the earlier bundle is simply replaced.
                HeadDesignation eOpposingHead = GetOpposingHead(clsData.SourceHead);
                CombinedData clsExistingData = m_mapHeadData[clsData.SourceHead];
                // The re-tag changes the stored object itself, so any caller already holding it
                // sees the new SourceHead.
                clsExistingData.SourceHead = eOpposingHead;
                m_mapHeadData[eOpposingHead] = clsExistingData;
            }

            // Runs after the flip so the new bundle overwrites the slot the old one has just
            // vacated.
            m_mapHeadData[clsData.SourceHead] = clsData;
        }

        #endregion

        #region Private Helper Methods

        /// <summary>
        /// Maps stationary and moveable to each other; any other value maps to eUNASSIGNED.
        /// </summary>
        private HeadDesignation GetOpposingHead(HeadDesignation eHead)
        {
            HeadDesignation eOpposingHead;

            switch (eHead)
            {
                case HeadDesignation.eSTATIONARY:
                    eOpposingHead = HeadDesignation.eMOVEABLE;
                    break;

                case HeadDesignation.eMOVEABLE:
                    eOpposingHead = HeadDesignation.eSTATIONARY;
                    break;

                case HeadDesignation.eUNASSIGNED:
                default:
                    eOpposingHead = HeadDesignation.eUNASSIGNED;
                    break;
            }
            return eOpposingHead;
        }

        #endregion

        #region Private Fields

        /// <summary>
        /// Each head's data is stored in this map
        /// </summary>
        private Dictionary<HeadDesignation, CombinedData> m_mapHeadData = new Dictionary<HeadDesignation, CombinedData>();

        #endregion
    }
    #endregion
    
    
    // -------------------------------------------------------------------
    // Inclinometer Data
    // -------------------------------------------------------------------
    #region InclinometerData
	
    public class InclinometerData : AlignmentData
    {
        #region Public - Methods/Properties

        public InclinometerData(HeadDesignation eSourceHead)
            : base(eSourceHead)
        {
        }


        public override DataId Id
        {
            get { return DataId.eINCLINOMETER; }
        }

        public double Angle
        {
            get { return m_fAngle; }
            set { m_fAngle = value; }
        }


        /// <summary>
        /// Prints the raw stored angle with no unit conversion or rounding.
        /// </summary>
        public override string ToString()
        {
            return m_fAngle.ToString();
        }
        #endregion

        #region Fields
		
        private double m_fAngle = 0.0;


        #endregion
	}
	#endregion
	
	
	// -------------------------------------------------------------------
	// Temperature Data
    // -------------------------------------------------------------------
    #region TemperatureData
    public class TemperatureData : AlignmentData
    {
        #region Public - Methods/Properties

        public TemperatureData(HeadDesignation eSourceHead) : base (eSourceHead)
        {}


        public double Internal
        {
            get { return m_fInternalTemp; }
            set { m_fInternalTemp = value; }
        }


        public double External
        {
            get { return m_fExternalTemp; }
            set { m_fExternalTemp = value; }
        }



        public override DataId Id
        {
            get { return DataId.eTEMPERATURES; }
        }


        /// <summary>
        /// Converts both base-unit temperatures to the display temperature unit and rounds them to
        /// the display precision, which starts at 1 unless GetDisplayPrecision replaces it.
        /// </summary>
        public override string ToString()
        {
            UnitsManager clsUnitsMgr       = UnitsManager.Instance();
            const UnitsManager.MeasType eMeasType   = UnitsManager.MeasType.eTEMPERATURE;

            UnitsManager.Unit eDisplayUnit = UnitsManager.Instance().GetDisplayUnit( eMeasType );
            int nDisplayPrecision          = 1;
            UnitsManager.Instance().GetDisplayPrecision( eDisplayUnit, ref nDisplayPrecision );

			// The unit string is argument 0 and follows each value, giving text like
			// "Internal:21.5°C External:19.3°C" if the display string were °C.
			return String.Format( "Internal:{1}{0} External:{2}{0}",
						UnitsManager.Instance().GetDisplayString( eDisplayUnit ), //0
                        Math.Round( clsUnitsMgr.ConvertBaseToDisplay( Internal, eMeasType),
										nDisplayPrecision ), //1
                        Math.Round( clsUnitsMgr.ConvertBaseToDisplay( External, eMeasType),
										nDisplayPrecision ) ); //2
		}
        #endregion

        #region Fields

        /// <summary>
        /// Both temperatures start at 0.0 in base units until set.
        /// </summary>
        private double m_fInternalTemp = 0.0;
        private double m_fExternalTemp = 0.0;

        #endregion
    }
    #endregion
}
