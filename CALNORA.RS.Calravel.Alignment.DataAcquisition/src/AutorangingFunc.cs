/*
 * Sets the laser brightness of one alignment head so that the opposite head's sensor sees a peak
 * inside a target band, then marks the head as autoranged for the commanded distance.
 * ExecuteCmdOnPhysicalHead takes Head as the laser and its partner as the sensor through GetHeads.
 * InitForAutoranging then prepares the sensor and writes the target band into m_stcPeakBand, which
 * SetAutorangedBrightness reads while it steps the brightness. m_clsCmd must be set by an Execute
 * method before the helpers that read the command distance run. The simulator path only records
 * the flag and the distance.
 */
using System;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Maths;
using CALNORA.RS.Calravel.Framework.Utilities;


namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// functor class for the autoranging command
    /// </summary>
    internal class AutorangingFunc: CmdFunc
    {
        #region ctors, etc

        /// <summary>
        /// Constructor for this command will validate the command object and initialize the command process chain
        /// </summary>
        public AutorangingFunc(DoAutorangingCommand clsCommand, AcquisitionEvent.EventHandler fncClientEvent)
            : base(clsCommand, fncClientEvent)
        {
        }

        #endregion

        #region Protected

        /// <summary>
        /// Marks the simulated paired head as autoranged at the commanded distance; no brightness
        /// is chosen, nothing is measured and the response data is left untouched. The head is
        /// checked before the command type.
        /// </summary>
        protected override OpCodes ExecuteCommandOnSimulator(ref AlignmentData rclsResponseData)
        {
            OpCodes eOpCode;
            var clsHead = AlignmentHeadsManager.Instance().GetPairedHead(Head);

            if (null == clsHead)
            {
                Log.Instance().Err("Simulated head {0} not available", Head);
                eOpCode = OpCodes.eNO_HEAD;
            }
            else
            {
                m_clsCmd = Command as DoAutorangingCommand;
                if (null == m_clsCmd)
                {
                    Log.Instance().Err("No command object for autoranging");
                    eOpCode = OpCodes.eINTERNAL_ERROR;
                }
                else
                {
                    clsHead.AutorangedDistance = m_clsCmd.DistanceBetweenHeads;
                    clsHead.IsAutoranged = true;

                    eOpCode = OpCodes.eSUCCESS;
                }
            }
            return eOpCode;
        }

        /// <summary>
        /// Returns the first failing status from this chain: command type check, head lookup,
        /// sensor preparation, then either the far-distance shortcut or the table value refined by
        /// the closed loop. IsAutoranged is set only on success paths, through OnSuccess.
        /// </summary>
        protected override OpCodes ExecuteCmdOnPhysicalHead(ref AlignmentData rclsResponseData)
        {
            // GetExposureMode, GetSaturationLevel and OnSuccess all read DistanceBetweenHeads from
            // this field, so it must be set before InitForAutoranging runs.
            m_clsCmd = Command as DoAutorangingCommand;
            OpCodes eOpCode;

            if (null == m_clsCmd)
            {
                Log.Instance().Err("No command object for autoranging");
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
                    Log.Instance().Info("Autoranging head {0}", m_headLaser.GetTypeOfHead());

                    // Reuses the stored LaserBrightness without measuring. OnSuccess still
                    // overwrites AutorangedDistance with this command's distance, even if the head
                    // was ranged at another one.
                    if (m_headLaser.IsAutoranged)
                    {
                        Log.Instance().Info("Autoranged Already: Head:{0}, Laser Brightness:{1}", m_headLaser.GetHeadLabel(), m_headLaser.LaserBrightness);

                        OnSuccess();

                        eOpCode = OpCodes.eSUCCESS;
                    }
                    else
                    {
                        // Runs before the distance check, so exposure mode, dark field and the
                        // sensor's PeakRange are refreshed even when brightness is simply set to
                        // maximum.
                        eOpCode = InitForAutoranging();

                        if (OpCodes.eSUCCESS == eOpCode)
                        {
                            var clsUnits = UnitsManager.Instance();

                            // MaxAutorangeDistance is held in millimetres and converted to base
                            // units for the comparison with DistanceBetweenHeads.
                            // GetSaturationLevel repeats this test, so at or beyond this distance
                            // it returns a fixed level instead of measuring.
                            var dMaxAutorangeDist = clsUnits.ToBase(AlignmentHead.MaxAutorangeDistance, UnitsManager.Unit.eMM);
                            var dDistance = m_clsCmd.DistanceBetweenHeads;

                            // Check Distance against MaxAutorangeDistance
                            if (dDistance >= dMaxAutorangeDist)
                            {
                                // Just Set Autorange Brightness to Max
                                // Rational, when the distance >= MaxAutorangeDistance, we are guaranteed
                                // to get optimum readings with max laser brightness. 

                                m_headLaser.LaserBrightness = AlignmentHead.MaxLaserBrightness;

                                OnSuccess();
                            }
                            else
                            {
                                // Get Autorange Laser Brightness Candidate from the Table.
                                int nLaserBrightness = AlignmentHead.LaserBrightnessTable.GetLaserBrightness(dDistance);

                                Log.Instance().Info("Set Laser Brightness From Table @{0}mm = {1}",
                                                    clsUnits.FromBase(dDistance, UnitsManager.Unit.eMM),
                                                    nLaserBrightness);

                                // Align and Confirm this Laser Brightness.
                                eOpCode = SetAutorangedBrightness(nLaserBrightness);

                                // Any other code from the loop (timeout, too dim, saturated or a
                                // device error) is returned as it is, and the head is not marked
                                // autoranged.
                                if (OpCodes.eSUCCESS == eOpCode)
                                {
                                    Log.Instance().Info("Autorange Complete: Head:{0}, Laser Brightness:{1}", m_headLaser.GetHeadLabel(), m_headLaser.LaserBrightness);

                                    OnSuccess();
                                }
                            }
                        }
                    }
                }
            }

            return eOpCode;
        }

        #endregion

        #region Private

        /// <summary>
        /// Steps run in a fixed order and stop at the first failure. MeasureDarkField switches the
        /// laser off, and SetPeakRange then reads its ambient peak while the laser is still off.
        /// Moving SetPeakRange earlier would take the ambient reading in whatever laser state was
        /// left before.
        /// </summary>
        private OpCodes InitForAutoranging()
        {
            var eOpCode = SetExposureMode();

            if (OpCodes.eSUCCESS == eOpCode)
            {
                eOpCode = m_headSensor.SetThresholdPercent();

                if (OpCodes.eSUCCESS == eOpCode)
                {
                    eOpCode = m_headSensor.SwitchDarkFieldSubtraction(SwitchState.eON);

                    if (OpCodes.eSUCCESS == eOpCode)
                    {
                        eOpCode = MeasureDarkField();

                        if (OpCodes.eSUCCESS == eOpCode)
                        {
                            eOpCode = SetPeakRange();
                        }
                    }
                }
            }
      
            return eOpCode;
        }

        /// <summary>
        /// Align and Confirm the LaserBtrightness setting
        /// </summary>
        private OpCodes SetAutorangedBrightness(int nLaserBrightness)
        {
            // Two step sizes: this one raises the brightness and nBrightnessDeltaDecreasing lowers
            // it. Repeating the same result grows that direction's step by one, and each result
            // shrinks the opposite step toward 1. Example, with MaxLaserBrightness well above
            // these values and both steps at 2 after a pass that was not UNDER: UNDER at 40 gives
            // 42 and a lowering step of 1; UNDER again gives 44 and a raising step of 3; OVER then
            // gives 43 and a raising step of 2.
            int nBrightnessDelta = 2;

            int nBrightnessDeltaDecreasing = nBrightnessDelta;



            OpCodes eOpCode = OpCodes.eINTERNAL_ERROR;
            bool bRangingAutoranged = true;
            System.Diagnostics.Stopwatch clsWatchTimeout = new System.Diagnostics.Stopwatch();
            clsWatchTimeout.Start();

            // Lets the switch detect two UNDER or two OVER results in a row; it starts as the
            // enum's zero value.
            RangeValidation eRangeValidationPrevious = 0;

            // Each pass switches the laser on at the current brightness, reads the sensor peak,
            // grades it against m_stcPeakBand and switches the laser off again. The loop ends on a
            // valid peak, a brightness limit, a device error or the timeout.
            while (bRangingAutoranged)
            {

                // The 30000 ms limit is checked only at the top of a pass, so a slow pass already
                // running finishes before the timeout is noticed.
                if (clsWatchTimeout.ElapsedMilliseconds > m_nMaxWaitAutorange_ms)
                {
                    // get out of here, something is going wrong
                    Log.Instance().Err("Timeout while autoranging {0}", m_headLaser.GetTypeOfHead());
                    eOpCode = OpCodes.eTIMEOUT;
                    break;
                }


                // If switching on fails, the loop ends at once and returns this code.
                eOpCode = m_headLaser.SwitchLaser(SwitchState.eON, nLaserBrightness);

                if (OpCodes.eSUCCESS != eOpCode)
                {
                    break;
                }

                var nPeak = 0;

                eOpCode = m_headSensor.GetPeakValue(ref nPeak);

                // Serious Error...get out of here...
                if (OpCodes.eSUCCESS != eOpCode)
                {
                    m_headLaser.SwitchLaser(SwitchState.eOFF);
                    break;
                }


                Log.Instance().Info("Output Laser: {0}, Sensor Peak: {1}", nLaserBrightness, nPeak);

                var eRangeValidation = m_stcPeakBand.InRange(nPeak);

                switch (eRangeValidation)
                {
                    case RangeValidation.eVALID:

                        // GREAT;

                        bRangingAutoranged = false;
                        eOpCode = OpCodes.eSUCCESS;
                        Log.Instance().Info("Autoranged Head {0:X4} to {1}", m_headLaser.ShortAddress, nLaserBrightness);
                        break;

                    case RangeValidation.eUNDER:

                        // Boost the Laser

                        Log.Instance().Warn("{0}.SetAutorangedBrightness(L:{1} S:{2}) == TOO_LOW",
                                            GetType().Name,
                                            nLaserBrightness,
                                            nPeak);

                        // Not Yet at Max Brightness.
                        if (nLaserBrightness < (AlignmentHead.MaxLaserBrightness - nBrightnessDelta))
                        {
                            // The guard requires old value + step < MaxLaserBrightness, so
                            // stepping never reaches the maximum itself. For example, with a
                            // maximum of 100 and a step of 2, brightness 97 becomes 99, but 98
                            // ends with eLASER_TOO_DIM.
                            nLaserBrightness = nLaserBrightness + nBrightnessDelta;
                            m_headLaser.LaserBrightness = nLaserBrightness;
                            
                            // Too Low - Bump It And Try Again
                            if (eRangeValidationPrevious == eRangeValidation)
                            {
                                // As an optimization, if we have previously been too low, get brighter by a larger increment
                                nBrightnessDelta++; 
                            }

                            if (nBrightnessDeltaDecreasing > 1)
                            {
                                nBrightnessDeltaDecreasing--;
                            }

                        }
                        else
                        {
                            // Maxed Out and no luck with this head
                            bRangingAutoranged = false;
                            eOpCode = OpCodes.eLASER_TOO_DIM;
                        }

                        break;

                    case RangeValidation.eOVER:

                        // Kill the Laser Power

                        Log.Instance().Warn("{0}.SetAutorangedBrightness(L:{1} S:{2}) == TOO_HIGH",
                                            GetType().Name,
                                            nLaserBrightness,
                                            nPeak);

                        // Lowering only while brightness exceeds the step keeps it at 1 or more.
                        // For example, 3 with step 2 goes to 1, while 2 with step 2 falls through
                        // to the branches below.
                        if (nLaserBrightness > 
                            nBrightnessDeltaDecreasing)
                        {
                            nLaserBrightness = nLaserBrightness - nBrightnessDeltaDecreasing;
                            m_headLaser.LaserBrightness = nLaserBrightness;

                            // Too High - Bump It And Try Again
                            if (eRangeValidationPrevious == eRangeValidation)
                            {
                                // As an optimization, if we have previously been too high, get dimmer by a larger increment
                                nBrightnessDeltaDecreasing++; 
                            }

                            if (nBrightnessDelta > 1)
                            {
                                nBrightnessDelta--;
                            }

                        }
                        else if (nLaserBrightness > AlignmentHead.MinLaserBrightness)
                        {
                            // This is our last ragance check.  If we exit loop, we'll not
                            // set anything.
                            nLaserBrightness = AlignmentHead.MinLaserBrightness;
                        }
                        else
                        {
                            // Reached when the peak is still over the band with brightness at or
                            // below MinLaserBrightness.
                            eOpCode = OpCodes.eSENSOR_SATURATED;
                            Log.Instance().Err("Saturation on Sensor with No output laser");
                            bRangingAutoranged = false;
                        }
                      

                        break;

                }

                // Runs after every graded pass, including the last one. The early exits at the
                // timeout, switch-on and peak-read checks skip it.
                m_headLaser.SwitchLaser(SwitchState.eOFF);

                eRangeValidationPrevious = eRangeValidation;

            }

            return eOpCode;
        }

        /// <summary>
        /// Derives two bands from the ambient peak A and the saturation peak S. The sensor's
        /// PeakRange spans 30% to 95% of S−A above A, and the target m_stcPeakBand spans 70% to
        /// 90%, with the int casts truncating fractions. Example: A 100 and S 1100 give PeakRange
        /// 400–1050 and target 800–1000.
        /// </summary>
        private OpCodes SetPeakRange()
        {
            var nAmbientLevel = 0;

            OpCodes eOpCode = m_headSensor.GetPeakValue(ref nAmbientLevel);

            if (OpCodes.eSUCCESS == eOpCode)
            {
                int nSaturationLevel;

                eOpCode = GetSaturationLevel(out nSaturationLevel);

                if (OpCodes.eSUCCESS == eOpCode)
                {
                    // Rejects a working range narrower than MinPeakRange. For example, ambient
                    // 3000 against the fixed saturation 3500 fails whenever MinPeakRange is 500 or
                    // more.
                    if (nAmbientLevel + AlignmentHead.MinPeakRange >= nSaturationLevel)
                    {
                        Log.Instance().Err("Insufficient Working Range on {0} (Ambient:{1} Saturation:{2})", 
                                           m_headSensor.GetTypeOfHead(),
                                           nAmbientLevel,
                                           nSaturationLevel);

                        return OpCodes.eLASER_TOO_DIM;
                    }

                    int nPeakMin = nAmbientLevel + (int)(0.3 * (nSaturationLevel - nAmbientLevel));
                    int nPeakMax = nAmbientLevel + (int)(0.95 * (nSaturationLevel - nAmbientLevel));

                    // ReadCombinedFunc.ValidatePeakReading later grades combined-read peaks
                    // against this PeakRange.
                    m_headSensor.PeakRange = new Range<int>(nPeakMin, nPeakMax);

                    Log.Instance().Info("{0}: peak min={1}, peak max={2}", m_headSensor.GetTypeOfHead(), nPeakMin, nPeakMax);

                    // Use 70% and 90% for the autorange target
                    int nRangeMin = nAmbientLevel + (int)(0.7 * (nSaturationLevel - nAmbientLevel));
                    int nRangeMax = nAmbientLevel + (int)(0.9 * (nSaturationLevel - nAmbientLevel));

                    m_stcPeakBand.Min = nRangeMin;
                    m_stcPeakBand.Max = nRangeMax;

                    Log.Instance().Info("{0}: range min={1}, range max={2}", m_headSensor.GetTypeOfHead(), nRangeMin, nRangeMax);
                }
            }

            return eOpCode;
        }

        /// <summary>
        /// get the exposure mode to use for the autoranging per the distance between heads
        /// </summary>
        private PhysicalHead.ExposureMode GetExposureMode()
        {
            // DistanceBetweenHeads is compared with LongExposureThreshold directly, with no unit
            // conversion; a distance equal to the threshold selects long exposure.
            PhysicalHead.ExposureMode eExposureMode;

            // Long Exposure for Max Distance

            if (m_clsCmd.DistanceBetweenHeads >= AlignmentHead.LongExposureThreshold)
            {
                eExposureMode = PhysicalHead.ExposureMode.eLONG_EXPOSURE;
            }
            else
            {
                // default else case
                eExposureMode = PhysicalHead.ExposureMode.eSHORT_EXPOSURE;
            }

            return eExposureMode;
        }

        /// <summary>
        /// Set the sensor exposure mode.
        /// </summary>
        /// <returns></returns>
        private OpCodes SetExposureMode()
        {
            return SetExposureMode(GetExposureMode());
        }

        /// <summary>
        /// The head variant decides the outcome: v1 sensors are left untouched and succeed, and any
        /// variant other than v1 or v2 gives eINTERNAL_ERROR.
        /// </summary>
        private OpCodes SetExposureMode(PhysicalHead.ExposureMode eExposureMode)
        {
            OpCodes eOpCode = OpCodes.eSUCCESS;

            if (null == m_headSensor)
            {
                Log.Instance().Err("No valid objects for auto-ranging");
                eOpCode = OpCodes.eINTERNAL_ERROR;
            }
            else
            {
                switch (m_headSensor.GetVariant())
                {
                    case HeadVariant.eHEAD_v1:
                        // Do Nothing
                        break;

                    case HeadVariant.eHEAD_v2:

                        // For v2, an unsupported command is accepted as success when short
                        // exposure is wanted. A long-exposure request instead returns
                        // eNOT_SUPPORTED, which stops InitForAutoranging.
                        eOpCode = m_headSensor.CheckExposureModeCmdSupported();

                        if (OpCodes.eSUCCESS == eOpCode)
                        {
                            eOpCode = m_headSensor.SetExposureMode(eExposureMode);
                        }
                        else if (OpCodes.eNOT_SUPPORTED == eOpCode &&
                                 eExposureMode == PhysicalHead.ExposureMode.eSHORT_EXPOSURE)
                        {
                            // OlderHeads Do Not Suppert Command but default is SHORT
                            // We can succumb to this case gracefully.
                            eOpCode = OpCodes.eSUCCESS;
                        }

                        break;

                    default:

                        eOpCode = OpCodes.eINTERNAL_ERROR;

                        break;
                }
            }

            return eOpCode;
        }

        /// <summary>
        /// Head names the laser and the opposite head of the pair is the sensor;
        /// ReadCombinedFunc.GetHeads uses the reverse roles. A missing head, or one that is not a
        /// PhysicalHead, makes this return false without logging.
        /// </summary>
        private bool GetHeads()
        {
            var clsHeadsMgr = AlignmentHeadsManager.Instance();

            var eOtherHead = (HeadType.eHEAD_A == Head) ? HeadType.eHEAD_B : HeadType.eHEAD_A;

            m_headSensor = clsHeadsMgr.GetPairedHead(eOtherHead) as PhysicalHead ;
            m_headLaser  = clsHeadsMgr.GetPairedHead(Head) as PhysicalHead;

            return null != m_headLaser && null != m_headSensor;
        }

        /// <summary>
        /// The laser must be off so the sensor records only background light; if switching it off
        /// fails, no dark field is measured.
        /// </summary>
        private OpCodes MeasureDarkField()
        {
            OpCodes eOpCode = m_headLaser.SwitchLaser(SwitchState.eOFF);

            if (OpCodes.eSUCCESS == eOpCode)
            {
                eOpCode = m_headSensor.MeasureDarkField();
            }

            return eOpCode;
        }

        /// <summary>
        /// Inside MaxAutorangeDistance the saturation level is the sensor peak with the laser at
        /// full brightness. At or beyond that distance the fixed value 3500 is used with no
        /// measurement. If the switch-on fails, the out value is 0.
        /// </summary>
        private OpCodes GetSaturationLevel(out int rnSaturationLevel)
        {
            OpCodes eOpCode;

            if (m_clsCmd.DistanceBetweenHeads >= UnitsManager.Instance().ToBase(AlignmentHead.MaxAutorangeDistance, UnitsManager.Unit.eMM))
            {
                rnSaturationLevel = 3500;
                eOpCode = OpCodes.eSUCCESS;
            }
            else
            {
                eOpCode = m_headLaser.SwitchLaser(SwitchState.eON, AlignmentHead.MaxLaserBrightness);

                rnSaturationLevel = 0;

                if (OpCodes.eSUCCESS == eOpCode)
                {
                    eOpCode = m_headSensor.GetPeakValue(ref rnSaturationLevel);

                    if (OpCodes.eSUCCESS == eOpCode)
                    {
                        Log.Instance().Info("{0}: saturation peak={1}", m_headSensor.GetTypeOfHead(), rnSaturationLevel);
                    }

                }
            }

            return eOpCode;
        }

        /// <summary>
        /// The flag and distance written here make later autorange commands on this head take the
        /// already-autoranged shortcut.
        /// </summary>
        private void OnSuccess()
        {
            m_headLaser.IsAutoranged = true;
            m_headLaser.AutorangedDistance = m_clsCmd.DistanceBetweenHeads;
        }

        #endregion

        #region Members

        private const int m_nMaxWaitAutorange_ms = 30000;
        private PhysicalHead m_headLaser;
        private PhysicalHead m_headSensor;
        private DoAutorangingCommand m_clsCmd;
        private Range<int> m_stcPeakBand = new Range<int>();

        #endregion

        //end class AutorangingFunc
    }
}
