/*
 * Defines the command objects that drive alignment data acquisition. An abstract base holds the
 * requesting client's id and declares a command identifier. Four concrete commands each return a
 * constant Id, so Id and runtime type always agree. AcquireDataCommand carries a flag set of data
 * kinds to read, DoSwitchLasersCommand a laser switch state, and DoAutorangingCommand a distance
 * between heads. StopAcquisitionCommand carries only the client id.
 */
using System;

using CALNORA.RS.Calravel.Framework.DataAcquisition;


namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    // -------------------------------------------------------------------
    // Alignment Command
    // -------------------------------------------------------------------
    #region AlignmentCommand
	public abstract class AlignmentCommand : AcquisitionCommand
    {
		#region Public - Members

        /// <summary>
        /// Identifiers returned by the concrete commands' Id overrides; numbering starts at 0 for
        /// eDO_AUTORANGING and rises by one in declaration order.
        /// </summary>
        public enum CommandId
        {
			eDO_AUTORANGING = 0,
            eSWITCH_LASERS,
            eACQUIRE_DATA,
            eSTOP_ACQUISITION
        }

		#endregion
            
		#region Public - Properties

        /// <summary>
        /// Set once by the protected constructor; the private setter keeps it fixed for the
        /// command's lifetime.
        /// </summary>
        public int ClientId
        {
            get { return m_nClientId; }
            private set { m_nClientId = value; }
        }

        public abstract CommandId Id
        {
            get;
        }

        #endregion

        #region Public - Methods - Base Members

        /// <summary>
        /// Produces text such as "Id=eACQUIRE_DATA, Client Id=3", using the subclass's Id override.
        /// </summary>
        public override string ToString()
        {
            return String.Format("Id={0}, Client Id={1}", Id, ClientId);
        }

        #endregion

		#region Protected - Constructor

        protected AlignmentCommand(int nClientId)
        {
            ClientId = nClientId;
        }

		#endregion

		#region Private - Fields

        private int m_nClientId;

		#endregion
    }
	#endregion


    // -------------------------------------------------------------------
    // Acquire Data Command
    // -------------------------------------------------------------------
    #region AcquireDataCommand
    /// <summary>
    /// To request 1 or more pieces of data in a single command, 
    /// bitwise OR all the required pieces of data
    /// ie. Data.eCENTROID | Data.eINCLINOMETER
    /// </summary>
    public class AcquireDataCommand : AlignmentCommand
    {
        #region Public - Methods/Properties

        public AcquireDataCommand(int nClientId) : base (nClientId)
        {}


        /// <summary>
        /// Replaces the default request entirely rather than adding to it, so passing eTEMPERATURE
        /// alone requests only temperature.
        /// </summary>
        public AcquireDataCommand(Data eDataRequired, int nClientId) : this(nClientId)
        {
            DataRequested = eDataRequired;
        }


        /// <summary>
        /// True only when every bit in eData is set. With the default request (eCENTROID |
        /// eINCLINOMETER, value 6), asking for eCENTROID | eTEMPERATURE (10) gives 6 &amp; 10 = 2,
        /// not 10, so the result is false. Passing no flags (0) always yields true.
        /// </summary>
        public bool IsRequested(Data eData)
        {
            return ( ( DataRequested & eData ) == eData );
        }


        /// <summary>
        /// Bitwise OR, so adding a flag that is already present changes nothing.
        /// </summary>
        public void AddDataRequest(Data eData)
        {
            DataRequested |= eData;
        }


        /// <summary>
        /// Clears only the bits in eData; the other requested bits stay set.
        /// </summary>
        public void RemoveDataRequest(Data eData)
        {
            DataRequested &= ( ~eData );
        }


        public Data DataRequested
        {
            get { return m_eDataRequested; }
            set { m_eDataRequested = value; }
        }


        public override CommandId Id
        {
            get { return CommandId.eACQUIRE_DATA; }
        }

        #endregion
        
        #region Public - Types

        /// <summary>
        /// The values are distinct powers of two, so they combine with | and test with &amp;
        /// without overlapping.
        /// </summary>
        [Flags]
        public enum Data
        { 
            eDARK_FIELD     = 1, 
            eCENTROID       = 2, 
            eINCLINOMETER   = 4,
            eTEMPERATURE    = 8
        }

        #endregion

        #region Fields

        /// <summary>
        /// Without an explicit request, a command asks for centroid and inclinometer readings
        /// (value 6).
        /// </summary>
        private Data m_eDataRequested = Data.eCENTROID | Data.eINCLINOMETER;
        #endregion
    }
    #endregion


    // -------------------------------------------------------------------
    // Do Switch Lasers Command
    // -------------------------------------------------------------------
    #region DoSwitchLasersCommand
    public class DoSwitchLasersCommand : AlignmentCommand
    {
        #region Public - Methods & Properties

        public DoSwitchLasersCommand(int nClientId) : base(nClientId)
        {
        }


        public DoSwitchLasersCommand(SwitchState eSwitchState, int nClientId) : this(nClientId)
        {
            SwitchState = eSwitchState;
        }


        public override CommandId Id
        {
            get { return CommandId.eSWITCH_LASERS; }
        }


        public SwitchState SwitchState
        {
            get { return m_eSwitchState; }
            set { m_eSwitchState = value; }
        }

        #endregion

        /// <summary>
        /// Constructors that take only a client id leave the state at eOFF.
        /// </summary>
        private SwitchState m_eSwitchState = SwitchState.eOFF;
    }
    #endregion


    // -------------------------------------------------------------------
    // Stop Acquisition Command
    // -------------------------------------------------------------------
    #region StopAcquisitionCommand
    public class StopAcquisitionCommand : AlignmentCommand
    {
        public StopAcquisitionCommand(int nClientId) : base (nClientId)
        {}


        public override CommandId Id
        {
            get { return CommandId.eSTOP_ACQUISITION; }
        }
    }
    #endregion


    #region DoAutorangingCommand
    public class DoAutorangingCommand : AlignmentCommand
    {
        public DoAutorangingCommand(int nClientId) : base(nClientId)
        {}


		/// <summary>
		/// The one-argument constructor leaves DistanceBetweenHeads at 0.0, the default for an
		/// auto-property.
		/// </summary>
		public DoAutorangingCommand(double fDistBetweenHeads, int nClientId) : this(nClientId)
        {
            DistanceBetweenHeads = fDistBetweenHeads;
        }


        public override CommandId Id
        {
            get { return CommandId.eDO_AUTORANGING; }
        }


        public double DistanceBetweenHeads
        {
            get;
            set;
        }

    }
    #endregion
}
