/*
 * Drives one radio-linked alignment head over a ZigBit network, where every operation is a short
 * text command id plus hex-encoded data. The SendCommand overloads all funnel into one worker that
 * splits the data into frames, stamps them with a shared packet sequence character and a
 * countdown, and hands each frame to SendFrame. Replies arrive asynchronously in OnDataReceived,
 * which buffers them and signals m_clsDataEvent while m_bCommandExecuting is set; SendFrame drains
 * the buffer and ProcessResponseFrame validates and joins the payload. Parse helpers turn
 * fixed-width hex fields into centroid, inclinometer, temperature, battery, version and status
 * values, and status replies also fill lazily cached head type, variant and calibration date.
 * Commands on one instance are serialized by m_clsCmdLock, and the object must be disposed to
 * detach from the ZigBit data event.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Threading;
using CALNORA.RS.Calravel.Framework.Comms.ZigBit;
using CALNORA.RS.Calravel.Framework.Maths;
using CALNORA.RS.Calravel.Framework.Utilities;
using Device = CALNORA.RS.Calravel.Framework.Comms.ZigBit.Device;
using OpenNETCF;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Head reached by its ZigBit short address; m_eExpectedType is the configured type and also
    /// decides IsPaired, while the type the head reports is held in the base class.
    /// </summary>
    internal class PhysicalHead : AlignmentHead
    {
        /// <summary>
        /// Creates an unconfigured head: with eHEAD_UNKNOWN as the expected type, IsPaired is false
        /// and GetTypeOfHead has to query the head for its type.
        /// </summary>
        public PhysicalHead(Device clsZigBit, int nShortAddress)
            : this(clsZigBit, nShortAddress, HeadType.eHEAD_UNKNOWN, HeadDesignation.eUNASSIGNED)
        {
        }

        /// <summary>
        /// Stores the address, link and expected type, subscribes to ZigBit data events and fixes
        /// which response group maps to which chip orientation.
        /// </summary>
        public PhysicalHead(Device clsZigBit, int nShortAddress,
                            HeadType eExpectedType, HeadDesignation eDesignation)
        {
            m_nShortAddress = nShortAddress;
            m_clsZigBit = clsZigBit;
            m_eExpectedType = eExpectedType;
            Designation = eDesignation;

            // The check runs after the fields are assigned, and the subscription below
            // dereferences m_clsZigBit whether or not the check passes.
            Log.Instance().Verify(m_clsZigBit != null, "Invalid ZigBit interface object");

            // register with zigbit to receive data events
            m_clsZigBit.DataReceived += new EventHandler<DataEventArgs>(OnDataReceived);

            // cache response indexes based on head type
            if (eExpectedType == HeadType.eHEAD_B)
            {
                // For a B head the first 12-character inclinometer group in a reply is the inline
                // chip and the second is the 45° offset chip.
                m_mapOrientationResponseIndexes[0] = ChipOrientation.eINLINE;
                m_mapOrientationResponseIndexes[1] = ChipOrientation.eOFFSET45;
            }
            else
            {
                // Every type other than B, including eHEAD_UNKNOWN, uses the reverse order: the
                // offset chip first, then inline.
                m_mapOrientationResponseIndexes[0] = ChipOrientation.eOFFSET45;
                m_mapOrientationResponseIndexes[1] = ChipOrientation.eINLINE;
            }
        }


        /// <summary>
        /// Starts pairing by writing the handheld's operating PAN id into the head; returns false
        /// if no PAN id is available or the write fails.
        /// </summary>
        public override bool Pair()
        {
            long nPANId;

            // The PAN id comes from the shared AlignmentHeadsManager, so every head is paired to
            // the same network.
            if (!AlignmentHeadsManager.Instance().GetOperatingPANId(out nPANId))
            {
                Log.Instance().Err("Cannot pair with head as no handheld PAN id available");
                return false;
            }

            // SetPANId waits for no reply, so success only means the frame was sent, not that the
            // head has joined.
            OpCodes eOpCode = SetPANId(nPANId);
            if (eOpCode != OpCodes.eSUCCESS)
            {
                Log.Instance().Err("Failed({0}) to initiate pairing with head {1}",
                                   eOpCode, ShortAddress.ToString("X"));
                return false;
            }

            // Only a log entry records the attempt; no field in this class changes, so
            // GetPairedStatus still depends on IsPaired.
            Log.Instance().Info("Pairing with head {0} initiated", ShortAddress.ToString("X"));
            return true;
        }

        /// <summary>
        /// Prepares a head for use in order: learn its reported type, check it against the
        /// configured type, check the firmware level, then switch the laser off. The first failing
        /// step's code is returned.
        /// </summary>
        public override OpCodes Init()
        {
            OpCodes eOpCode = OpCodes.eSUCCESS;

            // The base value, not the override, is checked, because the override returns
            // m_eExpectedType when one is configured and would hide what the head actually
            // reports. GetStatusData fills the base value through SetTypeOfHead.
            if (base.GetTypeOfHead() == HeadType.eHEAD_UNKNOWN)
            {
                StatusData clsStatus;
                eOpCode = GetStatusData(out clsStatus);
            }
            if (eOpCode == OpCodes.eSUCCESS)
            {
                // A head reporting a different type than configured is refused with
                // eINTERNAL_ERROR, and its firmware and laser are left untouched.
                if (base.GetTypeOfHead() != m_eExpectedType)
                {
                    Log.Instance().Err("{0}: Head type {1} doesn't match expected type {2} for {3}",
                                    GetType(), base.GetTypeOfHead(), m_eExpectedType, ShortAddress.ToString("X"));
                    eOpCode = OpCodes.eINTERNAL_ERROR;
                }
                else
                {
                    // check valid firmware
                    eOpCode = HasValidFwVersion();
                    if (eOpCode == OpCodes.eSUCCESS)
                    {
                        // The laser is forced off so that every initialized head starts from a
                        // known state.
                        eOpCode = SwitchLaser(SwitchState.eOFF);
                    }
                }
            }
            return eOpCode;
        }

        /// <summary>
        /// Returns eNOT_SUPPORTED when the head's version is below k_nMinFirmwareVer; for example,
        /// a reply of "0207" gives 519 and is rejected, while "0208" gives 520 and passes. Query
        /// failures are passed through unchanged.
        /// </summary>
        public OpCodes HasValidFwVersion()
        {
            int nFwVer;
            OpCodes eOpCode = GetFirmwareVersion(out nFwVer);
            if ((eOpCode == OpCodes.eSUCCESS) && (nFwVer < k_nMinFirmwareVer))
            {
                Log.Instance().Warn("{0}: Incompatible firmware version {1} for {2}",
                                    GetType(), nFwVer, base.GetTypeOfHead());
                eOpCode = OpCodes.eNOT_SUPPORTED;
            }
            return eOpCode;
        }

        /// <summary>
        /// Reads one centroid with the long 2 s wait and converts it to base length units with
        /// ParseCentroid; on any failure rfCentroid keeps its value from before the call.
        /// </summary>
        public OpCodes GetCentroid(ref double rfCentroid)
        {
            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R04", k_nLongFrameWait_ms, ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    rfCentroid = ParseCentroid(strResponse);
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Failed to convert centroid value");
                    eOpCode = OpCodes.eCOMMS_ERROR;
                }
            }
            else
            {
                Log.Instance().Err("Failed to retrieve centroid: {0}", eOpCode);
            }
            return eOpCode;
        }

        /// <summary>
        /// Takes a raw calibration reading for one of four physical positions, each sent as a
        /// single data character with command R06. rmapReadings is never null: it stays an empty
        /// dictionary if the position is invalid, the send fails or parsing throws.
        /// </summary>
        public OpCodes GetInclinometerCalibPoint(InclinometerCalib.Position ePosition,
                                out Dictionary<ChipOrientation, InclinometerADCReadings> rmapReadings)
        {
            OpCodes eOpCode = OpCodes.eSUCCESS;

            string strResponse = string.Empty;
            string strCmdData = string.Empty;
            rmapReadings = new Dictionary<ChipOrientation, InclinometerADCReadings>();

            switch (ePosition)
            {
                case InclinometerCalib.Position.eUP:
                    strCmdData = "9";
                    break;
                case InclinometerCalib.Position.eDOWN:
                    strCmdData = "A";
                    break;
                case InclinometerCalib.Position.eLEFT:
                    strCmdData = "E";
                    break;
                case InclinometerCalib.Position.eRIGHT:
                    strCmdData = "D";
                    break;
                default:
                    Log.Instance().Err("{0}: Invalid inclinometer calib position {1}",
                                       GetType(), ePosition);
                    eOpCode = OpCodes.eINTERNAL_ERROR;
                    break;
            }

            if (eOpCode == OpCodes.eSUCCESS)
            {
                // The reply is expected to hold two 12-character groups, one per chip orientation,
                // which ParseInclinometer keys through OrientationResponseIndexes.
                eOpCode = SendCommand("R06", strCmdData, k_nLongFrameWait_ms, ref strResponse);
                if (eOpCode == OpCodes.eSUCCESS)
                {
                    try
                    {
                        rmapReadings = ParseInclinometer(strResponse);
                    }
                    catch (Exception clsException)
                    {
                        Log.Instance().Err(clsException, "Failed to convert inclinometer readings");
                        eOpCode = OpCodes.eCOMMS_ERROR;
                    }
                }
                else
                {
                    Log.Instance().Err("Failed to retrieve inclinometer readings: {0}", eOpCode);
                }
            }
            return eOpCode;
        }

        /// <summary>
        /// Reads the live inclinometer with data "B" and writes the temperature-adjusted,
        /// calibrated and possibly mirrored angle into clsInclinometerData.
        /// </summary>
        public OpCodes GetInclinometerReadings(InclinometerData clsInclinometerData)
        {
            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R06", "B", k_nLongFrameWait_ms, ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    // Errors thrown by calibration lookups inside this overload are also reported
                    // as eCOMMS_ERROR, not only hex format errors.
                    ParseInclinometer(strResponse, clsInclinometerData);
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Failed to convert inclinometer readings");
                    eOpCode = OpCodes.eCOMMS_ERROR;
                }
            }
            else
            {
                Log.Instance().Err("Failed to retrieve inclinometer readings: {0}", eOpCode);
            }
            return eOpCode;
        }

        /// <summary>
        /// The values may come from the temperature cache and not from a new R05 request; see
        /// GetTemperatures. clsReadings is left untouched on failure.
        /// </summary>
        public OpCodes GetTemperatureReadings(TemperatureData clsReadings)
        {
            double fInternal = 0;
            double fExternal = 0;
            OpCodes eOpCode = GetTemperatures(ref fInternal, ref fExternal);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                clsReadings.Internal = fInternal;
                clsReadings.External = fExternal;
            }
            else
            {
                Log.Instance().Err("Failed to retrieve temperature readings: {0}", eOpCode);
            }
            return eOpCode;
        }


        #region Raw centroid/inclino/peak/threshold data/setup methods

        /// <summary>
        /// Gets centroid, peak, inclinometer and threshold from one R14 exchange instead of four
        /// separate commands, using the long wait.
        /// </summary>
        public OpCodes GetCombinedReadings(InclinometerData clsInclinometerData, 
            CentroidData clsCentroid, ref int rnPeakValue)
        {
            // The data is the averaging count and a fixed 1, each as four hex digits; for 16
            // averages it is "00100001".
            string strCmdData = string.Format("{0:X4}{1:X4}",
                GetNumAverages(CentroidAveraging), 1);

            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R14", strCmdData, k_nLongFrameWait_ms, CmdResponseType.eSINGLE_FRAME,
                                          ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    // The reply uses fixed positions: characters 0–7 are the centroid, 8–11 the
                    // peak, 12–35 the two inclinometer groups and 36–39 the threshold. A reply
                    // shorter than 40 characters throws and becomes eCOMMS_ERROR.
                    ParseCentroid(strResponse.Substring(0, 8), clsCentroid);
                    rnPeakValue = Convert.ToInt16(strResponse.Substring(8, 4), 16);
                    if(clsCentroid != null)
                    {
                        clsCentroid.Peak = rnPeakValue;
                    }
                    ParseInclinometer(strResponse.Substring(12, 24), clsInclinometerData);
                    // The threshold is parsed only to be logged; no caller receives it.
                    int nThresholdValue = Convert.ToInt16(strResponse.Substring(36, 4), 16);
                    Log.Instance().Info("{0}:GetCombinedReadings - centroid={1}, peak{2}, angle{3}, threshold={4}",
                            GetType(),
                            clsCentroid.Centroid,
                            rnPeakValue,
                            clsInclinometerData.Angle,
                            nThresholdValue);
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Parse Response: {0}", strResponse);
                    eOpCode = OpCodes.eCOMMS_ERROR;
                }
            }
            return eOpCode;
        }

        /// <summary>
        /// The whole reply is read as a signed 16-bit hex value, so "7FFF" gives 32767, "8000"
        /// gives -32768, and more than four significant digits overflow into eCOMMS_ERROR.
        /// </summary>
        public OpCodes GetPeakValue(ref int rnPeakValue)
        {
            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R08", k_nLongFrameWait_ms, ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    rnPeakValue = Convert.ToInt16(strResponse, 16);
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Failed to convert peak value");
                    eOpCode = OpCodes.eCOMMS_ERROR;
                }
            }
            else
            {
                Log.Instance().Err("Failed to retrieve peak value: {0}", eOpCode);
            }
            return eOpCode;
        }

        /// <summary>
        /// Unlike the peak read, this uses the default 1 s frame wait.
        /// </summary>
        public OpCodes GetThresholdValue(ref int rnThreshold)
        {
            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R13", k_nDefaultFrameWait_ms, ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    rnThreshold = Convert.ToInt16(strResponse, 16);
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Failed to convert threshold value");
                    eOpCode = OpCodes.eCOMMS_ERROR;
                }
            }
            else
            {
                Log.Instance().Err("Failed to retrieve threshold value: {0}", eOpCode);
            }
            return eOpCode;
        }

        /// <summary>
        /// Sends the ThresholdLevel property as four hex digits, so 50 goes as "0032"; no reply is
        /// awaited.
        /// </summary>
        public OpCodes SetThresholdPercent()
        {
            return SendCommand("W05", String.Format("{0:X4}", ThresholdLevel), CmdResponseType.eNONE);
        }

        /// <summary>
        /// Uses the CentroidAveraging property as the averaging setting.
        /// </summary>
        public OpCodes SetNumCentroidReadings()
        {
            return SetNumCentroidReadings(CentroidAveraging);
        }

        /// <summary>
        /// Writes the count that GetNumAverages gives for the setting as four hex digits; no reply
        /// is awaited.
        /// </summary>
        public OpCodes SetNumCentroidReadings(CentroidAveraging eAveraging)
        {
            return SendCommand("W02", String.Format("{0:X4}", GetNumAverages(eAveraging)), CmdResponseType.eNONE);
        }

        public OpCodes SetLowBatteryVoltageLevel(double fLowVlevel)
        {
            Log.Instance().Info("{0}: Setting low battery voltage to {1}", GetType(), fLowVlevel);
            // Volts are scaled by 100 and rounded up, so 3.456 V becomes 345.6, then 346, sent as
            // "015A"; GetBatteryVoltage divides by the same scale.
            return SendCommand("W04", String.Format("{0:X4}", (int)Math.Ceiling(fLowVlevel * k_fBatteryVoltageScale)), CmdResponseType.eNONE);
        }

        /// <summary>
        /// Uses the long wait and expects a single-frame reply, so the call blocks until the head
        /// acknowledges or the wait runs out.
        /// </summary>
        public OpCodes MeasureDarkField()
        {
            return SendCommand("C01", k_nLongFrameWait_ms);
        }

        /// <summary>
        /// eOFF sends "0". eON sends "1" followed by LaserBrightness as four hex digits, so
        /// brightness 200 gives "100C8". Any other state sends a bare "1".
        /// </summary>
        public OpCodes SwitchLaser(SwitchState eState)
        {
            string strState = ConvertSwitchState(eState);
            strState += ((eState == SwitchState.eON) ? String.Format("{0:X4}", LaserBrightness) : string.Empty);
            return SendCommand("C03", strState, CmdResponseType.eNONE);
        }

        /// <summary>
        /// The brightness is stored for any state other than eOFF, so later calls to
        /// SwitchLaser(eON) reuse it.
        /// </summary>
        public OpCodes SwitchLaser(SwitchState eState, int nLaserBrightness)
        {
            if (eState != SwitchState.eOFF)
            {
                LaserBrightness = nLaserBrightness;
            }
            return SwitchLaser(eState);
        }


        /// <summary>
        /// Sends "0" for eOFF and "1" otherwise, with no reply awaited.
        /// </summary>
        public OpCodes SwitchDarkFieldSubtraction(SwitchState eState)
        {
            return SendCommand("C04", ConvertSwitchState(eState), CmdResponseType.eNONE);
        }

        /// <summary>
        /// Exposes only the date part of k_stcMinCalibDate.
        /// </summary>
        public static DateTime MinCalibDate { get { return k_stcMinCalibDate.Date; } }

        #region AlignmentHead overrides

        /// <summary>
        /// Fixed at construction and used to filter incoming data and to address every frame.
        /// </summary>
        public override int ShortAddress
        {
            get { return m_nShortAddress; }
        }

        /// <summary>
        /// With a configured type this returns it without talking to the head. Otherwise it sends
        /// one status query while the reported type is still unknown; if that query fails, the
        /// result stays eHEAD_UNKNOWN and the next call tries again.
        /// </summary>
        public override HeadType GetTypeOfHead()
        {
            if (m_eExpectedType == HeadType.eHEAD_UNKNOWN)
            {
                if (base.GetTypeOfHead() == HeadType.eHEAD_UNKNOWN)
                {
                    StatusData clsStatus;
                    GetStatusData(out clsStatus);
                }
                return base.GetTypeOfHead();
            }
            else
            {
                return m_eExpectedType;
            }
        }

        /// <summary>
        /// Lazily filled from the status reply's board-type character; a failed query or an unknown
        /// character leaves eUNKNOWN, so the query is repeated on later calls.
        /// </summary>
        public override HeadVariant GetVariant()
        {
            if (m_eVariant == HeadVariant.eUNKNOWN)
            {
                StatusData clsStatus;
                GetStatusData(out clsStatus);
            }
            return m_eVariant;
        }

        /// <summary>
        /// DateTime.MinValue marks the date as not yet read; it also stays MinValue when the status
        /// date fails to parse, which triggers a new status query on each call.
        /// </summary>
        public override DateTime GetCalibrationDate()
        {
            if (m_stcCalDate == DateTime.MinValue)
            {
                StatusData clsStatus;
                GetStatusData(out clsStatus);
            }
            return m_stcCalDate;
        }

        /// <summary>
        /// Classifies the head from the handheld PAN id, a fresh status reply and whether a type is
        /// configured. A configured head replying with another PAN id is eSTOLEN, one with the same
        /// PAN id and type is ePAIRED_AND_PRESENT, and one with another type is
        /// ePAIRED_MISMATCHED_TYPE. An unconfigured head on our PAN is ePREVIOUSLY_PAIRED,
        /// otherwise eUNPAIRED.
        /// </summary>
        public override HeadPairedStatus GetPairedStatus()
        {
            long nPANId;
            if (!AlignmentHeadsManager.Instance().GetOperatingPANId(out nPANId))
            {
                Log.Instance().Err("Cannot determine paired status due to no handheld PAN id available");
                return HeadPairedStatus.eUNKNOWN;
            }

            // query head for its pairing status
            StatusData clsStatus;
            OpCodes eOpCode = GetStatusData(out clsStatus);
            HeadPairedStatus ePairedStatus;
            if (eOpCode == OpCodes.eSUCCESS)
            {
                if (IsPaired)
                {
                    // The head's own paired flag in clsStatus is not consulted; only the PAN ids
                    // and types are compared.
                    if (clsStatus.PANId != nPANId)
                    {
                        // paired head in PAN, but not same PAN id
                        Log.Instance().Err("Paired head PAN id({0}) not the same as operating PAN id({1})",
                                        clsStatus.PANId, nPANId);
                        ePairedStatus = HeadPairedStatus.eSTOLEN;
                    }
                    else if (clsStatus.HeadType == m_eExpectedType)
                    {
                        ePairedStatus = HeadPairedStatus.ePAIRED_AND_PRESENT;
                    }
                    else
                    {
                        ePairedStatus = HeadPairedStatus.ePAIRED_MISMATCHED_TYPE;
                        Log.Instance().Err("Head type({0}) of paired head doesn't match config({1})",
                                        clsStatus.HeadType, m_eExpectedType);
                    }
                }
                else
                {
                    if (clsStatus.PANId == nPANId)
                    {
                        ePairedStatus = HeadPairedStatus.ePREVIOUSLY_PAIRED;
                    }
                    else
                    {
                        ePairedStatus = HeadPairedStatus.eUNPAIRED;
                    }
                }
            }
            else
            {
                // Any failed status query, including eNO_HEAD and timeouts, lands in this branch.
                if (IsPaired)
                {
                    // paired head not in PAN
                    ePairedStatus = HeadPairedStatus.ePAIRED_NOT_PRESENT;
                }
                else
                {
                    // unpaired head not in PAN, so PAN status unknown
                    ePairedStatus = HeadPairedStatus.eUNKNOWN;
                }
            }

            Log.Instance().Info("Paired status of {0} = {1}", ShortAddress.ToString("X"), ePairedStatus);
            return ePairedStatus;
        }

        public override bool IsOnPAN
        {
// LINT_EXCEPTION_BEGIN [cs-11] get_Device and get_NumChildren are very expensive operations
            get
            {
                bool bPresent = false;
                // Scans the coordinator's child table linearly for this address. SendFrame reads
                // this property before every frame and again after a send timeout, so each command
                // pays for at least one full scan.
                for (int nIndex = 0; nIndex < m_clsZigBit.NumChildren; ++nIndex)
                {
                    if (m_clsZigBit[nIndex] == ShortAddress)
                    {
                        bPresent = true;
                        break;
                    }
                }
                return bPresent;
            }
        }
// LINT_EXCEPTION_END

        public override double SensorToMeasDatumAdjustment { get { return k_fSensorToMeasDatumAdjustmentV1; } }

        public Range<int> PeakRange
        {
            get
            {
                return m_stcPeakRange;
            }
            set
            {
                m_stcPeakRange = value;
            }
        }

        /// <summary>
        /// The hex data is split into 76-character frames by SendCommand, and each frame may wait
        /// up to k_nFirmwareUpdateTimeout for its acknowledgement.
        /// </summary>
        public override OpCodes SendFirmwareUpdate(string strHexData)
        {
            Log.Instance().Info("Send hex data '{0}' for {1}", strHexData, ToString());
            return SendCommand("W03", strHexData, k_nFirmwareUpdateTimeout);
        }

        /// <summary>
        /// Reads the BitCloud and SerialNet versions from the status reply, which requires
        /// application firmware of at least 0x101 (1 × 256 + 1 = 257). Below that it returns
        /// eNOT_SUPPORTED, and on any failure both outputs are 0.0.0.
        /// </summary>
        public override OpCodes GetZigbitFwVersion(out Version rclsSerialNetVer, out Version rclsBitCloudVer)
        {
            int nFwVer;
            OpCodes eOpCode = GetFirmwareVersion(out nFwVer);

            if (eOpCode != OpCodes.eSUCCESS)
            {
                rclsBitCloudVer = new Version(0,0,0);
                rclsSerialNetVer = new Version(0,0,0);
            }
            else if (nFwVer >= 0x1 * k_nMaxNumFrames + 0x1)    // 0x100 + 0x1
            {
                StatusData clsStatus;
                eOpCode = GetStatusData(out clsStatus);
                if (eOpCode == OpCodes.eSUCCESS)
                {
                    rclsBitCloudVer = clsStatus.BitCloudVersion;
                    rclsSerialNetVer = clsStatus.SerialNetVersion;
                    Log.Instance().Info("{0}: Head {1} - BitCloud {2}, SerialNet{3}",
                        GetType(), ShortAddress, rclsBitCloudVer, rclsSerialNetVer);
                }
                else
                {
                    rclsBitCloudVer = new Version(0, 0, 0);
                    rclsSerialNetVer = new Version(0, 0, 0);

                    Log.Instance().Err("{0}: Failed to retrieve zigbit firmware versions for {1}",
                        GetType(), ShortAddress);
                }
            }
            else
            {
                rclsBitCloudVer = new Version(0, 0, 0);
                rclsSerialNetVer = new Version(0, 0, 0);
                eOpCode = OpCodes.eNOT_SUPPORTED;
            }
            return eOpCode;
        }

        /// <summary>
        /// Works like SendFirmwareUpdate but uses command W07, with the SREC text split into frames
        /// the same way.
        /// </summary>
        public OpCodes SendZigbitFirmwareUpdate(string strSRECData)
        {
            Log.Instance().Info("{0}: Send SREC data '{1}' for {2}", GetType(), strSRECData, GetTypeOfHead());
            return SendCommand("W07", strSRECData, k_nFirmwareUpdateTimeout);
        }

        /// <summary>
        /// For address 0x1A2B configured as eHEAD_A this gives "PhysicalHead: 1A2B, eHEAD_A".
        /// </summary>
        public override string ToString()
        {
            return string.Format("PhysicalHead: {0:X4}, {1}", m_nShortAddress, m_eExpectedType);
        }

        /// <summary>
        /// Sends the count of lines already transferred as four hex digits, so 300 becomes "012C",
        /// and waits up to k_nFirmwareWriteTimeout for the reply.
        /// </summary>
        public override OpCodes WriteFirmwareUpdate(int nNumLinesSent)
        {
            Log.Instance().Info("Write {0} lines of firmware update to Flash for {1}", nNumLinesSent, ToString());
            OpCodes eOpCode = SendCommand("C02", String.Format("{0:X4}", nNumLinesSent), k_nFirmwareWriteTimeout);

            if (eOpCode == OpCodes.eSUCCESS)
            {
                // After a successful write the head's address is dropped from the coordinator's
                // child table. IsOnPAN then reports false and every command returns eNO_HEAD
                // unless the address is added again.
                m_clsZigBit.RemoveChild(ShortAddress);
            }
            return eOpCode;
        }

        /// <summary>
        /// Unlike WriteFirmwareUpdate, a successful ZigBit flash write leaves the child table
        /// unchanged.
        /// </summary>
        public OpCodes WriteZigbitFirmwareUpdate(int nNumLinesSent)
        {
            Log.Instance().Info("{0}: Write {1} lines of Zigbit firmware update to Flash for {2}",
                                GetType(), nNumLinesSent, GetTypeOfHead());
            return SendCommand("C06", string.Format("{0:X4}", nNumLinesSent), k_nFirmwareWriteTimeout);
        }

        #endregion //AlignmentHead overrides


        #region Advanced Mode [V2 only]

        /// <summary>
        /// Exposure control needs firmware of at least 0x203 (2 × 256 + 3 = 515); lower versions
        /// give eNOT_SUPPORTED and query errors are passed through.
        /// </summary>
        public OpCodes CheckExposureModeCmdSupported()
        {
            int nFwVer;
            OpCodes eOpCode = GetFirmwareVersion(out nFwVer);
            if (eOpCode == OpCodes.eSUCCESS && nFwVer < 0x2 * k_nMaxNumFrames + 0x3)
            {
                eOpCode = OpCodes.eNOT_SUPPORTED;
            }
            return eOpCode;
        }

        /// <summary>
        /// Codes short exposure as "0" and long as "1" and sends them without awaiting a reply, but
        /// only after the firmware check passes. Communication errors from that check are returned
        /// without a log entry here.
        /// </summary>
        public OpCodes SetExposureMode(ExposureMode eExposureMode)
        {
            OpCodes eOpCode = CheckExposureModeCmdSupported();
            if (eOpCode == OpCodes.eNOT_SUPPORTED)
            {
                Log.Instance().Err("{0}: SetExposureMode not supported", GetType());
            }
            else if (eOpCode == OpCodes.eSUCCESS)
            {
                Log.Instance().Info("{0}: Setting exposure mode to {1} for {2}",
                                    GetType(), eExposureMode,GetTypeOfHead());
                string strValue;
                switch (eExposureMode)
                {
                    case ExposureMode.eSHORT_EXPOSURE:
                        strValue = "0";
                        break;
                    case ExposureMode.eLONG_EXPOSURE:
                        strValue = "1";
                        break;
                    default:
                        strValue = string.Empty;
                        break;
                }

                // An enum value outside the two cases leaves an empty string and is refused before
                // anything is sent.
                if (string.IsNullOrEmpty(strValue))
                {
                    eOpCode = OpCodes.eINTERNAL_ERROR;
                    Log.Instance().Err("{0}: Invalid exposure mode - {1}", GetType(), eExposureMode);
                }
                else
                {
                    eOpCode = SendCommand("C07", strValue, CmdResponseType.eNONE);
                }
            }
            return eOpCode;
        }
        #endregion Advanced mode
        #endregion //Raw centroid/inclino/peak/threshold data/setup methods


        #region AlignmentHead abstract overrides

        /// <summary>
        /// Unsubscribing first stops further ZigBit callbacks from reaching m_clsDataEvent after it
        /// is closed. A new delegate over the same target and method compares equal, so it removes
        /// the one added in the constructor.
        /// </summary>
        protected override void DisposeManaged()
        {
            base.DisposeManaged();
            m_clsZigBit.DataReceived -= new EventHandler<DataEventArgs>(OnDataReceived);
            m_clsDataEvent.Close();
        }

        /// <summary>
        /// Reads a signed 16-bit hex value and divides it by 100, so a reply of "0168" (360) gives
        /// 3.60 V.
        /// </summary>
        protected override OpCodes GetBatteryVoltage(ref double rfBatteryVoltage)
        {
            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R07", ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    rfBatteryVoltage = Convert.ToInt16(strResponse, 16) / k_fBatteryVoltageScale;
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Failed to convert battery voltage: {0}", strResponse);
                    eOpCode = OpCodes.eCOMMS_ERROR;
                }
            }
            else
            {
                Log.Instance().Err("Failed to retrieve battery voltage: {0}", eOpCode);
            }
            return eOpCode;
        }

        /// <summary>
        /// Returns cached temperatures, refreshing them with R05 only when the next check time has
        /// passed or either cached value is NaN. The first call always refreshes, because
        /// m_stcTemperatureTime starts at construction time.
        /// </summary>
        protected override OpCodes GetTemperatures(ref double rfInternal, ref double rfExternal)
        {
            OpCodes eOpCode = OpCodes.eSUCCESS;

            if ((DateTime.Now >= m_stcTemperatureTime) ||
                double.IsNaN(m_fInternalTemperature) ||
                double.IsNaN(m_fExternalTemperature))
            {
                // need to update cached temperatures
                string strResponse = string.Empty;
                eOpCode = SendCommand("R05", ref strResponse);
                if (eOpCode == OpCodes.eSUCCESS)
                {
                    try
                    {
                        // retrieve internal head-case temperature
                        string strInternalValue = strResponse.Substring(0, 4);
                        // The reply carries two four-digit fields: internal temperature first,
                        // external second. Both are converted before either cached value changes,
                        // so an exception in the first conversion leaves both cached values as
                        // they were.
                        string strExternalValue = strResponse.Substring(4, 4);
                        m_fInternalTemperature = UnitsManager.Instance().ToBase(ConvertToDegreesCelsius(strInternalValue), UnitsManager.Unit.eDEGREES_C);
                        m_fExternalTemperature = UnitsManager.Instance().ToBase(ConvertToDegreesCelsius(strExternalValue), UnitsManager.Unit.eDEGREES_C);
                    }
                    catch (Exception clsException)
                    {
                        Log.Instance().Err(clsException, "Failed to convert temperature: {0}", strResponse);
                        eOpCode = OpCodes.eCOMMS_ERROR;
                    }
                }
                else
                {
                    Log.Instance().Err("Failed to retrieve temperature: {0}", eOpCode);
                }
                // The next check time moves forward even when the refresh fails. Within that
                // interval, later calls return the older cached values with success if both are
                // valid, and retry at once only if a value is still NaN.
                m_stcTemperatureTime = DateTime.Now + TimeSpan.FromSeconds(AlignmentHead.HeadTemperatureCheckInterval);
            }

            if (eOpCode == OpCodes.eSUCCESS)
            {
                rfInternal = m_fInternalTemperature;
                rfExternal = m_fExternalTemperature;
            }
            return eOpCode;
        }

        /// <summary>
        /// Reads a signed fixed-point value with 8 fractional bits: "1980" is 6528 / 256 = 25.5 °C
        /// and "FF00" is -256 / 256 = -1.0 °C.
        /// </summary>
        private double ConvertToDegreesCelsius(string strValue)
        {
            short nValue = Convert.ToInt16(strValue, 16);
            return nValue / 256.0;
        }

        #endregion //AlignmentHead abstract overrides


        #region Conversion helpers

        private static string ConvertSwitchState(SwitchState eState)
        {
            string strState;
            if (eState == SwitchState.eOFF)
            {
                strState = "0";
            }
            else
            {
                strState = "1";
            }
            return strState;
        }

        // LINT_EXCEPTION_BEGIN [int-17] inclinometer angle is a double, but could be NaN
        private void ParseInclinometer(string strResponse, InclinometerData clsInclinometerData)
        {
            // Turns raw chip readings into a calibrated angle. It applies the temperature
            // correction when the calibration has data for it, then the calibrated angle and the
            // angle adjustment, converts to base units and mirrors when needed.
            Dictionary<ChipOrientation, InclinometerADCReadings> mapReadings = ParseInclinometer(strResponse);

            // adjust inclinometer readings based on temperature if valid adjust data
            HeadPairInclinometerCalib clsInclinoCalibs = InclinometerCalibMgr.Instance().GetCalibData();
            InclinometerCalib clsCalib = clsInclinoCalibs.GetCalib(GetTypeOfHead(),HeadPairInclinometerCalib.Chip);
            // Temperature correction is optional; without adjustment data, or when the temperature
            // read fails, the raw readings go straight to the angle calculation.
            if (clsCalib != null && clsCalib.HasTempAdjustData)
            {
                double fTemperature = 0.0;
                double fExtTemperature = 0.0;
                // This goes through the temperature cache, so it usually costs no extra radio
                // command.
                if (GetTemperatures(ref fTemperature, ref fExtTemperature) != OpCodes.eSUCCESS)
                {
                    Log.Instance().Err("{0}: Failed to adjust inclinometer readings for {1} due to failed temperature read",
                        GetType(), GetTypeOfHead());
                }
                else
                {
                    // Units.eDEGREES_C required for the adjust as the cal coefficients were
                    // generated using Degrees_C units.


                    // LINT_EXCEPTION_BEGIN [cs-18] Using enum instead of nonlocalized string
                    foreach (Enum enumOrientation in Enum2.GetValues(typeof(ChipOrientation)))
                    {
                        ChipOrientation eOrientation = (ChipOrientation)enumOrientation;
                        // Every ChipOrientation value must already be a key in mapReadings, or the
                        // indexer throws and the caller reports eCOMMS_ERROR.
                        mapReadings[eOrientation] = clsInclinoCalibs.AdjustForTemp(
                                GetTypeOfHead(), eOrientation,
                                mapReadings[eOrientation],
                                UnitsManager.Instance().FromBase(fTemperature, UnitsManager.Unit.eDEGREES_C));
                    }
                    // LINT_EXCEPTION_END
                }
            }

            // The calibration set works on the raw readings of both chips at once and yields one
            // angle.
            double fAngle = clsInclinoCalibs.GetCalibratedAngle(GetTypeOfHead(), mapReadings);
            fAngle = clsInclinoCalibs.AdjustAngle(GetTypeOfHead(), fAngle);
            fAngle = UnitsManager.Instance().ToBase(fAngle, UnitsManager.Unit.eDEGREES);

            // mirror the angle if required
            if(((GetTypeOfHead() ==  HeadType.eHEAD_A) && 
                    (Designation == HeadDesignation.eMOVEABLE)) ||
               ((GetTypeOfHead() == HeadType.eHEAD_B) &&
                    (Designation == HeadDesignation.eSTATIONARY)))
            {
                // An A head used as moveable or a B head used as stationary keeps the angle as
                // measured; every other combination, including unassigned or unknown ones, is
                // mirrored.
                clsInclinometerData.Angle = fAngle;
            }
            else
            {
                clsInclinometerData.Angle = MirrorAngle(fAngle);
            }
        }

        /// <summary>
        /// Splits the reply into 12-character groups of X, Y and Z, each four hex digits, keyed by
        /// orientation in response order. Trailing characters short of a full group are ignored,
        /// and more groups than mapped orientations throw KeyNotFoundException.
        /// </summary>
        private Dictionary<ChipOrientation, InclinometerADCReadings> ParseInclinometer(string strResponse)
        {
            Dictionary<ChipOrientation, InclinometerADCReadings> mapReadings =
                new Dictionary<ChipOrientation, InclinometerADCReadings>();
            for (int nIndex = 0; nIndex < strResponse.Length / 12; ++nIndex)
            {
                string strXValue = strResponse.Substring(nIndex * 12, 4);
                string strYValue = strResponse.Substring(4 + nIndex * 12, 4);
                string strZValue = strResponse.Substring(8 + nIndex * 12, 4);
                InclinometerADCReadings mReadings = InclinometerADCReadings.Empty;
                // A Z field of "0000" marks a missing chip reading: the whole group is left as
                // InclinometerADCReadings.Empty, not read as zeros.
                if (strZValue != "0000")
                {
                    mReadings.X = Convert.ToInt16(strXValue, 16);
                    mReadings.Y = Convert.ToInt16(strYValue, 16);
                    mReadings.Z = Convert.ToInt16(strZValue, 16);
                }
                // Add throws on a duplicate key, so the orientation map must give each index a
                // distinct orientation, as the constructor does.
                mapReadings.Add(OrientationResponseIndexes[nIndex], mReadings);
            }
            return mapReadings;
        }

        /// <summary>
        /// Throws if clsCentroid is null or the text is not valid hex; callers turn either into
        /// eCOMMS_ERROR.
        /// </summary>
        private static void ParseCentroid(string strResponse, CentroidData clsCentroid)
        {
            clsCentroid.Centroid = ParseCentroid(strResponse);
        }

        /// <summary>
        /// Index 0 and 1 refer to the first and second inclinometer group in a reply.
        /// </summary>
        public Dictionary<int, ChipOrientation> OrientationResponseIndexes
        {
            get { return m_mapOrientationResponseIndexes; }
        }

        /// <summary>
        /// Calculates the new centroid after pixel spacing has been taken into account
        /// Pixel spacing: 7µm  
        /// </summary>
        /// <returns>double</returns>
        private static double ParseCentroid(string strResponse)
        {
            // Treats the hex value as thousandths of a pixel, multiplies by the 7 µm pitch and
            // converts µm to mm before the base-unit conversion. For example, "000186A0" is
            // 100000, which gives 100 pixels, 700 µm and 0.7 mm.
            double fCentroid = Convert.ToInt32(strResponse, 16);
            fCentroid = (fCentroid / k_fCentroidScale) * k_fPixelPitch_um;
            fCentroid = UnitsManager.Instance().ToBase(fCentroid * 0.001, UnitsManager.Unit.eMM);
            return fCentroid;
        }
        #region ParseStatus

        /// <summary>
        /// Sends R10 and decodes the fixed-layout status reply. As side effects it sets the base
        /// head type, m_eVariant and m_stcCalDate, which the lazy getters rely on. On any failure
        /// rclsStatusData is null and the error code is returned.
        /// </summary>
        public override OpCodes GetStatusData(out StatusData rclsStatusData)
        {
            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R10", ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    // The layout is: 0 paired flag; 1 type ('0' means A, anything else B); 2–17
                    // PAN id as 16 hex digits; 18 laser; 19 dark-field subtraction; 20–25
                    // calibration date; 26–31 SerialNet version; 32–37 BitCloud version; 38 board
                    // type. A reply shorter than 39 characters throws and gives eCOMMS_ERROR.
                    bool bIsPaired = (strResponse[0] == '1');
                    HeadType eHeadType = (strResponse[1] == '0') ? HeadType.eHEAD_A : HeadType.eHEAD_B;
                    long lPANId = Convert.ToInt64(strResponse.Substring(2,16),16);
                    bool bIsLaserOn = (strResponse[18] == '1');
                    bool bIsDarkFieldSubEnabled = (strResponse[19] == '1');
                    string strCalDate = strResponse.Substring(20, 6);

                    try
                    {
                        // The date is parsed as UTC, so "150312" gives 15/03/2012 00:00 UTC. A bad
                        // date only logs a warning and keeps the previous m_stcCalDate, while the
                        // rest of the status is still used.
                        m_stcCalDate = DateTime.ParseExact(strCalDate, "ddMMyy", CultureInfo.InvariantCulture,
                            DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal);
                    }
                    catch (FormatException)
                    {
                        Log.Instance().Warn("Could not parse 'ddMMyy' date from head response: {0}", strCalDate);
                    }

                    Version clsSerialNetVersion = ParseVersion(strResponse.Substring(26, 6));
                    Version clsBitCloudVersion = ParseVersion(strResponse.Substring(32, 6));

                    // Called only after both version fields parse, so a malformed reply never
                    // changes the cached type.
                    SetTypeOfHead(eHeadType);

                    // An unknown board character resets m_eVariant to eUNKNOWN but does not fail
                    // the call.
                    char chBoardType = strResponse[38];
                    switch (chBoardType)
                    {
                        case '0':
                            m_eVariant = HeadVariant.eHEAD_v1;
                            break;

                        case '1':
                            m_eVariant = HeadVariant.eHEAD_v2;
                            break;

                        default:
                            Log.Instance().Err("Unknown board type reported in status packet: {0}", chBoardType);
                            m_eVariant = HeadVariant.eUNKNOWN;
                            break;
                    }

                    rclsStatusData = new StatusData(bIsPaired, eHeadType, lPANId, bIsLaserOn,
                        bIsDarkFieldSubEnabled, m_stcCalDate, clsSerialNetVersion, clsBitCloudVersion,
                        m_eVariant);
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Failed to read status data");
                    eOpCode = OpCodes.eCOMMS_ERROR;
                    rclsStatusData = null;
                }
            }
            else if (eOpCode == OpCodes.eNO_HEAD)
            {
                // full out status result back to caller, but with no data
                Log.Instance().Warn("GetStatusData() = eNO_HEAD: {0:X4}", ShortAddress);
                rclsStatusData = null;
            }
            else
            {
                Log.Instance().Err("Failed to retrieve status info: {0}", eOpCode);
                rclsStatusData = null;
            }

            return eOpCode;
        }

        /// <summary>
        /// Reads three two-digit hex fields as major, minor and build, so "010A02" gives 1.10.2.
        /// </summary>
        private Version ParseVersion(string strVer)
        {
            return new Version(Convert.ToInt16(strVer.Substring(0, 2), 16),
                Convert.ToInt16(strVer.Substring(2, 2), 16),
                Convert.ToInt16(strVer.Substring(4, 2), 16));
        }

        #endregion //ParseStatus


        /// <summary>
        /// Only the first four hex characters count: "0208" gives 520. On every failure the output
        /// is -1, and eNO_HEAD is returned with a warning, not an error.
        /// </summary>
        public override OpCodes GetFirmwareVersion(out int rnFwVer)
        {
            string strResponse = string.Empty;
            OpCodes eOpCode = SendCommand("R09", ref strResponse);
            if (eOpCode == OpCodes.eSUCCESS)
            {
                try
                {
                    rnFwVer = Convert.ToInt32(strResponse.Substring(0,4), 16);
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Failed to read firmware version");
                    eOpCode = OpCodes.eCOMMS_ERROR;
                    rnFwVer = -1;
                }
            }
            else if (eOpCode == OpCodes.eNO_HEAD)
            {
                // full out status result back to caller, but with no data
                Log.Instance().Warn("GetFirmwareVersion() = eNO_HEAD: {0:X4}", ShortAddress);
                rnFwVer = -1;
            }
            else
            {
                Log.Instance().Err("Failed to retrieve status info: {0}", eOpCode);
                rnFwVer = -1;
            }

            return eOpCode;
        }
        #endregion //Conversion helpers


        #region Command helpers

        /// <summary>
        /// Sends the PAN id as 16 zero-padded hex digits, so 0x1234 becomes "0000000000001234".
        /// </summary>
        private OpCodes SetPANId(long nPANId)
        {
            return SendCommand("W06", String.Format("{0:X16}", nPANId), CmdResponseType.eNONE);
        }

        /// <summary>
        /// The convenience overloads below fill in the missing pieces: 1000 ms frame wait,
        /// single-frame reply, null data and a discarded response string, as each one shows.
        /// </summary>
        private OpCodes SendCommand(string strCmdId, string strCmdData)
        {
            string strResponse = string.Empty;
            return SendCommand(strCmdId, strCmdData, k_nDefaultFrameWait_ms,
                CmdResponseType.eSINGLE_FRAME, ref strResponse);
        }

        private OpCodes SendCommand(string strCmdId, string strCmdData, CmdResponseType eResponseType)
        {
            string strResponse = string.Empty;
            return SendCommand(strCmdId, strCmdData, k_nDefaultFrameWait_ms,
                eResponseType, ref strResponse);
        }

        private OpCodes SendCommand(string strCmdId, int nMaxFrameWait_ms)
        {
            string strResponse = string.Empty;
            return SendCommand(strCmdId, null, nMaxFrameWait_ms,
                CmdResponseType.eSINGLE_FRAME, ref strResponse);
        }

        private OpCodes SendCommand(string strCmdId, string strCmdData, int nMaxFrameWait_ms)
        {
            string strResponse = string.Empty;
            return SendCommand(strCmdId, strCmdData, nMaxFrameWait_ms,
                CmdResponseType.eSINGLE_FRAME, ref strResponse);
        }

        private OpCodes SendCommand(string strCmdId, string strCmdData, int nMaxFrameWait_ms, ref string rstrResponse)
        {
            return SendCommand(strCmdId, strCmdData, nMaxFrameWait_ms,
                CmdResponseType.eSINGLE_FRAME, ref rstrResponse);
        }

        private OpCodes SendCommand(string strCmdId, ref string rstrResponse)
        {
            return SendCommand(strCmdId, null, k_nDefaultFrameWait_ms,
                CmdResponseType.eSINGLE_FRAME, ref rstrResponse);
        }

        private OpCodes SendCommand(string strCmdId, int nMaxFrameWait_ms, ref string rstrResponse)
        {
            return SendCommand(strCmdId, null, nMaxFrameWait_ms,
                CmdResponseType.eSINGLE_FRAME, ref rstrResponse);
        }

        private OpCodes SendCommand(string strCmdId, string strCmdData, ref string rstrResponse)
        {
            return SendCommand(strCmdId, strCmdData, k_nDefaultFrameWait_ms,
                CmdResponseType.eSINGLE_FRAME, ref rstrResponse);
        }

        /// <summary>
        /// Sends one complete command and collects its reply in rstrResponse, which each frame's
        /// payload is appended to. Frames are sent in order and stop at the first error. The lock
        /// stops two threads from interleaving frames or sharing the response buffer on the same
        /// head.
        /// </summary>
        private OpCodes SendCommand(string strCmdId, string strCmdData, int nMaxFrameWait_ms,
            CmdResponseType eResponseType, ref string rstrResponse)
        {
            OpCodes eOpCode = OpCodes.eSUCCESS;

            lock (m_clsCmdLock)
            {
                // determine number of frames (could be zero if no data to tx)
                int nNumFrames;
                // A command without data still needs one frame to carry its id.
                if (string.IsNullOrEmpty(strCmdData))
                {
                    nNumFrames = 1;
                }
                else
                {
                    // Data is cut into chunks of at most 76 characters; 100 characters give 100 /
                    // 76 = 1 full frame plus a partial one, so 2 frames. At most 256 frames (19456
                    // characters) are allowed because the countdown must fit in two hex digits.
                    nNumFrames = (strCmdData.Length / k_nMaxDataBytesPerFrame);
                    if((strCmdData.Length % k_nMaxDataBytesPerFrame) > 0)
                    {
                        nNumFrames++;    // +1 for partial amount
                    }
                }
                if ((nNumFrames <= 0) || (nNumFrames > k_nMaxNumFrames))
                {
                    Log.Instance().Err("Invalid frame count({0}) for command {1}", nNumFrames, strCmdId);
                    eOpCode = OpCodes.eINTERNAL_ERROR;
                }
                else
                {
                    // From here OnDataReceived accepts frames from this head; data arriving while
                    // this is false is only logged and dropped.
                    m_bCommandExecuting = true;

                    // setup the packet sequence no for the multi-packet sequence
                    char chPS = (char)0;
                    unchecked
                    {
                        // The shared counter is folded into the 95 printable characters from ' '
                        // to '~'; counter 1 gives '!' and counter 96 gives '!' again. All frames
                        // of this command carry the same character, so replies to earlier commands
                        // can be told apart.
                        chPS = (char)((GetCmdSequenceNo() % ('~' - ' ' + 1)) + ' ');
                    }

                    // send all frames for command
                    for (int nFrame = 0; ((nFrame < nNumFrames) && (eOpCode == OpCodes.eSUCCESS)); ++nFrame)
                    {
                        //fire one recovery attempt when comms mode becomes offline
                        //during a sequence
                        if (m_clsZigBit.CommsMode == Mode.eMODE_ERROR)
                        {
                            // A link already in error is recovered before the frame is sent; if
                            // recovery fails, its code ends the command.
                            eOpCode = AlignmentHeadsManager.Instance().PerformCommsRecovery();
                        }
                        if(eOpCode == OpCodes.eSUCCESS)
                        {
                            // The frame field counts down to zero: with 2 frames the first carries
                            // "01" and the last "00", which tells the head when the command is
                            // complete.
                            string strFS = string.Format("{0:X2}", nNumFrames - nFrame - 1);
                            string strData;
                            if (string.IsNullOrEmpty(strCmdData))
                            {
                                strData = null;
                            }
                            else
                            {
                                // The last chunk takes whatever is left; with 100 characters the
                                // second frame starts at 76 and is 24 long.
                                int nStartIndex = (nFrame * k_nMaxDataBytesPerFrame);
                                int nLength = strCmdData.Length - nStartIndex;
                                int nSubstringLen = Math.Min(nLength, k_nMaxDataBytesPerFrame);
                                strData = strCmdData.Substring(nStartIndex, nSubstringLen);
                            }

                            // send the frame
                            eOpCode = SendFrame(strCmdId, strData, chPS, strFS, nMaxFrameWait_ms, eResponseType, ref rstrResponse);

                            // A timeout or link error gets exactly one resend after a successful
                            // recovery, with the same packet sequence character; any other code,
                            // or a failed recovery, ends the command.
                            if (eOpCode == OpCodes.eTIMEOUT || eOpCode == OpCodes.eCOMMS_ERROR)
                            {
                                if (AlignmentHeadsManager.Instance().PerformCommsRecovery() == OpCodes.eSUCCESS)
                                {
                                    eOpCode = SendFrame(strCmdId, strData, chPS, strFS, nMaxFrameWait_ms, eResponseType, ref rstrResponse);
                                }
                            }
                        }
                    }

                    // Reset after the last frame or the first error; a frame that arrives later is
                    // logged as unexpected.
                    m_bCommandExecuting = false;
                }
            }

            return eOpCode;
        }

        /// <summary>
        /// Builds the frame from command id, data, packet sequence character and countdown, adds a
        /// checksum, sends it and, unless no reply is expected, waits up to nMaxFrameWait_ms for
        /// all reply frames. Returns eNO_HEAD when the head is missing from the PAN, and eTIMEOUT
        /// or eCOMMS_ERROR for send or reply failures.
        /// </summary>
        private OpCodes SendFrame(string strCmdId, string strData, char chPS, string strFS,
                    int nMaxFrameWait_ms, CmdResponseType eResponseType, ref string rstrResponse)
        {
            OpCodes eOpCode = OpCodes.eSUCCESS;

            if (!IsOnPAN)
            {
                Log.Instance().Warn("Cannot send command {0} to head {1} as it's not present on PAN",
                                    strCmdId, ShortAddress.ToString("X4"));
                eOpCode = OpCodes.eNO_HEAD;
            }
            else
            {
                // formulate the frame:
                // 1 byte for CS
                // 1 byte for CD - including support for CD chaining
                // 1 byte for PS
                // 1 byte for FS
                // 1 byte for FCS
                string strFrame = string.Format(CultureInfo.InvariantCulture,
                                                "{0}{1}{2}{3}", strCmdId, strData, chPS, strFS);
                // The checksum covers every character before it, including the sequence fields.
                strFrame = string.Format(CultureInfo.InvariantCulture, "{0}{1}", strFrame,
                                         GetFrameChecksum(strFrame));

                // send it
                Log.Instance().Info("Tx: {0} -> {1}", strCmdId, ShortAddress.ToString("X"));
                SendStatus eStatus = m_clsZigBit.SendText(ShortAddress, strFrame);

                if (eStatus != SendStatus.eOK)
                {
                    Log.Instance().Err("Failed({0}) to send frame {1} to {2}",
                                       eStatus, strFrame, ShortAddress.ToString("X"));

                    // A send timeout after which the head has left the child table is reported as
                    // eNO_HEAD, so SendCommand does not try recovery for a head that is gone.
                    if (eStatus == SendStatus.eTIMEOUT)
                    {
                        if (!IsOnPAN)
                        {
                            eOpCode = OpCodes.eNO_HEAD;
                        }
                        else
                        {
                            eOpCode = OpCodes.eTIMEOUT;
                        }
                    }
                    else
                    {
                        eOpCode = OpCodes.eCOMMS_ERROR;
                    }
                }
                else if (eResponseType != CmdResponseType.eNONE)
                {
                    // wait for response
                    // could receive more than one frame in response, in which case
                    // concatenate the response data
                    List<string> astrFrames = new List<string>();
                    // -1 means no valid frame has arrived yet, values above 0 are the last
                    // countdown received in a multi-frame reply, and 0 means the reply is
                    // complete.
                    int nFrameNo = -1;   // initialize to -1 to know that first response is expected
                    Stopwatch clsFrameTimer = new Stopwatch();
                    clsFrameTimer.Start();
                    while ((nFrameNo != 0) && (eOpCode == OpCodes.eSUCCESS) &&
                           (clsFrameTimer.ElapsedMilliseconds < nMaxFrameWait_ms))
                    {
                        // wait for a response frame, within the time left for this frame instance,
                        // before timing out.
                        int nRemainingWait_ms = Math.Max(
                                0, (int)(nMaxFrameWait_ms - clsFrameTimer.ElapsedMilliseconds));
                        // The wait shrinks as time passes, so the whole reply shares one
                        // nMaxFrameWait_ms budget. The event is reset before the buffer is
                        // drained, so a frame added during the drain sets it again and is not
                        // lost.
                        if (m_clsDataEvent.WaitOne(nRemainingWait_ms, false))
                        {
                            // data has been received
                            m_clsDataEvent.Reset();

                            //retrieve any responses that have been generated

                            astrFrames.Clear();
                            // Frames are copied out under the same lock OnDataReceived uses to add
                            // them, and the shared list is emptied so no frame is handled twice.
                            lock (m_astrDataReceived)
                            {
                                astrFrames.AddRange(m_astrDataReceived);
                                m_astrDataReceived.Clear();
                            }

                            if (astrFrames.Count > 0)
                            {
                                // Frames left after the reply is complete are dropped with this
                                // local copy.
                                for (int nIndex = 0; (nIndex < astrFrames.Count) && (nFrameNo != 0); ++nIndex)
                                {
                                    if (!ProcessResponseFrame(astrFrames[nIndex],  chPS, eResponseType, ref nFrameNo, ref rstrResponse))
                                    {
                                        // error processing the response frames
                                        eOpCode = OpCodes.eCOMMS_ERROR;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                Log.Instance().Err("{0}: Data event triggered with no data", GetTypeOfHead());
                            }
                        }
                    }
                    clsFrameTimer.Stop();
                    Log.Instance().Info("Dx: {0}ms", clsFrameTimer.ElapsedMilliseconds);

                    // A failure already recorded in eOpCode is kept. Otherwise a missing end of
                    // reply becomes eTIMEOUT, logged as partial when part of a multi-frame reply
                    // arrived and as a plain timeout when nothing valid did.
                    if (nFrameNo != 0)
                    {
                        // didn't receive all the response frames
                        if (eOpCode == OpCodes.eSUCCESS)
                        {
                            if (nFrameNo > 0)
                            {
                                Log.Instance().Err("Only received partial response to frame {0} sent to {1}:" +
                                                   Environment.NewLine + "{2}",
                                                   strFrame, ShortAddress.ToString("X"), rstrResponse);
                            }
                            else
                            {
                                Log.Instance().Err("Timed out waiting on response to frame {0} sent to {1}",
                                                   strFrame, ShortAddress.ToString("X"));
                            }
                            eOpCode = OpCodes.eTIMEOUT;
                        }
                    }
                }
                else
                {
                    Log.Instance().Info("Tx: --No Response Expected");
                }
            }

            return eOpCode;
        }

        /// <summary>
        /// Checks one reply frame and appends its payload. It returns false only for a bad status
        /// character or an out-of-order countdown. A bad checksum, a foreign packet sequence
        /// character or a malformed frame is logged and skipped without touching rnFrameNo, so
        /// SendFrame keeps waiting.
        /// </summary>
        private static bool ProcessResponseFrame(string strFrame, char chPS,
            CmdResponseType eResponseType, ref int rnFrameNo, ref string rstrResponse)
        {
            bool bSuccess = true;

            try
            {
                // extract the status, packet sequence, and frame seqence numbers
                // and checksum
                char chStatus = strFrame[0];
                // The frame layout is status, payload, packet sequence character, two hex
                // countdown digits and checksum, counted from the end so the payload can vary in
                // length.
                char chPacketSequenceNo = strFrame[strFrame.Length - 4];
                int nFrameSequenceNo = Convert.ToInt16(strFrame.Substring(strFrame.Length - 3, 2), 16);
                char chFrameChecksum = strFrame[strFrame.Length - 1];

                // verify the frame checksum
                char chCalcChecksum = GetFrameChecksum(strFrame.Substring(0, strFrame.Length - 1));
                // The checksum is recomputed over everything except its own character, as
                // GetFrameChecksum does when sending.
                if (chFrameChecksum != chCalcChecksum)
                {
                    Log.Instance().Err("Invalid frame checksum:- Recevied '{0}', Expected '{1}'",
                                    chFrameChecksum, chCalcChecksum);
                }
                else if (chPacketSequenceNo != chPS)
			    {
				    // A different sequence character belongs to another command, such as a late
				    // reply after a timeout, so the frame is skipped, not treated as an error.
				    Log.Instance().Warn("Unexpected packet sequence number in frame: {0}", chPacketSequenceNo);
                }
                else if (chStatus != k_chGoodStatusResponse)
                {
                    // Any status other than '0' marks the head's answer as failed and ends the
                    // command with eCOMMS_ERROR.
                    Log.Instance().Err("Bad frame response status : {0}", chStatus);
				    bSuccess = false;
                }
                else if (rnFrameNo > 0 && nFrameSequenceNo != rnFrameNo - 1)
                {
                    // After the first frame each countdown must be exactly one less than the last;
                    // from "02" only "01" is accepted next.
                    Log.Instance().Err("Unexpected frame sequence number in frame: received={0}, current={1}",
                                    nFrameSequenceNo, rnFrameNo);
				    bSuccess = false;
                }
                else
                {
                    // update the frame no
                    if (eResponseType == CmdResponseType.eMULTI_FRAME)
                    {
                        // In multi-frame mode the first accepted frame may carry any countdown,
                        // and the reply ends when a frame with "00" arrives.
                        rnFrameNo = nFrameSequenceNo;
                    }
                    else
				    {
					    // In single-frame mode the first valid frame ends the wait whatever its
					    // countdown.
					    rnFrameNo = 0;	// no more responses expected
				    }

                    // could be a single status byte, check for data
                    if (strFrame.Length > k_nMinResponseFrameLength)
                    {
                        // The payload sits between the status character and the last four
                        // characters: "0ABCD!00X" yields "ABCD". A five-character frame carries
                        // only a status and adds nothing.
                        rstrResponse = rstrResponse + strFrame.Substring(1, strFrame.Length - k_nMinResponseFrameLength);
                    }
                }
            }
            catch (Exception clsException)
            {
                // bSuccess stays true here, so a malformed frame is ignored like a checksum
                // mismatch.
                Log.Instance().Err(clsException, "Badly formed response frame {0}", strFrame);
            }

            return bSuccess;
        }

        /// <summary>
        /// Adds the character codes and maps the sum onto the 95 printable characters from ' ' to
        /// '~'; "AB" gives 131, 131 % 95 = 36, and 36 + 32 = 68, which is 'D'.
        /// </summary>
        private static char GetFrameChecksum(string strFrame)
        {
            uint nSum = 0;
            foreach (char chChar in strFrame)
            {
                nSum += chChar;
            }
            return (char)((nSum % ('~' - ' ' + 1)) + ' ');
        }

        /// <summary>
        /// The synchronized static method locks on the type, so all heads share one counter and no
        /// two commands draw the same value at once.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        private static uint GetCmdSequenceNo()
        {
            // The counter starts at 0 and the first value returned is 1; after uint.MaxValue it
            // wraps to 0.
            if (c_nCmdSequenceNo == uint.MaxValue)
            {
                Log.Instance().Info("Wrap around of command sequence number");
                c_nCmdSequenceNo = 0;
            }
            else
            {
                c_nCmdSequenceNo++;
            }
            return c_nCmdSequenceNo;
        }

        /// <summary>
        /// Runs on the ZigBit event thread for every device's data, so frames from other addresses
        /// are ignored here.
        /// </summary>
        private void OnDataReceived(object clsSender, DataEventArgs clsEventArgs)
        {
            if (clsEventArgs.SrcAddr == ShortAddress)
            {
                // This flag is read without m_clsCmdLock, so data buffered here is only consumed
                // by the SendFrame wait loop of the running command.
                if (m_bCommandExecuting)
                {
                    Log.Instance().Info("Data received from {0}:{1}", ShortAddress.ToString("X"), clsEventArgs.Data);
                    lock (m_astrDataReceived)
                    {
                        m_astrDataReceived.Add(clsEventArgs.Data);
                    }
                    m_clsDataEvent.Set();
                }
                else
                {
                    Log.Instance().Err("Data received from {0}:{1} while not executing command",
                                       ShortAddress.ToString("X"), clsEventArgs.Data);
                }
            }
        }

        #endregion //Command helpers


        #region Static/Member variables
        /// <summary>
        /// eNONE makes SendFrame return as soon as the frame is sent; the other two values select
        /// how ProcessResponseFrame decides that a reply is complete.
        /// </summary>
        private enum CmdResponseType
        {
            eSINGLE_FRAME = 0,
            eMULTI_FRAME = 1,
            eNONE = 2,
        }

        public enum ExposureMode 
        {
            eSHORT_EXPOSURE = 0,
            eLONG_EXPOSURE = 1,
        }

        /// <summary>
        /// The shared counter behind GetCmdSequenceNo; it is only changed inside that synchronized
        /// method.
        /// </summary>
        private static uint c_nCmdSequenceNo = 0;

        private const double k_fBatteryVoltageScale = 100.0;
        private const double k_fTemperatureScaleFactor = 1.0;
        private const char k_chGoodStatusResponse = '0';

        private static readonly DateTime k_stcMinCalibDate = new DateTime(2011, 4, 8);
        private const double k_fPixelPitch_um = 7.0;

        // LINT_EXCEPTION_BEGIN [cs-10]
        private const int k_nDefaultFrameWait_ms = 1000;
        private const int k_nLongFrameWait_ms = 2000;

        /// <summary>
        /// The status character, packet sequence character, two countdown digits and checksum make
        /// five characters, so any extra characters are payload.
        /// </summary>
        private const int k_nMinResponseFrameLength = 5;    // CS + PS + FS + FCS
        private const int k_nMaxNumFrames = 256;
        // LINT_EXCEPTION_END
        private const int k_nMaxDataBytesPerFrame = 76;

        private const double k_fGReadingsScale = 30000.0;
        private const double k_fCentroidScale = 1000.0;
        private const double k_fBattVoltageScale = 100.0;

        private const int k_nFirmwareUpdateTimeout = 10000;    // allow 10 seconds to write each flash sector
        private const int k_nFirmwareWriteTimeout = 2000;    // allow 2 seconds to write a single hex rx'ed
        /// <summary>
        /// Compared with the decimal value of the head's four-digit hex version, which is 0x208.
        /// </summary>
        private const int k_nMinFirmwareVer = 520;

        /// <summary>
        /// Tells OnDataReceived whether to buffer incoming frames; it is set and cleared only
        /// inside SendCommand while holding m_clsCmdLock.
        /// </summary>
        private bool m_bCommandExecuting = false;
        /// <summary>
        /// Replaced by the constructor argument.
        /// </summary>
        private int m_nShortAddress = 65536;
        private HeadType m_eExpectedType = HeadType.eHEAD_UNKNOWN;
        private Device m_clsZigBit;

        /// <summary>
        /// Written on the ZigBit event thread and drained by SendFrame; every access locks on the
        /// list itself.
        /// </summary>
        private List<string> m_astrDataReceived = new List<string>();
        /// <summary>
        /// Held for a whole command, including all reply waits, so a second command on the same
        /// head blocks until the first finishes.
        /// </summary>
        private object m_clsCmdLock = new object();
        private Range<int> m_stcPeakRange = new Range<int>();
        /// <summary>
        /// Starting at construction time makes the first GetTemperatures call refresh at once.
        /// </summary>
        private DateTime m_stcTemperatureTime = DateTime.Now;
        private double m_fInternalTemperature = double.NaN;
        private double m_fExternalTemperature = double.NaN;

        private HeadVariant m_eVariant;
        /// <summary>
        /// Set from the status reply's date field; MinValue means not yet read or unparsable.
        /// </summary>
        private DateTime m_stcCalDate = DateTime.MinValue;

        // sync object which will be set when a frame of data has been received
        private ManualResetEvent m_clsDataEvent = new ManualResetEvent(false);

        /// <summary>
        /// Filled once in the constructor and never changed afterwards.
        /// </summary>
        private readonly Dictionary<int, ChipOrientation> m_mapOrientationResponseIndexes = new Dictionary<int,ChipOrientation>();
        #endregion //Static/Member variables


        #region Other

        /// <summary>
        /// Paired means a head type was configured for this object; it does not depend on what the
        /// head itself reports.
        /// </summary>
        private bool IsPaired { get { return (m_eExpectedType != HeadType.eHEAD_UNKNOWN); } }

        #endregion //Other
    }
}
