/*
 * Reads any requested mix of dark field, inclinometer, centroid and temperature data from one head
 * and returns it as a single CombinedData. On physical heads Head is the sensor and its partner
 * supplies the laser. A centroid request uses one combined reading that also yields inclinometer
 * data, and its peak is graded against the sensor's PeakRange as set during autoranging. Steps run
 * in a fixed order, and the first failure ends the command with the response left untouched.
 */
using System;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Maths;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// functor class for the combined read command
    /// </summary>
    internal class ReadCombinedFunc : CmdFunc
    {
        #region ctors, etc

        /// <summary>
        /// Constructor for this command will validate the command object
        /// </summary>
        public ReadCombinedFunc(AcquireDataCommand clsCommand, AcquisitionEvent.EventHandler fncClientEvent)
            : base(clsCommand, fncClientEvent)
        {}

        #endregion

        #region Protected

        /// <summary>
        /// Reads each requested part in the order inclinometer, centroid, temperature and stops at
        /// the first failure. Parts not requested stay null and reach CombinedData as null.
        /// </summary>
        protected override OpCodes ExecuteCommandOnSimulator(ref AlignmentData rclsResponseData)
        {
            OpCodes eOpCode;
            var clsHead = AlignmentHeadsManager.Instance().GetPairedHead(Head) as SimulatedHead;

            if (null == clsHead)
            {
                Log.Instance().Err("Simulated head {0} not available", Head);
                eOpCode = OpCodes.eNO_HEAD;
            }
            else
            {
                // Head is checked before the command type, so a missing head reports eNO_HEAD even
                // when the command is also of the wrong type.
                var clsCmd = Command as AcquireDataCommand;
                if (null == clsCmd)
                {
                    Log.Instance().Err("No command object for read combined");
                    eOpCode = OpCodes.eINTERNAL_ERROR;
                }
                else
                {
                    eOpCode = OpCodes.eSUCCESS;
                    AlignmentData clsInclinometerData = null;
                    AlignmentData clsCentroidData = null;
                    AlignmentData clsTemperatureData = null;

                    if (clsCmd.IsRequested(AcquireDataCommand.Data.eINCLINOMETER))
                    {
                        eOpCode = clsHead.DoReadInclinometer(ref clsInclinometerData);
                    }

                    if (OpCodes.eSUCCESS == eOpCode && clsCmd.IsRequested(AcquireDataCommand.Data.eCENTROID))
                    {
                        eOpCode = clsHead.DoReadCentroidValue(ref clsCentroidData);
                    }

                    if (OpCodes.eSUCCESS == eOpCode && clsCmd.IsRequested(AcquireDataCommand.Data.eTEMPERATURE))
                    {
                        eOpCode = clsHead.DoReadTemperatures(ref clsTemperatureData);
                    }

                    if (OpCodes.eSUCCESS == eOpCode)
                    {
                        rclsResponseData = new CombinedData(clsHead.Designation, 
                                                            clsInclinometerData as InclinometerData, 
                                                            clsCentroidData as CentroidData,
                                                            clsTemperatureData as TemperatureData, 
                                                            clsCmd.DataRequested);
                    }
                }
            }
            return eOpCode;
        }

        /// <summary>
        /// Only this path measures a dark field; the simulator path ignores eDARK_FIELD.
        /// </summary>
        protected override OpCodes ExecuteCmdOnPhysicalHead(ref AlignmentData rclsResponseData)
        {
            OpCodes eOpCode;
            var clsCmd = Command as AcquireDataCommand;

            if (null == clsCmd)
            {
                Log.Instance().Err("No valid command params for combined read command");
                eOpCode = OpCodes.eINTERNAL_ERROR;
            }
            else
            {
                if (false == GetHeads())
                {
                    eOpCode = OpCodes.eNO_HEAD;
                }
                else
                {
                    eOpCode = OpCodes.eSUCCESS;

                    // Switching the laser off first keeps laser light out of the dark field; a
                    // failure here ends the command before any data is read.
                    if (clsCmd.IsRequested(AcquireDataCommand.Data.eDARK_FIELD))
                    {
                        eOpCode = m_headLaser.SwitchLaser(SwitchState.eOFF);

                        if (OpCodes.eSUCCESS == eOpCode)
                        {
                            eOpCode = m_headSensor.MeasureDarkField();
                        }
                    }

                    if (OpCodes.eSUCCESS == eOpCode)
                    {
                        // Created with the sensor's designation and returned only after every
                        // requested part has succeeded.
                        CombinedData clsCombinedReadData = new CombinedData(m_headSensor.Designation);

                        // The combined reading always fills the inclinometer; it is dropped again
                        // when the inclinometer was not requested, so Inclinometer is set only
                        // when asked for.
                        if (clsCmd.IsRequested(AcquireDataCommand.Data.eCENTROID))
                        {
                            //Do Combined Read
                            eOpCode = DoCombinedRead(clsCombinedReadData);
                            if (!clsCmd.IsRequested(AcquireDataCommand.Data.eINCLINOMETER))
                            {
                                clsCombinedReadData.Inclinometer = null;
                            }
                        }
                        else if (clsCmd.IsRequested(AcquireDataCommand.Data.eINCLINOMETER))
                        {
                            //If no Combined Read then get Inclinometer data
                            eOpCode = GetInclinometer(clsCombinedReadData);
                        }

                        // Temperature is read only after the centroid or inclinometer step
                        // succeeded, and rclsResponseData is assigned only when every requested
                        // step succeeded.
                        if (OpCodes.eSUCCESS == eOpCode)
                        {
                            if (clsCmd.IsRequested(AcquireDataCommand.Data.eTEMPERATURE))
                            {
                                eOpCode = GetTemperature(clsCombinedReadData);
                            }

                            if (OpCodes.eSUCCESS == eOpCode)
                            {
                                // DataRead records what was requested, not which parts the sensor
                                // supplied.
                                clsCombinedReadData.DataRead = clsCmd.DataRequested;
                                rclsResponseData = clsCombinedReadData;
                            }
                        }
                    }
                }
            }

            return eOpCode;
        }

        /// <summary>
        /// Maps the PeakRange check to a sensor state: inside gives eOK, above gives eSATURATED,
        /// below gives eLASER_TOO_DIM. With PeakRange 400–1050, a peak of 1200 gives eSATURATED and
        /// 300 gives eLASER_TOO_DIM. Neither fails the read; the state is stored with the centroid.
        /// </summary>
        private static CentroidData.SensorState ValidatePeakReading(PhysicalHead clsHead, int nPeak)
        {
            CentroidData.SensorState eSensorState;

            var eRangeValidation = clsHead.PeakRange.InRange(nPeak);

            switch (eRangeValidation)
            {
                case RangeValidation.eVALID:

                    eSensorState = CentroidData.SensorState.eOK;

                    break;

                case RangeValidation.eOVER:

                    Log.Instance().Warn("ReadCombinedFunc: Peak value={0} higher than saturation level={1}", 
                                        nPeak, 
                                        clsHead.PeakRange.Max);
                    eSensorState = CentroidData.SensorState.eSATURATED;

                    break;

                case RangeValidation.eUNDER:

                    eSensorState = CentroidData.SensorState.eLASER_TOO_DIM;

                    break;

                default:

                    // Only an unrecognised validation value lands here, and DoCombinedRead turns
                    // the resulting eUNKNOWN into eINTERNAL_ERROR.
                    Log.Instance().Err("ReadCombinedFunc: Invalid range validation value {0}", eRangeValidation);
                    eSensorState = CentroidData.SensorState.eUNKNOWN;
                    break;
            }

            return eSensorState;
        }

        #endregion

        #region Private

        /// <summary>
        /// Roles are the reverse of AutorangingFunc.GetHeads: Head is the sensor being read and the
        /// other head of the pair carries the laser. Each missing or non-PhysicalHead side is
        /// logged separately before false is returned.
        /// </summary>
        private bool GetHeads()
        {
            var eOtherHeadType = (HeadType.eHEAD_A == Head) ? HeadType.eHEAD_B : HeadType.eHEAD_A;

            var clsHeadMgr = AlignmentHeadsManager.Instance();

            m_headSensor = clsHeadMgr.GetPairedHead(Head) as PhysicalHead;

            m_headLaser = clsHeadMgr.GetPairedHead(eOtherHeadType) as PhysicalHead ;

            if (null == m_headLaser)
            {
                Log.Instance().Err("ReadCombinedFunc::GetHeads - Head {0} not available", eOtherHeadType);
            }

            if (null == m_headSensor)
            {
                Log.Instance().Err("ReadCombinedFunc::GetHeads - Head {0} not available", Head);
            }

            return null != m_headLaser && null != m_headSensor;
        }

        /// <summary>
        /// Inclinometer-only path, used when no centroid is requested; clsData changes only on
        /// success.
        /// </summary>
        private OpCodes GetInclinometer(CombinedData clsData)
        {
            var clsInclinometerData = new InclinometerData(m_headSensor.Designation);

            var eOpCode = m_headSensor.GetInclinometerReadings(clsInclinometerData);

            if (OpCodes.eSUCCESS == eOpCode)
            {
                clsData.Inclinometer = clsInclinometerData;
            }

            return eOpCode;
        }

        /// <summary>
        /// Stores temperatures only on success and leaves clsData.Temperatures unchanged otherwise.
        /// </summary>
        private OpCodes GetTemperature(CombinedData clsData)
        {
            var clsTemperature = new TemperatureData(m_headSensor.Designation);

            var eOpCode = m_headSensor.GetTemperatureReadings(clsTemperature);

            if (OpCodes.eSUCCESS == eOpCode)
            {
                clsData.Temperatures = clsTemperature;
            }

            return eOpCode;
        }

        /// <summary>
        /// Switches the laser on without a brightness argument, then takes inclinometer, centroid
        /// and peak from one sensor reading. Both results are stored only after the peak has been
        /// graded.
        /// </summary>
        private OpCodes DoCombinedRead(CombinedData clsData)
        {
            OpCodes eOpCode;

            eOpCode = m_headLaser.SwitchLaser(SwitchState.eON);

            if (OpCodes.eSUCCESS == eOpCode)
            {
                var clsInclinometerData = new InclinometerData(m_headSensor.Designation);
                var clsCentroidData = new CentroidData(m_headSensor.Designation);

                var nPeak = 0;

                // nPeak comes from the same reading and is used only to grade the sensor state.
                eOpCode = m_headSensor.GetCombinedReadings(clsInclinometerData, clsCentroidData, ref nPeak);

                if (OpCodes.eSUCCESS == eOpCode)
                {
                    clsCentroidData.Sensor = ValidatePeakReading(m_headSensor, nPeak);

                    if (CentroidData.SensorState.eUNKNOWN == clsCentroidData.Sensor)
                    {
                        eOpCode = OpCodes.eINTERNAL_ERROR;
                    }
                    else
                    {
                        clsData.Inclinometer = clsInclinometerData;
                        clsData.Centroid = clsCentroidData;
                    }
                }
            }

            return eOpCode;
        }

        #endregion

        #region Members

        /// <summary>
        /// Set by GetHeads on each physical execution: m_headLaser is the partner of Head and
        /// m_headSensor is Head itself.
        /// </summary>
        private PhysicalHead m_headLaser;
        private PhysicalHead m_headSensor;

        #endregion

        //end class ReadCombinedFunc
    }
}
