using System;
using System.Threading;
using CALNORA.RS.Calravel.Framework.Utilities;
using CALNORA.RS.Calravel.Framework.DataAcquisition;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// State where alignment acquisition is in progress
    /// </summary>
    class AcquiringState : CommandExecuteState, IDisposable
    {
        #region OPERATIONS
        /// <summary>
        /// Do acquisition
        /// </summary>
        void AcquireData()
        {
            // Load command parameters
            AcquireDataCommand clsCommand = Command as AcquireDataCommand;
            if (clsCommand == null)
            {
                OnError(OpCodes.eINTERNAL_ERROR, "Invalid command object for data aqcuisition");
            }
            else
            {
                // Go into acquisition loop and push results through to client when acquired
                ReadCombinedFunc clsCmdFunc = new ReadCombinedFunc(clsCommand, PostClientEvent);
                AlignmentHeadsManager clsHeadsManager = AlignmentHeadsManager.Instance();
                while (false == m_clsStopAcqEvent.WaitOne(0, false))
                {
                    // Get the head data    
                    CombinedData clsStationaryData, clsMoveableData;
                    if (GetData(clsCommand, clsCmdFunc, clsHeadsManager.GetAssociatedHeadType(HeadDesignation.eSTATIONARY), out clsStationaryData) &&
                        (false == m_clsStopAcqEvent.WaitOne(0, false)) &&
                        GetData(clsCommand, clsCmdFunc, clsHeadsManager.GetAssociatedHeadType(HeadDesignation.eMOVEABLE), out clsMoveableData))
                    {
                        // Construct head data
                        HeadData clsHeadData = new HeadData(clsCommand);
                        clsHeadData.AddData(clsStationaryData);
                        clsHeadData.AddData(clsMoveableData);
                        PostClientEvent(new CommandResponseEvent<OpCodes>(OpCodes.eSUCCESS, clsCommand, clsHeadData));
                    }
                    else
                    {
                        // Stop loop on any error
                        break;
                    }
                }
            }
            // Signal that we have stopped
            m_clsAcqStoppedEvent.Set();
        }
        /// <summary>
        /// Read combined data of comp + tilt + status + temp for one head
        /// </summary>
        /// <param name="cmdAcquire">Command acquistion parameters (not used)</param>
        /// <param name="clsCmdFunc">Helper read command</param>
        /// <param name="eHead">Head to acquire from</param>
        /// <param name="rclsData">OUT - Acquired data</param>
        /// <returns>TRUE on success</returns>
        bool GetData(AcquireDataCommand cmdAcquire, ReadCombinedFunc clsCmdFunc, HeadType eHead, out CombinedData rclsData)
        {
            // Read from the specified head
            clsCmdFunc.Head = eHead;
            AlignmentData clsData = null;
            OpCodes eOpCodes = clsCmdFunc.ExecuteCommand(ref clsData);

            // Check command worked
            if (eOpCodes != OpCodes.eSUCCESS)
            {
                rclsData = null;
                // Failed - this state ends
                OnError(eOpCodes, string.Format("Failed to read data from {0}", eHead));
            }
            // Check for expected return data type
            else if (!(clsData is CombinedData))
            {
                rclsData = null;
                OnError(OpCodes.eINTERNAL_ERROR, string.Format("Invalid data object returned for {0}", eHead));
            }
            else
            {
                // Cast to required type for return                
                rclsData = clsData as CombinedData;
            }

            return (rclsData != null);
        }
        /// <summary>
        /// Stop any acquisition and change to another specified state
        /// </summary>
        /// <param name="clsNextState">State to change to after acquisition is stopped</param>
        /// <returns>TRUE on success</returns>
        bool StopAcquisition(Type clsNextState)
        {
            bool bStopped = StopAcquisition();
            if (bStopped)
            {
                ChangeState(clsNextState);
            }
            return (bStopped);
        }
        /// <summary>
        /// Stop any acquisition
        /// </summary>
        /// <returns>TRUE on success</returns>
        bool StopAcquisition()
        {
            // If we have an acquisition thread
            bool bStopped;
            if (m_clsAcqThread != null)
            {
                // Stop it and wait for exit                
                m_clsStopAcqEvent.Set();
                if (false == m_clsAcqStoppedEvent.WaitOne(120 * 1000, false))
                {
                    bStopped = false;
                    m_clsAcqThread.Abort();
                    OnError(OpCodes.eINTERNAL_ERROR, "Failed to stop background acquisition thread");  // Will switch us to error state
                }
                else
                {
                    bStopped = true;
                    m_clsAcqThread = null;
                }
            }
            else
            {
                // Nothing to stop
                bStopped = true;
            }
            return (bStopped);
        }
        #endregion
        #region PROPERTIES
        /// <summary>
        /// Get state unique id
        /// </summary>
        public override AcqState Id
        {
            get { return (AcqState.eACQUIRING); }
        }
        #endregion
        #region DATA
        AutoResetEvent m_clsStopAcqEvent = new AutoResetEvent(false);
        AutoResetEvent m_clsAcqStoppedEvent = new AutoResetEvent(false);
        Thread m_clsAcqThread;
        #endregion
        #region CONSTRUCTORS
        /// <summary>
        /// Minimal constructor
        /// </summary>
        /// <param name="fncClientEvent">Call back to be used when raising client events</param>
        /// <param name="fncSMEvent">Call back to be used when raising state machine events</param>
        /// <param name="fncCreateState">Call back used to instantiate new states</param>
        /// <param name="fncSetNextState">Call back used to change the current state to a new state</param>
        public AcquiringState(AcquisitionEvent.EventHandler fncClientEvent, AcquisitionEvent.EventHandler fncSMEvent, CreateStateHandler fncCreateState, SetNextStateHandler fncChangeState) :
            base(fncClientEvent, fncSMEvent, fncCreateState, fncChangeState)
        {
        }
        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            // Stop any active acquisition process
            StopAcquisition();
            m_clsStopAcqEvent.Close();
            m_clsAcqStoppedEvent.Close();
        }
        #endregion
        #region AcquisitionState OVERRIDES
        #region OVERRIDE OPERATIONS
        // Event pulse entry point
        /// <summary>
        /// Wait for incoming client commands and background thread data
        /// </summary>
        /// <param name="evtAcq">Event to be processed</param>
        public override void Pulse(AcquisitionEvent evtAcq)
        {
            // Event we are interested in?
            if (evtAcq is ReinitEvent)
            {
                StopAcquisition(typeof(InitialiseState));
            }
            else if (evtAcq is CommandEvent)
            {
                CommandEvent evtCommand = evtAcq as CommandEvent;
                if (evtCommand.Command is StopAcquisitionCommand)
                {
                    if (StopAcquisition(typeof(IdleState)))
                    {
                        // Acknowledge the command
                        PostClientEvent(new CommandResponseEvent<OpCodes>(OpCodes.eSUCCESS, evtCommand.Command));
                    }
                    else
                    {
                        // Error acknowledge the command
                        PostClientEvent(new CommandResponseEvent<OpCodes>(OpCodes.eINTERNAL_ERROR, evtCommand.Command));
                    }
                }
            }
            else
            {
                if (m_clsAcqThread == null)
                {
                    // Create the acquisition thread once if not created
                    m_clsAcqThread = new Thread(AcquireData);
                    m_clsAcqThread.Name = "AcquiringState acquisition thread";
                    m_clsAcqThread.IsBackground = true;
                    m_clsAcqThread.Start();
                }
            }
        }
        /// <summary>
        /// Does this state care about a particular event
        /// </summary>
        /// <param name="evtAcq"></param>
        /// <returns></returns>
        public override bool WillConsumeEvent(AcquisitionEvent evtAcq)
        {
            bool bInterested;
            if (evtAcq is ReinitEvent)
            {
                bInterested = true;
            }
            else if (evtAcq is CommandEvent)
            {
                CommandEvent clsCmdEvent = evtAcq as CommandEvent;
                bInterested = (clsCmdEvent.Command is StopAcquisitionCommand);
            }
            else
            {
                bInterested = false;
            }
            return (bInterested);
        }
        #endregion
        #endregion
    }
}
