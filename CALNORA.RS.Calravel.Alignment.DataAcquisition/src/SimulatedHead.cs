using System;
using System.Text;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Class to simulate reading data from an alignment head
    /// </summary>
    internal class SimulatedHead : AlignmentHead
    {
        #region CONSTRUCTORS
        /// <summary>
        /// Class constructor
        /// </summary>
        /// <param name="eType">Type of alignment head to simulate</param>
        /// <param name="eDesignation">Function of alignment head to simulate</param>
        public SimulatedHead(HeadType eType, HeadDesignation eDesignation)
        {
            SetTypeOfHead(eType);
            Designation = eDesignation;
        }
        #endregion
        // Public operations
        #region OVERRIDE OPERATIONS
        #region PUBLIC OPERATIONS
        /// <summary>
        /// Pair head with measurement datum
        /// For the simulated alignment head this always succeeds
        /// </summary>
        /// <returns></returns>
        public override bool Pair()
        {
            return true;
        }
        /// <summary>
        /// Initialise head by establishing comms with the PC side simulator
        /// </summary>
        /// <returns>OpCodes.eSUCCESS on success else an error code</returns>
        public override OpCodes Init()
        {
            if (m_clsTcpComms.Init(this))
            {
                return (OpCodes.eSUCCESS);
            }
            else
            {
                return (OpCodes.eCOMMS_ERROR);
            }
        }
        #endregion
        // Public properties
        #region PUBLIC PROPERTIES
        /// <summary>
        /// The location designation of the alignment head i.e. either stationary or moveable
        /// </summary>
        public override HeadDesignation Designation
        {
            get
            { return (base.Designation); }
            set
            {
                base.Designation = value;
                m_clsTcpComms.UpdateHeadDesignation();
            }
        }
        /// <summary>
        /// Get the amount needed to adjust a sensor reading for the distance between the sensor
        /// and the measurement datum
        /// </summary>
        public override double SensorToMeasDatumAdjustment
        {
            get
            { return (k_fSensorToMeasDatumAdjustmentV1); }
        }
        /// <summary>
        /// Get the short address of the alignment head
        /// </summary>
        public override int ShortAddress
        {
            get
            { return ((GetTypeOfHead() == HeadType.eHEAD_A) ? (1) : (2)); }
        }

        #endregion
        #region FACTORY OPERATIONS
        #region PUBLIC FACTORY OPERATIONS
        /// <summary>
        /// Get the paired status of the alignment head
        /// Always returns ePAIRED_AND_PRESENT for the simulated head
        /// </summary>
        /// <returns></returns>
        public override HeadPairedStatus GetPairedStatus()
        { return (HeadPairedStatus.ePAIRED_AND_PRESENT); }
        /// <summary>
        /// Get the variant (HW model number) of the alignment head
        /// Return HeadVariant.eHEAD_v2 for the simulated alignment head.
        /// </summary>
        /// <returns></returns>
        public override HeadVariant GetVariant()
        { return (HeadVariant.eHEAD_v2); }
        /// <summary>
        /// Always return DateTime.MinValue (not supported for simulated head)
        /// </summary>
        /// <returns></returns>
        public override DateTime GetCalibrationDate()
        { return (DateTime.MinValue); }
        /// <summary>
        /// Get if head is on the PAN
        /// Always returns TRUE for simulated head
        /// </summary>
        public override bool IsOnPAN
        {
            get
            { return (true); }
        }
        /// <summary>
        /// Get the firmware version
        /// Always returns 0x1010 for the simulated head.
        /// </summary>
        /// <param name="rnFwVer"></param>
        /// <returns>OpCodes.eSUCCESS</returns>
        public override OpCodes GetFirmwareVersion(out int rnFwVer)
        {
            rnFwVer = 0x1010;
            return (OpCodes.eSUCCESS);
        }
        /// <summary>
        /// Get ZigBit firmware versions
        /// Always returns v0.0.0 for simulated head.
        /// </summary>
        /// <param name="rclsSerialNetVer">OUT - SerialNet firmware version number</param>
        /// <param name="rclsBitCloudVer">OUT - BitCloud firmware version number</param>
        /// <returns>OpCodes.eSUCCESS</returns>
        public override OpCodes GetZigbitFwVersion(out System.Version rclsSerialNetVer, out System.Version rclsBitCloudVer)
        {
            rclsBitCloudVer = new Version(0, 0, 0);
            rclsSerialNetVer = new Version(0, 0, 0);
            return (OpCodes.eSUCCESS);
        }
        /// <summary>
        /// Gets the status data for the simulated head
        /// </summary>
        /// <param name="rclsStatusData">OUT - Status data</param>
        /// <returns>OpCodes.eSUCCESS</returns>
        public override OpCodes GetStatusData(out AlignmentHead.StatusData rclsStatusData)
        {
            rclsStatusData = new StatusData(GetTypeOfHead(), 1, false);
            return (OpCodes.eSUCCESS);
        }
        #endregion
        #region FILE UPDATE OPERATIONS
        #region PUBLIC FILE UPDATE OPERATIONS
        /// <summary>
        /// Sends a block of firmware update text to the simulated alignment head.  This is ignored for the simulated alignment sensor.
        /// </summary>
        /// <param name="strHexData">Hex text block</param>
        /// <returns>OpCodes.eSUCCESS</returns>
        public override OpCodes SendFirmwareUpdate(string strHexData)
        {
            // Do nothing for simulated head
            return (OpCodes.eSUCCESS);
        }
        /// <summary>
        /// Starts the simulated head updating its firmware.  For the simulated alignment sensor this only logs
        /// the number of lines sent.
        /// </summary>
        /// <param name="nNumLinesSent">Number of lines of firmware update text sent</param>
        /// <returns>OpCodes.eSUCCESS</returns>
        public override OpCodes WriteFirmwareUpdate(int nNumLinesSent)
        {
            Log.Instance().Info("{0} lines of hex data sent to {1}", nNumLinesSent, ToString());
            return (OpCodes.eSUCCESS);
        }

        #endregion
        #endregion
        #endregion
        #endregion
        #region NON-PUBLIC OPERATIONS
        #region NON-PUBLIC FACTORY OPERATIONS
        /// <summary>
        /// Get the battery voltage from the PC side simulator
        /// </summary>
        /// <param name="rfBatteryVoltage"></param>
        /// <returns></returns>
        protected override OpCodes GetBatteryVoltage(ref double rfBatteryVoltage)
        {
            OpCodes eOpCodes = OpCodes.eSUCCESS;
            string strRx = string.Empty;
            try
            {
                strRx = m_clsTcpComms.Transact("?Battery: " + GetTypeOfHead().ToString());
                if (string.IsNullOrEmpty(strRx))
                {
                    throw (new ApplicationException("Null battery string read"));
                }
                rfBatteryVoltage = Convert.ToDouble(strRx);
            }
            catch (Exception srcEx)
            {
                Log.Instance().Err(srcEx, "SimulatedHead.GetBatteryVoltage, strRx={0}", strRx);
                eOpCodes = OpCodes.eCOMMS_ERROR;
            }
            return (eOpCodes);
        }
        #endregion
        #region NON-PUBLIC NON-FACTORY OPERATIONS
        /// <summary>
        /// Simulates the reading of the centroid data from the alignment head
        /// </summary>
        /// <param name="rclsResponseData">OUT - Simulated centroid data</param>
        /// <returns>OpCodes.eSUCCESS if successful else an error code</returns>
        public OpCodes DoReadCentroidValue(ref AlignmentData rclsResponseData)
        {
            OpCodes eOpCodes = OpCodes.eSUCCESS;
            string strRx = string.Empty;
            try
            {
                strRx = m_clsTcpComms.Transact("?Centroid: " + GetTypeOfHead().ToString());
                double fCentroid = double.Parse(strRx);   // null (no reply) throws, unlike Convert.ToDouble
                CentroidData clsCentroidData = new CentroidData(this.Designation);
                clsCentroidData.Centroid = fCentroid;
                rclsResponseData = clsCentroidData;
            }
            catch (Exception srcEx)
            {
                Log.Instance().Err(srcEx, "SimulatedHead.DoReadCentroidValue, strRx='{0}'", strRx);
                eOpCodes = OpCodes.eCOMMS_ERROR;
            }
            return (eOpCodes);
        }
        /// <summary>
        /// Simulates the reading of the inclinometer data from the alignment head
        /// </summary>
        /// <param name="rclsResponseData">OUT - Simulated inclinometer data</param>
        /// <returns>OpCodes.eSUCCESS if successful else an error code</returns>
        public OpCodes DoReadInclinometer(ref AlignmentData rclsResponseData)
        {
            OpCodes eOpCodes = OpCodes.eSUCCESS;
            string strRx = string.Empty;
            try
            {
                // Read in X and Y angle components from the simulator
                strRx = m_clsTcpComms.Transact("?Inclinometer: " + GetTypeOfHead().ToString());
                string[] astrAngles = strRx.Split(new char[] { '+' });
                double fX = Convert.ToDouble(astrAngles[0]);
                double fY = Convert.ToDouble(astrAngles[1]);

                // Construct C# inclinometer object from X & Y angles
                InclinometerData clsInclinometerData = new InclinometerData(this.Designation);
                clsInclinometerData.Angle = UnitsManager.Instance().ToBase(Math.Atan2(fY, fX), UnitsManager.Unit.eRADIAN);
                // Remember to adjust the reading if necessary for the stationary heads
                if (Designation == HeadDesignation.eSTATIONARY)
                {
                    clsInclinometerData.Angle = MirrorAngle(clsInclinometerData.Angle);
                }
                rclsResponseData = clsInclinometerData;
            }
            catch (Exception srcEx)
            {
                Log.Instance().Err(srcEx, "SimulatedHead.DoReadInclinometer, strRx={0}", strRx);
                eOpCodes = OpCodes.eCOMMS_ERROR;
            }
            return (eOpCodes);
        }
        /// <summary>
        /// Simulates the reading of the temperature data from the alignment head
        /// </summary>
        /// <param name="rclsResponseData">OUT - Simulated temperature data</param>
        /// <returns>OpCodes.eSUCCESS if successful else an error code</returns>
        public OpCodes DoReadTemperatures(ref AlignmentData rclsResponseData)
        {
            // Ask for internal temperature
            double fInternal = 0.0, fExternal = 0.0;
            OpCodes eOpCodes = GetTemperatures(ref fInternal, ref fExternal);
            if (eOpCodes == OpCodes.eSUCCESS)
            {
                TemperatureData clsTemperatureData = new TemperatureData(this.Designation);
                clsTemperatureData.Internal = fInternal;
                clsTemperatureData.External = fExternal;
                rclsResponseData = clsTemperatureData;
            }
            return (eOpCodes);
        }
        /// <summary>
        /// Get the internal and external temperatures of the alignment head
        /// </summary>
        /// <param name="rfInternal">OUT - Temp of head in base units</param>
        /// <param name="rfExternal">OUT - Ambient temp in base units</param>
        /// <returns>OpCodes.eSUCCESS or error code</returns>
        protected override OpCodes GetTemperatures(ref double rfInternal, ref double rfExternal)
        {
            OpCodes eOpCodes = OpCodes.eSUCCESS;
            string strRx = string.Empty;
            try
            {
                // Ask for temperature
                strRx = m_clsTcpComms.Transact("?Temperature: " + GetTypeOfHead().ToString());
                rfExternal = double.Parse(strRx);   // null (no reply) throws, unlike Convert.ToDouble
                rfInternal = rfExternal + 1.33;
                rfInternal = UnitsManager.Instance().ToBase(rfInternal, UnitsManager.Unit.eDEGREES_C);
                rfExternal = UnitsManager.Instance().ToBase(rfExternal, UnitsManager.Unit.eDEGREES_C);
            }
            catch (Exception srcEx)
            {
                Log.Instance().Err(srcEx, "SimulatedHead.GetTemperatures, strRx={0}", strRx);
                eOpCodes = OpCodes.eCOMMS_ERROR;
            }
            return (eOpCodes);
        }
        /// <summary>
        /// Use standard (full accuracy) timer for generating timings
        /// </summary>
        /// <returns></returns>
        private double AutoGenerateGetTime()
        {
            return ((Double)Environment.TickCount / 1000);
        }
        #endregion
        #endregion
        #region TYPES AND CONSTANTS
        /// <summary>
        /// Inner class that handles sending data to the PC simulator
        /// </summary>
        private class TcpCommsClient
        {
            #region OPERATIONS
            #region PUBLIC OPERATIONS
            /// <summary>
            /// Initialise the TCP client in the current thread.
            /// </summary>
            /// <param name="clsHead"></param>
            /// <returns></returns>
            public bool Init(AlignmentHead clsHead)
            {
                DeInit();
                m_clsHead = clsHead;
                return (InitTcpClient(GetServerAddress()));
            }
            /// <summary>
            /// Transact one send-receive message on a dedicated worker thread of the TCP client.
            /// </summary>
            /// <param name="strTx"></param>
            /// <returns></returns>
            public string Transact(string strTx)
            {
                m_strRx = string.Empty;
                for (int nRetry = 0; (!(nRetry >= 2)) && (string.IsNullOrEmpty(m_strRx)); nRetry++)
                {
                    try
                    {
                        // Set up data and signal the dedicated TCP client thread
                        m_strTx = strTx;
                        m_evtThreadExit.Reset();
                        // No need to auto-reset as we won't spread the event to other threads
                        System.Threading.Thread thdTcpClient = new System.Threading.Thread(ClientThread);
                        thdTcpClient.Start();

                        // Block until exit signal from the thread
                        if (false == m_evtThreadExit.WaitOne(2000, false))
                        {
                            thdTcpClient.Abort();
                            m_strRx = string.Empty;
                        }
                    }
                    catch (Exception srcEx)
                    {
                        Log.Instance().Err(srcEx, "TcpCommsClient.Transact, nRetry={0}", nRetry);
                        // Try to recover comms
                        Init(m_clsHead);
                    }
                }
                return (m_strRx);
            }
            /// <summary>
            /// Gracefully de-initialise the TCP client.
            /// Shuts down the comms
            /// </summary>
            public void DeInit()
            {
                if (m_clsTcpClient != null)
                {
                    m_clsTcpClient.Close();
                    m_clsTcpClient = null;
                }
            }
            /// <summary>
            /// Update the head designation
            /// </summary>
            public void UpdateHeadDesignation()
            {
                // If we have any actual designation coming through, then relay it
                if ((m_clsHead != null) && (m_clsHead.Designation != HeadDesignation.eUNASSIGNED))
                {
                    // Send new designation to server
                    WriteTcp("!Designation: " + m_clsHead.Designation.ToString());
                }
            }
            #endregion
            #region NON-PUBLIC OPERATIONS
            /// <summary>
            /// A TCP client running in a thread of its own
            /// </summary>
            private void ClientThread()
            {
                // Write and read for a short while
                WriteTcp(m_strTx);
                m_strRx = ReadTcp();
                m_evtThreadExit.Set();
            }
            #endregion
            #region NON-PUBLIC FACTORY OPERATIONS
            /// <summary>
            /// Initialise the TCPIP Client object.
            /// This object will fail to initialise if the server is not running so we cannot communicate with the simulated head
            /// </summary>
            /// <param name="clsServerAddress"></param>
            /// <returns></returns>
            private bool InitTcpClient(System.Net.IPEndPoint clsServerAddress)
            {
                bool bOk = false;
                if (clsServerAddress != null)
                {
                    try
                    {
                        if (m_clsTcpClient != null)
                        {
                            m_clsTcpClient.Close();
                        }
                        m_clsTcpClient = new System.Net.Sockets.TcpClient();
                        m_clsTcpClient.Connect(clsServerAddress);
                        // Tell the server which head we are
                        bOk = WriteTcp("!Type: " + m_clsHead.GetTypeOfHead().ToString());

                        // Send new designation to server
                        UpdateHeadDesignation();
                    }
                    catch (System.Exception srcEx)
                    {
                        Log.Instance().Err(srcEx);
                        if (m_clsTcpClient != null)
                        {
                            m_clsTcpClient.Close();
                            m_clsTcpClient = null;
                        }
                        bOk = false;
                    }
                }
                return (bOk);
            }
            /// <summary>
            /// Get the network location of the PC-based simulator
            /// </summary>
            /// <returns></returns>
            private System.Net.IPEndPoint GetServerAddress()
            {
                System.Net.IPEndPoint clsServerAddress = null;
                try
                {
                    // Get address and port via a file placed on the device storage
                    string strFilePath = "\\ActiveSyncServer.txt";
                    using (System.IO.StreamReader clsFile = new System.IO.StreamReader(strFilePath))
                    {
                        string strAddress = clsFile.ReadLine();
                        clsFile.Close();
                        string[] astrAddress = strAddress.Split(new char[] { ':' });
                        System.Net.IPAddress clsIP = System.Net.IPAddress.Parse(astrAddress[0]);
                        int nPort = Convert.ToInt32(astrAddress[1]);
                        clsServerAddress = new System.Net.IPEndPoint(clsIP, nPort);
                    }
                }
                catch (System.Exception srcEx)
                {
                    Log.Instance().Err(srcEx);
                    clsServerAddress = null;
                }
                return (clsServerAddress);
            }
            #endregion
            #region NON-PUBLIC NON-FACTORY OPERATIONS
            /// <summary>
            /// Convert a string to a byte array to avoid the .Net library endian issues.
            /// </summary>
            /// <param name="strText"></param>
            /// <returns></returns>
            private byte[] StrToByteArray(string strText)
            {
                System.Text.UTF8Encoding clsEncoding = new System.Text.UTF8Encoding();
                return (clsEncoding.GetBytes(strText));
            }
            /// <summary>
            /// Convert a string from a byte array to avoid the .Net library endian issues.
            /// </summary>
            /// <param name="abyBuf"></param>
            /// <returns></returns>
            private string StrFromByteArray(byte[] abyBuf)
            {
                System.Text.UTF8Encoding clsEncoding = new System.Text.UTF8Encoding();
                return (clsEncoding.GetString(abyBuf, 0, abyBuf.Length));
            }
            /// <summary>
            /// Send some bytes to the PC-based simulator server.
            /// </summary>
            /// <param name="strTxt">Text to send</param>
            /// <returns></returns>
            private bool WriteTcp(string strTxt)
            {
                bool bSentOk = false;
                if (m_clsTcpClient != null)
                {
                    try
                    {
                        System.Net.Sockets.NetworkStream clsNetStream = m_clsTcpClient.GetStream();
                        if ((clsNetStream != null) && (strTxt.Length > 0))
                        {
                            // Write the size header to the stream
                            byte[] abyTxt = StrToByteArray(strTxt);
                            int nSize = abyTxt.Length;
                            clsNetStream.WriteByte((byte)((nSize >> 24) & 0xff));
                            clsNetStream.WriteByte((byte)((nSize >> 16) & 0xff));
                            clsNetStream.WriteByte((byte)((nSize >> 8) & 0xff));
                            clsNetStream.WriteByte((byte)((nSize) & 0xff));
                            // Now write the actual data
                            clsNetStream.Write(abyTxt, 0, nSize);
                        }
                        bSentOk = true;
                    }
                    catch (System.Exception srcEx)
                    {
                        Log.Instance().Err(srcEx);
                        if (m_clsTcpClient != null)
                        {
                            m_clsTcpClient.Close();
                            m_clsTcpClient = null;
                        }
                        bSentOk = false;
                    }
                }
                return (bSentOk);
            }
            /// <summary>
            /// Read some bytes from the PC-based simulator server
            /// </summary>
            /// <returns>Text read.</returns>
            private string ReadTcp()
            {
                string pstrData = null;
                if (m_clsTcpClient != null)
                {
                    try
                    {
                        System.Net.Sockets.NetworkStream clsNetStream = m_clsTcpClient.GetStream();
                        // Read the header first, this tells us how much data we are expecting
                        int nLen = 0, nNextByte;
                        // NetworkStream.ReadByte returns -1 on end of stream so use this as loop terminator
                        if ((nNextByte = clsNetStream.ReadByte()) != -1)
                        {
                            nLen |= nNextByte << 24;
                            if ((nNextByte = clsNetStream.ReadByte()) != -1)
                            {
                                nLen |= nNextByte << 16;
                                if ((nNextByte = clsNetStream.ReadByte()) != -1)
                                {
                                    nLen |= nNextByte << 8;
                                    if ((nNextByte = clsNetStream.ReadByte()) != -1)
                                    {
                                        nLen |= nNextByte;
                                        // Now read the data, indicating the maximum number of bytes expected
                                        byte[] abyBuf = new byte[nLen];
                                        nLen = clsNetStream.Read(abyBuf, 0, nLen); // Reads back how many were actually read
                                        if (nLen == abyBuf.Length)
                                        {
                                            // It was all received, convert to a string
                                            pstrData = StrFromByteArray(abyBuf);
                                        }
                                        else
                                        {
                                            nNextByte = -1;  // Trigger shutting the thing down
                                        }
                                    }
                                }
                            }
                        }
                        // Clean up on error or end of stream
                        if ((nNextByte == -1) && (m_clsTcpClient != null))
                        {
                            m_clsTcpClient.Close();
                            m_clsTcpClient = null;
                        }
                    }
                    catch (System.Exception srcEx)
                    {
                        Log.Instance().Err(srcEx);
                        if (m_clsTcpClient != null)
                        {
                            m_clsTcpClient.Close();
                            m_clsTcpClient = null;
                        }
                    }
                }
                return (pstrData);
            }
            #endregion
            #endregion
            #region DATA
            /// <summary>
            /// TCP client
            /// </summary>
            private System.Net.Sockets.TcpClient m_clsTcpClient;
            /// <summary>
            /// The head that this client objects relates to
            /// </summary>
            private AlignmentHead m_clsHead;
            // Message request-response handling
            private System.Threading.ManualResetEvent m_evtThreadExit = new System.Threading.ManualResetEvent(false); // no spreading so no need to autoreset
            private string m_strTx = string.Empty;
            private string m_strRx = string.Empty;
            #endregion
        }

        #endregion
        #region DATA
        TcpCommsClient m_clsTcpComms = new TcpCommsClient();

        #endregion
    }
}
