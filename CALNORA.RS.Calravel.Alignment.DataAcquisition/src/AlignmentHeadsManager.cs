/*
 * Drives the wireless link between a handheld acting as ZigBit network coordinator and its two
 * alignment heads, and can swap in simulated heads instead. At construction it loads or creates
 * the PAN, handheld and head settings held in an XML file, pushes them to the module and builds
 * the paired head list from the stored head rows. Starting a PAN initialises the module, after
 * which the module's mode-change events drive CommsStatus and, on the first ready after each
 * start, check or restore the handheld's extended address and query firmware versions. A power-up
 * shuts the module down and restarts the last active PAN through the same mode events, and a
 * pending power-up also cancels comms recovery. Head and module firmware updates stream file lines
 * to the target and report progress through events.
 */
using CALNORA.RS.Calravel.Framework.Comms;
using CALNORA.RS.Calravel.Framework.Comms.ZigBit;
using CALNORA.RS.Calravel.Framework.Platform;
using CALNORA.RS.Calravel.Framework.Platform.PdkApi;
using CALNORA.RS.Calravel.Framework.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition
{
    /// <summary>
    /// Manages the alignment heads, including a simulation mode.
    /// </summary>
    public sealed class AlignmentHeadsManager : IDisposable, IPowerNotify
    {
        /// <summary>
        /// Name of the configuration file.
        /// </summary>
        private const string k_strZigBitConfigFile = "ZigBitConfig.xml";

        /// <summary>
        /// Receives the new status; raised only from the CommsStatus setter, and only when the
        /// value actually differs from the previous one.
        /// </summary>
        public delegate void CommsStatusHandler(CommsStatus eCommsStatus);

        /// <summary>
        /// Exceptions thrown by subscribers are caught and logged as warnings by the setter, so
        /// they never interrupt the mode-change handling that set the status.
        /// </summary>
        public event CommsStatusHandler CommsStatusChanged;

        /// <summary>
        /// Raised from OnZigBitNetworkParamsUpdated when a device joins or leaves the network, so
        /// listeners can call GetUnpairedHeads again.
        /// </summary>
        public event Action AvailableHeadsChanged;

        /// <summary>
        /// Raised by PerformCommsRecovery just before the module's error recovery runs; it is not
        /// raised when a power-up was signalled during the initial wait.
        /// </summary>
        public event Action CommsRecoveryInitiated;

        /// <summary>
        /// Raised after the module's error recovery returns, whether it succeeded or failed.
        /// </summary>
        public event Action CommsRecoveryComplete;

        /// <summary>
        /// nCurrent of nTotal lines sent; the ZigBit head update reports 1-based counts after each
        /// line, while the hex update reports the count already sent before each line and once more
        /// after the final write.
        /// </summary>
        public delegate void FirmwareUpdateStatus(HeadType eHead, int nCurrent, int nTotal);

        public event FirmwareUpdateStatus FirmwareUpdateStatusChanged;

        /// <summary>
        /// Carries the module's own firmware update completion status unchanged.
        /// </summary>
        public delegate void ZigbitFwUpdateCompleteHandler(FirmwareUpdateCompletion eStatus);

        public event ZigbitFwUpdateCompleteHandler ZigbitFwUpdateComplete;

        /// <summary>
        /// Carries the module's own progress percentage unchanged.
        /// </summary>
        public delegate void ZigbitFwUpdateProgressHandler(int nPercentComplete);

        public event ZigbitFwUpdateProgressHandler ZigbitFwUpdateProgress;

        /// <summary>
        /// Passes both the parsed versions and the raw strings they were parsed from.
        /// </summary>
        public delegate void ZigbitVersionCheckedHandler(Version clsSerialNetVer, string strSerialNetVer, Version clsBitCloudVer, string strBitCloudVer);

        public event ZigbitVersionCheckedHandler ZigbitVersionChecked;

        /// <summary>
        /// Instance initialized to hold (usually) 2 heads with paired head designations
        /// </summary>
        private List<AlignmentHead> m_lstPairedHeads = new List<AlignmentHead>();

        /// <summary>
        /// Zigbit network communication device
        /// </summary>
        private Device m_clsZigBit = new Device();

        /// <summary>
        /// Dataset read from and written to ZigBitConfig.xml under the user path; holds PAN,
        /// Handheld and Heads tables, and InitPANConfig guarantees the first two each have a row
        /// before PANConfig or HandheldConfig is read.
        /// </summary>
        private ZigBitConfig m_clsZigBitConfig = new ZigBitConfig();

        /// <summary>
        /// Backing field for CommsStatus; assign through the property so that listeners are
        /// notified.
        /// </summary>
        private CommsStatus m_eCommsStatus;

        /// <summary>
        /// Set when a saved extended address has been pushed to the module and the module shut
        /// down; the next uninitialised mode then calls Initialise directly instead of reporting
        /// not-initialised.
        /// </summary>
        private bool m_bReinitNetwork;

        /// <summary>
        /// Set by OnPowerUp when the module was active; the next uninitialised mode re-enables the
        /// last active PAN.
        /// </summary>
        private bool m_bRestartNetwork;

        /// <summary>
        /// Re-armed by InitPAN so the first ready after each start validates the extended address;
        /// the direct Initialise in the restore path leaves it false, so the second ready goes
        /// straight to eREADY.
        /// </summary>
        private bool m_bCheckExtendedAddress = true;

        /// <summary>
        /// True while a version query is owed; it is issued at the next ready, or at once by
        /// UpdateZigbitFirmwareVersion when comms are already ready.
        /// </summary>
        private bool m_bCheckVersion = true;

        /// <summary>
        /// Set only when the module reports its versions; until then the Version properties return
        /// 0.0.0 instead of parsing the strings.
        /// </summary>
        private bool m_bVersionValid = false;

        /// <summary>
        /// Placeholder until the module reports; UpdateZigbitFirmwareVersion empties it while a new
        /// query is pending.
        /// </summary>
        private string m_strSerialNetVersion = "?.??";

        private string m_strBitCloudVersion = "?.??";

        /// <summary>
        /// Signalled by OnPowerUp and reset at the first ready after a start; PerformCommsRecovery
        /// waits on it so a power-up restart is not disturbed by recovery.
        /// </summary>
        private AutoResetEvent m_evtPowerHandler = new AutoResetEvent(false);

        /// <summary>
        /// Singleton
        /// </summary>
        /// <returns></returns>
        public static AlignmentHeadsManager Instance()
        {
            // Every caller, including SwapHeadsDesignation, reaches the paired heads and module
            // through this shared instance.
            return Singleton<AlignmentHeadsManager>.Instance();
        }

        /// <summary>
        /// Order matters: power registration, then config load (which configures the module and
        /// builds the heads), then module event hooks; nothing here starts the network, which waits
        /// for EnablePairingPAN or EnableOperatingPAN.
        /// </summary>
        private AlignmentHeadsManager()
        {
            IsDisposed = false;
            // Must be false before InitPANConfig so CreatePairedHeads builds physical heads from
            // the stored head rows.
            IsSimulating = false;

            // Register with handler for OnPowerOff and OnPowerOn events.
            PowerHandler.Instance().Register(this);

            // Reads or creates the config, sets port, channel mask, short address, handshaking and
            // coordinator role on the module, builds paired heads and saves.
            InitPANConfig();

            // These handlers stay attached until DisposeManaged, which DisposeUnmanaged relies on
            // while it waits for shutdown.
            m_clsZigBit.ModeChanged += OnZigBitModeChanged;
            m_clsZigBit.NetworkParamsUpdated += OnZigBitNetworkParamsUpdated;
            m_clsZigBit.VersionChecked += OnZigBitVersionChecked;
            m_clsZigBit.FirmwareUpdateComplete += OnZigBitFirmwareUpdateComplete;
            m_clsZigBit.FirmwareUpdateProgress += OnZigBitFirmwareUpdateProgress;
        }

        #region Event Handling

        /// <summary>
        /// Relays the module's firmware progress to ZigbitFwUpdateProgress subscribers.
        /// </summary>
        private void OnZigBitFirmwareUpdateProgress(object clsSender, FirmwareUpdateProgressEventArgs clsEventArgs)
        {
            if (ZigbitFwUpdateProgress != null)
            {
                ZigbitFwUpdateProgress(clsEventArgs.Progress);
            }
        }

        /// <summary>
        /// Relays the module's firmware completion to ZigbitFwUpdateComplete subscribers.
        /// </summary>
        private void OnZigBitFirmwareUpdateComplete(object clsSender, FirmwareUpdateCompletionEventArgs clsEventArgs)
        {
            if (ZigbitFwUpdateComplete != null)
            {
                ZigbitFwUpdateComplete(clsEventArgs.CompletionStatus);
            }
        }

        /// <summary>
        /// Only join and leave notifications matter here; any other network parameter update, or a
        /// missing args object, raises nothing.
        /// </summary>
        private void OnZigBitNetworkParamsUpdated(object clsSender, ZigBitEventArgs clsEventArgs)
        {
            // If head list changed, invoke available heads changed event.
            if (AvailableHeadsChanged != null &&
                clsEventArgs != null)
            {
                // A substring test, so any event name containing either token counts as a change
                // in the set of available heads.
                if (clsEventArgs.EventName.Contains("CHILD_LOST") ||
                    clsEventArgs.EventName.Contains("CHILD_JOINED"))
                {
                    AvailableHeadsChanged();
                }
            }
        }

        /// <summary>
        /// Maps the module's current mode, read from the module itself rather than from the event
        /// args, onto CommsStatus and carries out any pending reinitialise or restart.
        /// </summary>
        private void OnZigBitModeChanged(object clsSender, ZigBitEventArgs clsEventArgs)
        {
            Mode eMode = m_clsZigBit.CommsMode;

            switch (eMode)
            {
                case Mode.eMODE_UNINITIALISED:
                    // Restore path: the status is left unchanged, so listeners do not see
                    // not-initialised between the shutdown and the reinitialisation.
                    if (m_bReinitNetwork)
                    {
                        m_bReinitNetwork = false;
                        // Initialise picks up the extended address and overwrite flag set in
                        // OnZigBitModeReady.
                        m_clsZigBit.Initialise();
                    }
                    else
                    {
                        // Set before the restart below because InitPAN refuses to start while the
                        // status is eNOT_READY or eREADY.
                        CommsStatus = CommsStatus.eNOT_INITIALISED;

                        if (m_bRestartNetwork)
                        {
                            m_bRestartNetwork = false;
                            // Restarts whichever PAN was last active, as recorded in ActivePAN.
                            EnableActivePAN();
                        }
                    }

                    break;

                case Mode.eMODE_INITIALISING:
                case Mode.eMODE_SHUTDOWN:
                    // Both transitional modes report eNOT_READY, which also blocks InitPAN until
                    // the module settles.
                    CommsStatus = CommsStatus.eNOT_READY;
                    break;

                case Mode.eMODE_AWAITING_RESPONSE:
                    // A command's round trip: the module stays in the state it was in
                    break;

                case Mode.eMODE_READY:
                    // Ready handling may itself start a shutdown, so the status is not set here.
                    OnZigBitModeReady();
                    break;

                default:
                    Log.Instance().Err("Invalid/unexpected ZigBit comms mode received {0}", eMode);
                    CommsStatus = CommsStatus.eERROR;
                    // Pending flags are cleared so a later uninitialised mode neither
                    // reinitialises nor restarts after an error.
                    m_bReinitNetwork = false;
                    m_bRestartNetwork = false;
                    break;
            }

            // Logged for every mode, including the awaiting-response case that leaves the status
            // untouched.
            Log.Instance().Info("ZigBit mode changed to {0}, comms status set to {1}", eMode, CommsStatus);
        }

        /// <summary>
        /// On the first ready after a start there are three outcomes: the module's extended address
        /// is valid and is saved, it is invalid but a valid saved one is restored through shutdown
        /// and reinitialise, or neither holds and the module is shut down.
        /// </summary>
        private void OnZigBitModeReady()
        {
            if (m_bCheckExtendedAddress)
            {
                // Cleared first so the ready that follows a restore takes the else branch and
                // reports eREADY without checking again.
                m_bCheckExtendedAddress = false;
                // The network is up again after any power-up: later comms failures are recovered
                m_evtPowerHandler.Reset();

                // Valid case: the module's address becomes the saved reference for future
                // restores.
                if (m_clsZigBit.IsExtendedAddressValid())
                {
                    // We have a valid extended address, update the handheld config entry so
                    // we can restore from it in future as required.
                    Log.Instance().Info("Handheld extended address {0}", m_clsZigBit.ExtendedAddress);
                    // Stored in the Handheld row, which GetHandheldMACAddress and InitPAN read
                    // later.
                    HandheldConfig.ExtendedAddress = m_clsZigBit.ExtendedAddress;
                    // Persisted at once so the address survives a restart of the program.
                    SavePANConfig();

                    // Consider ze-boots operational at this point.
                    CommsStatus = CommsStatus.eREADY;
                }
                else if (!HandheldConfig.IsExtendedAddressNull() &&
                         Device.IsExtendedAddressValid(HandheldConfig.ExtendedAddress))
                {
                    // We do not have a valid extended address, but we have a valid address in
                    // config, so restore it to the device.  ZigBit will have to be reinitialized
                    // before it comes back to ready.
                    Log.Instance().Warn("Invalid extended address for handheld {0}, restoring saved address {1}", 
                        m_clsZigBit.ExtendedAddress, HandheldConfig.ExtendedAddress);

                    // The overwrite flag makes the next Initialise write this address into the
                    // module.
                    m_clsZigBit.ExtendedAddress = HandheldConfig.ExtendedAddress;
                    m_clsZigBit.OverwriteExtendedAddress = true;
                    // Tells OnZigBitModeChanged to reinitialise when the shutdown reaches the
                    // uninitialised mode.
                    m_bReinitNetwork = true;
                    // The status stays below eREADY here, so the version query below is skipped
                    // until the module is ready again.
                    ShutdownComms();
                }
                else
                {
                    // We do not have a valid extended address and no valid address in config.  We
                    // can't continue from here.
                    Log.Instance().Err("Invalid extended address for handheld {0}, no valid config to restore from",
                        m_clsZigBit.ExtendedAddress);
                    // No reinit flag is set, so the module settles in eNOT_INITIALISED and stays
                    // there until a PAN is enabled again.
                    ShutdownComms();
                }
            }
            else
            {
                // Ze-boots operational
                CommsStatus = CommsStatus.eREADY;
            }

            // Not while the module is being shut down for a restore or failure above
            if (m_bCheckVersion && CommsStatus == CommsStatus.eREADY)
            {
                Log.Instance().Info("Check wireless firmware version");
                // The answer arrives later through OnZigBitVersionChecked.
                m_clsZigBit.QueryVersion();
                // Cleared only after the query has been issued, so a ready that was not eREADY
                // leaves it pending.
                m_bCheckVersion = false;
            }
        }

        /// <summary>
        /// Stores the reported strings, marks them valid, then notifies with both parsed and raw
        /// forms.
        /// </summary>
        private void OnZigBitVersionChecked(object clsSender, VersionEventArgs clsEventArgs)
        {
            m_strBitCloudVersion = clsEventArgs.BitCloudVersion;
            m_strSerialNetVersion = clsEventArgs.SerialNetVersion;
            m_bVersionValid = true;

            if (ZigbitVersionChecked != null)
            {
                // The parsed versions come from the properties, which now parse because
                // m_bVersionValid was just set.
                ZigbitVersionChecked(SerialNetVersion, SerialNetVersionStr, BitCloudVersion, BitCloudVersionStr);
            }
        }

        #endregion

        /// <summary>
        /// Run Dispose(false) if the client (the program) does not call the Dispose method.
        /// Avoid re-use of already disposed object.
        /// Call Dispose(false) on destructor, if user does not call Dispose().
        /// Object can be called twice.
        /// </summary>
        ~AlignmentHeadsManager()
        {
            // The finalizer does only the unmanaged part: shut the module down and wait for it.
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED);
        }

        /// <summary>
        /// Much cleaner than manually deleting each object when done
        /// </summary>
        public void Dispose()
        {
            // Full dispose runs the unmanaged part first, then the managed part.
            Dispose(DisposeUtility.DisposeOption.eDISPOSE_ALL);

            // No need to run finalizer as its already been disposed
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Switch to simulated heads, allowed only while the real head network is inactive.
        /// </summary>
        /// <returns>True if simulation mode is active.</returns>
        public bool EnableSimulationMode()
        {
            // Returns true at once if already simulating; otherwise simulation starts only while
            // comms are eNOT_INITIALISED, and false is returned when they are not.
            if (!IsSimulating)
            {
                if (CommsStatus != CommsStatus.eNOT_INITIALISED)
                {
                    Log.Instance().Err("Cannot enable simulation mode as real head network is currently active {0}", CommsStatus);
                }
                else
                {
                    IsSimulating = true;
                    // Reports eREADY so listeners treat the simulated heads as connected;
                    // CreatePairedHeads then builds simulated head A as stationary and B as
                    // moveable.
                    CommsStatus = CommsStatus.eREADY;
                    CreatePairedHeads();
                }
            }

            return IsSimulating;
        }

        /// <summary>
        /// Leave simulation mode and restore the configured paired heads.
        /// </summary>
        public void DisableSimulationMode()
        {
            if (IsSimulating)
            {
                IsSimulating = false;
                // Returns to not-initialised and rebuilds the physical heads from the config;
                // nothing is saved, so any head rows dropped during the rebuild are only persisted
                // by a later save.
                CommsStatus = CommsStatus.eNOT_INITIALISED;
                CreatePairedHeads();
            }
        }

        /// <summary>
        /// Start the network on the pairing PAN.
        /// </summary>
        /// <returns></returns>
        public bool EnablePairingPAN()
        {
            // In simulation InitPAN succeeds without touching the module, yet ActivePAN is still
            // recorded.
            bool bSuccess = InitPAN(PairingPANId);
            if (bSuccess)
            {
                // Recorded only on success, so EnableActivePAN restarts this PAN after a power-up.
                ActivePAN = PAN.ePAIRING;
            }

            return bSuccess;
        }

        /// <summary>
        /// Start the network on the operating PAN.
        /// </summary>
        /// <returns></returns>
        public bool EnableOperatingPAN()
        {
            bool bSuccess;
            long nOperatingPANId;

            // Fails without touching the module when no operating id is stored, which happens when
            // the unit id could not be read at startup.
            if (GetOperatingPANId(out nOperatingPANId))
            {
                bSuccess = InitPAN(nOperatingPANId);
                if (bSuccess)
                {
                    ActivePAN = PAN.eOPERATING;
                }
            }
            else
            {
                Log.Instance().Err("Cannot enable operating mode as no operating PAN id available");
                bSuccess = false;
            }

            return bSuccess;
        }

        /// <summary>
        /// Shut the ZigBit module down unless comms are already inactive.
        /// </summary>
        public void ShutdownComms()
        {
            // Guarded on CommsStatus only; the resulting mode changes update the status
            // asynchronously through OnZigBitModeChanged.
            if (CommsStatus != CommsStatus.eNOT_INITIALISED)
            {
                m_clsZigBit.Shutdown();
            }
        }

        /// <summary>
        /// Pair the given head and store its address in the config.
        /// </summary>
        /// <param name="headToPair"></param>
        /// <returns></returns>
        public bool StartPairing(AlignmentHead headToPair)
        {
            // Pairs the head, then records its short address under its head type in the config,
            // updating the first row of that type or adding a new one, rebuilds the paired list
            // and saves; on failure the config is left untouched.
            bool bSuccess = headToPair.Pair();

            if (bSuccess)
            {
                bool bFound = false;

                foreach (var rowHead in m_clsZigBitConfig.Heads)
                {
                    // Rows are matched by type only, so pairing a second head of the same type
                    // replaces the stored address instead of adding a row.
                    if (AlignmentHead.ConvertHeadType(rowHead.Type) == headToPair.GetTypeOfHead())
                    {
                        rowHead.ShortAddress = headToPair.ShortAddress;
                        bFound = true;
                        break;
                    }
                }

                if (!bFound)
                {
                    // The type is stored in its config form, converted back by ConvertHeadType
                    // when rows are read.
                    m_clsZigBitConfig.Heads.AddHeadsRow(headToPair.ShortAddress,
                        AlignmentHead.ConvertHeadType(headToPair.GetTypeOfHead()));
                }

                // Rebuilding disposes the previous head objects, so references obtained earlier
                // from GetPairedHeads go stale.
                CreatePairedHeads();
                SavePANConfig();
            }

            return bSuccess;
        }

        /// <summary>
        /// Initialise both paired heads and validate their variants and calibration.
        /// </summary>
        /// <returns></returns>
        public OpCodes InitHeads()
        {
            // Requires both A and B; initialises A then B and stops at the first failure; then
            // both variants must be known and equal, and for real heads both calibrations must be
            // valid for their type, short address and calibration date; eSUCCESS from B's init is
            // returned if every check passes.
            OpCodes eOpCode;
            AlignmentHead clsHeadA = GetPairedHead(HeadType.eHEAD_A);
            AlignmentHead clsHeadB = GetPairedHead(HeadType.eHEAD_B);

            if (clsHeadA == null || clsHeadB == null)
            {
                Log.Instance().Err("A & B head not paired with handheld");
                eOpCode = OpCodes.eNO_HEAD;
            }
            else
            {
                eOpCode = clsHeadA.Init();
                if (eOpCode != OpCodes.eSUCCESS)
                {
                    Log.Instance().Err("Failed to init head A ({0})", eOpCode);
                }
                else
                {
                    eOpCode = clsHeadB.Init();
                    if (eOpCode != OpCodes.eSUCCESS)
                    {
                        Log.Instance().Err("Failed to init head B ({0})", eOpCode);
                    }
                    else
                    {
                        HeadVariant eVariantA = clsHeadA.GetVariant();
                        HeadVariant eVariantB = clsHeadB.GetVariant();

                        if (eVariantA == HeadVariant.eUNKNOWN ||
                            eVariantB == HeadVariant.eUNKNOWN ||
                            eVariantA != eVariantB)
                        {
                            eOpCode = OpCodes.eINVALID_CALIBRATION;
                            Log.Instance().Err("Invalid head variants detected: A={0}, B={1}", eVariantA, eVariantB);
                        }
                        else if (!IsSimulating)
                        {
                            // Simulated heads skip this calibration check entirely.
                            HeadPairInclinometerCalib clsCalibData = InclinometerCalibMgr.Instance().GetCalibData();

                            // Both heads are checked, but a single error code covers either
                            // failing.
                            if (!clsCalibData.IsCalibrationValid(clsHeadA.GetTypeOfHead(), clsHeadA.ShortAddress, clsHeadA.GetCalibrationDate()) ||
                                !clsCalibData.IsCalibrationValid(clsHeadB.GetTypeOfHead(), clsHeadB.ShortAddress, clsHeadB.GetCalibrationDate()))
                            {
                                eOpCode = OpCodes.eINVALID_CALIBRATION;
                                Log.Instance().Err("Invalid calibration for A={0}, B={1}",
                                    clsHeadA.ShortAddress.ToString("X"), clsHeadB.ShortAddress.ToString("X"));
                            }
                        }
                    }
                }
            }

            return eOpCode;
        }

        /// <summary>
        /// Variant shared by both paired heads, or unknown if they differ or are not paired.
        /// </summary>
        /// <returns></returns>
        public HeadVariant GetPairedHeadsVariant()
        {
            // Same variant rule as InitHeads but without init or calibration; only a mismatch is
            // logged, while a missing head or unknown variant returns eUNKNOWN silently.
            HeadVariant eVariant;
            AlignmentHead clsHeadA = GetPairedHead(HeadType.eHEAD_A);
            AlignmentHead clsHeadB = GetPairedHead(HeadType.eHEAD_B);

            if (clsHeadA == null || clsHeadB == null)
            {
                eVariant = HeadVariant.eUNKNOWN;
            }
            else
            {
                HeadVariant eVariantA = clsHeadA.GetVariant();
                HeadVariant eVariantB = clsHeadB.GetVariant();

                if (eVariantA == HeadVariant.eUNKNOWN || eVariantB == HeadVariant.eUNKNOWN)
                {
                    eVariant = HeadVariant.eUNKNOWN;
                }
                else if (eVariantA != eVariantB)
                {
                    Log.Instance().Err("Invalid head variants detected: A={0}, B={1}", eVariantA, eVariantB);
                    eVariant = HeadVariant.eUNKNOWN;
                }
                else
                {
                    eVariant = eVariantA;
                }
            }

            return eVariant;
        }

        /// <summary>
        /// Heads joined to the network that are not yet paired.
        /// </summary>
        /// <returns></returns>
        public List<AlignmentHead> GetUnpairedHeads()
        {
            // Builds a new list on each call from the module's current children, adding a
            // PhysicalHead with only module and address for each short address not in the paired
            // list; empty in simulation.
            List<AlignmentHead> lstUnpaired = new List<AlignmentHead>();

            if (!IsSimulating)
            {
                for (int nIndex = 0; nIndex < m_clsZigBit.NumChildren; nIndex++)
                {
                    // The module's indexer yields the short address of the child at that position.
                    int nShortAddress = m_clsZigBit[nIndex];
                    if (!IsPairedHead(nShortAddress))
                    {
                        lstUnpaired.Add(new PhysicalHead(m_clsZigBit, nShortAddress));
                    }
                }
            }

            return lstUnpaired;
        }

        /// <summary>
        /// Returns the internal list itself, not a copy; CreatePairedHeads clears and refills it,
        /// disposing the heads it held.
        /// </summary>
        public List<AlignmentHead> GetPairedHeads()
        {
            return m_lstPairedHeads;
        }

        /// <summary>
        /// First head with the designation, or null; designations can be changed by
        /// SwapHeadsDesignation.
        /// </summary>
        public AlignmentHead GetPairedHead(HeadDesignation eDesignation)
        {
            return m_lstPairedHeads.FirstOrDefault(headLinked => headLinked.Designation == eDesignation);
        }

        /// <summary>
        /// First head of the type, or null; CreatePairedHeads keeps at most one head per type.
        /// </summary>
        public AlignmentHead GetPairedHead(HeadType eType)
        {
            return m_lstPairedHeads.FirstOrDefault(headLinked => headLinked.GetTypeOfHead() == eType);
        }

        /// <summary>
        /// Type of the paired head holding the given designation.
        /// </summary>
        /// <param name="eDesignation"></param>
        /// <returns></returns>
        public HeadType GetAssociatedHeadType(HeadDesignation eDesignation)
        {
            // eHEAD_UNKNOWN is returned when no paired head holds the designation.
            HeadType eType = HeadType.eHEAD_UNKNOWN;

            foreach (AlignmentHead clsHead in m_lstPairedHeads)
            {
                if (clsHead.Designation == eDesignation)
                {
                    eType = clsHead.GetTypeOfHead();
                    break;
                }
            }

            return eType;
        }

        /// <summary>
        /// Exchange the stationary and moveable designations of the paired heads.
        /// </summary>
        public void SwapHeadsDesignation()
        {
            // Swaps only when both designations are held; for example A stationary and B moveable
            // become A moveable and B stationary, and the next CreatePairedHeads resets them by
            // type because designations are not stored in the config.
            AlignmentHead clsStationary = Instance().GetPairedHead(HeadDesignation.eSTATIONARY);
            AlignmentHead clsMoveable = Instance().GetPairedHead(HeadDesignation.eMOVEABLE);

            if (clsStationary != null && clsMoveable != null)
            {
                clsStationary.Designation = HeadDesignation.eMOVEABLE;
                clsMoveable.Designation = HeadDesignation.eSTATIONARY;
            }
            else
            {
                Log.Instance().Err("Heads not assigned!");
            }
        }

        /// <summary>
        /// Returns false with 0 when the config has no operating id; otherwise the stored id.
        /// </summary>
        public bool GetOperatingPANId(out long rnOperatingPANId)
        {
            bool bSuccess;

            if (PANConfig.IsOperatingIdNull())
            {
                Log.Instance().Err("No operating PAN id available");
                bSuccess = false;
                rnOperatingPANId = 0;
            }
            else
            {
                rnOperatingPANId = PANConfig.OperatingId;
                bSuccess = true;
            }

            return bSuccess;
        }

        /// <summary>
        /// Reports the handheld extended address saved in the config, or false with 0 when none is
        /// stored; the value is not checked for validity here.
        /// </summary>
        public bool GetHandheldMACAddress(out long rnHandheldMACAddress)
        {
            bool bSuccess;

            if (HandheldConfig.IsExtendedAddressNull())
            {
                bSuccess = false;
                rnHandheldMACAddress = 0;
            }
            else
            {
                bSuccess = true;
                rnHandheldMACAddress = HandheldConfig.ExtendedAddress;
            }

            return bSuccess;
        }

        /// <summary>
        /// Nothing is done on power-down; all handling happens on power-up.
        /// </summary>
        public void OnPowerDown()
        {
        }

        /// <summary>
        /// Restart the active PAN after power up.
        /// </summary>
        public void OnPowerUp()
        {
            // Signalled first so a PerformCommsRecovery call waiting on the event returns without
            // running recovery.
            m_evtPowerHandler.Set();

            // An idle module is started at once; otherwise it is shut down, and
            // OnZigBitModeChanged restarts the active PAN when the uninitialised mode arrives.
            if (m_clsZigBit.CommsMode == Mode.eMODE_UNINITIALISED)
            {
                EnableActivePAN();
            }
            else
            {
                m_bRestartNetwork = true;
                ShutdownComms();
            }
        }

        /// <summary>
        /// Runs at most once, guarded by IsDisposed; an unrecognised option is logged and treated
        /// as a full dispose.
        /// </summary>
        private void Dispose(DisposeUtility.DisposeOption eDisposeOption)
        {
            if (!IsDisposed)
            {
                if (eDisposeOption == DisposeUtility.DisposeOption.eDISPOSE_ALL)
                {
                    // Unmanaged first
                    DisposeUnmanaged();
                    // Managed cleanup comes second because it detaches the mode handler that
                    // DisposeUnmanaged needs while waiting for the shutdown.
                    DisposeManaged();
                }
                else if (eDisposeOption == DisposeUtility.DisposeOption.eDISPOSE_UNMANAGED)
                {
                    DisposeUnmanaged();
                }
                else
                {
                    Log.Instance().Err("Invalid dispose option {0}", eDisposeOption);
                    DisposeUnmanaged();
                    DisposeManaged();
                }

                IsDisposed = true;
            }
        }

        private void DisposeManaged()
        {
            // Stops power callbacks before the module and head objects are released.
            PowerHandler.Instance().Deregister(this);
            // Paired heads are disposed before the module they talk through.
            m_lstPairedHeads.SafeDispose();
            m_lstPairedHeads.Clear();

            // Detached before the module is disposed so no late module event reaches this object.
            m_clsZigBit.ModeChanged -= OnZigBitModeChanged;
            m_clsZigBit.NetworkParamsUpdated -= OnZigBitNetworkParamsUpdated;
            m_clsZigBit.VersionChecked -= OnZigBitVersionChecked;
            m_clsZigBit.FirmwareUpdateComplete -= OnZigBitFirmwareUpdateComplete;
            m_clsZigBit.FirmwareUpdateProgress -= OnZigBitFirmwareUpdateProgress;

            // The module and config references are cleared after disposal.
            m_clsZigBit.SafeDispose();
            m_clsZigBit = null;

            m_clsZigBitConfig.SafeDispose();
            m_clsZigBitConfig = null;
        }

        /// <summary>
        /// Requests shutdown, then polls every 200 ms for up to 10 s until OnZigBitModeChanged
        /// reports eNOT_INITIALISED or eERROR; a timeout ends the wait silently.
        /// </summary>
        private void DisposeUnmanaged()
        {
            // For alignment, the ZigBit module is always disposed on exit.  Just issue a 
            // shutdown and wait for the transition to complete.
            ShutdownComms();

            Stopwatch clsWatch = new Stopwatch();
            clsWatch.Start();
            // The loop itself never changes the status; it depends on mode events arriving while
            // this thread sleeps.
            while (clsWatch.ElapsedMilliseconds < 10000 &&
                   CommsStatus != CommsStatus.eNOT_INITIALISED &&
                   CommsStatus != CommsStatus.eERROR)
            {
                Thread.Sleep(200);
            }
            clsWatch.Stop();
        }

        /// <summary>
        /// Loads the config if present, guarantees one PAN row and one Handheld row, fills any
        /// missing field with a default, applies the settings to the module, builds the paired
        /// heads and saves the result back.
        /// </summary>
        private void InitPANConfig()
        {
            string strPath = CMCPath.CombineWithUserPath(k_strZigBitConfigFile);
            if (File.Exists(strPath))
            {
                try
                {
                    m_clsZigBitConfig.ReadXml(strPath);
                }
                catch (Exception e)
                {
                    Log.Instance().Err(e, "Failed to read ZigBit config file {0}", strPath);
                    // Discards partly read data so the defaults below are applied to empty tables.
                    m_clsZigBitConfig.Clear();
                }
            }

            // PANConfig and PairingPANId read the first row and need at least one.
            if (m_clsZigBitConfig.PAN.Rows.Count == 0)
            {
                // Create a new row and add it
                m_clsZigBitConfig.PAN.AddPANRow(m_clsZigBitConfig.PAN.NewPANRow());
            }

            // HandheldConfig reads the first row and needs at least one.
            if (m_clsZigBitConfig.Handheld.Rows.Count == 0)
            {
                // Create a new row and add it
                m_clsZigBitConfig.Handheld.AddHandheldRow(m_clsZigBitConfig.Handheld.NewHandheldRow());
            }

            ZigBitConfig.PANRow rowPANConfig = m_clsZigBitConfig.PAN.First();
            ZigBitConfig.HandheldRow rowHandHeld = m_clsZigBitConfig.Handheld.First();

            // Init config
            if (rowPANConfig.IsPairingIdNull())
            {
                // Int64.MinValue is stored as the pairing PAN id when none is configured.
                rowPANConfig.PairingId = Int64.MinValue;
            }

            if (rowPANConfig.IsPortNameNull())
            {
                // Default serial port name for the module.
                rowPANConfig.PortName = "COM2:";
            }

            if (rowPANConfig.IsOperatingIdNull())
            {
                // The operating PAN id comes from the unit id: an id shorter than 8 bytes is
                // right-aligned in a zero-filled 8-byte array, so a 6-byte id b0..b5 becomes 00 00
                // b0..b5, and only the first 8 bytes of a longer id are read.
                byte[] arrUnitId = Framework.Platform.PdkApi.Platform.GetUnitId();
                if (arrUnitId != null)
                {
                    if (arrUnitId.Length < 8)
                    {
                        byte[] arrID = new byte[8];
                        Array.Copy(arrUnitId, 0, arrID, 8 - arrUnitId.Length, arrUnitId.Length);
                        arrUnitId = arrID;
                    }

                    // BitConverter uses the machine's byte order; on a little-endian machine the
                    // padded 6-byte example gives b0 in bits 16 to 23 and b5 in bits 56 to 63.
                    rowPANConfig.OperatingId = BitConverter.ToInt64(arrUnitId, 0);
                }
                else
                {
                    // The operating id stays null, so EnableOperatingPAN will refuse to start.
                    Log.Instance().Err("Failed to retrieve unit id, no operating PAN id available");
                }
            }

            if (rowPANConfig.IsChannelMaskNull())
            {
                // Default channel mask used when the config gives none.
                rowPANConfig.ChannelMask = 0x07FFF800;
            }

            if (rowPANConfig.IsUseHandshakingNull())
            {
                // Handshaking is off unless the config enables it.
                rowPANConfig.UseHandshaking = false;
            }

            if (rowHandHeld.IsShortAddressNull())
            {
                // The handheld's short address defaults to 0.
                rowHandHeld.ShortAddress = 0;
            }

            // A missing operating id is logged as -1.
            Log.Instance().Info("PAN Config: pairing id={0:X}, port={1}, " +
                "operating id={2:X}, channel mask={3}, handshaking={4}, handheld addr={5}", 
                rowPANConfig.PairingId, rowPANConfig.PortName, 
                rowPANConfig.IsOperatingIdNull() ? -1 : rowPANConfig.OperatingId, 
                rowPANConfig.ChannelMask, rowPANConfig.UseHandshaking, rowHandHeld.ShortAddress);

            // These module settings must be in place before InitPAN calls Initialise.
            m_clsZigBit.PortName = rowPANConfig.PortName;
            m_clsZigBit.ChannelMask = rowPANConfig.ChannelMask;
            m_clsZigBit.ShortAddress = rowHandHeld.ShortAddress;
            m_clsZigBit.UseHandshaking = rowPANConfig.UseHandshaking;
            // The handheld always acts as coordinator of the network.
            m_clsZigBit.CommsRole = Role.eROLE_COORDINATOR;

            // May remove invalid or duplicate head rows, which the save below then persists.
            CreatePairedHeads();

            // Writes defaults back so the next load finds a complete config.
            SavePANConfig();
        }

        private void SavePANConfig()
        {
            // Commits pending row changes, including removed head rows, before the dataset is
            // written.
            m_clsZigBitConfig.AcceptChanges();

            string strPath = CMCPath.CombineWithUserPath(k_strZigBitConfigFile);

            try
            {
                // A write failure is only logged; the in-memory config stays in effect.
                m_clsZigBitConfig.WriteXml(strPath);
            }
            catch (Exception e)
            {
                Log.Instance().Err(e, "Failed to save ZigBit config to file {0}", strPath);
            }
        }

        /// <summary>
        /// Disposes and clears the current heads, then builds two simulated heads or one physical
        /// head per valid config row, with head A stationary and any other type moveable; rows with
        /// an unknown type or a repeated type are removed, so rows A, A and unknown leave only the
        /// first A.
        /// </summary>
        private void CreatePairedHeads()
        {
            // Disposed heads stay reachable through any list or head reference a caller obtained
            // earlier.
            m_lstPairedHeads.SafeDispose();
            m_lstPairedHeads.Clear();

            if (IsSimulating)
            {
                SimulatedHead clsHeadA = new SimulatedHead(HeadType.eHEAD_A, HeadDesignation.eSTATIONARY);
                SimulatedHead clsHeadB = new SimulatedHead(HeadType.eHEAD_B, HeadDesignation.eMOVEABLE);

                m_lstPairedHeads.Add(clsHeadA);
                m_lstPairedHeads.Add(clsHeadB);
            }
            else
            {
                ZigBitConfig.HeadsDataTable tblHeads = m_clsZigBitConfig.Heads;
                // Removal is deferred until after the loop so the table is not changed while it is
                // being enumerated.
                List<ZigBitConfig.HeadsRow> lstRemoveRows = new List<ZigBitConfig.HeadsRow>();

                foreach (var rowHead in tblHeads)
                {
                    HeadType eHeadType = AlignmentHead.ConvertHeadType(rowHead.Type);
                    if (!IsValidPairedHeadType(eHeadType))
                    {
                        Log.Instance().Err("Invalid head config: type={0}", eHeadType);
                        lstRemoveRows.Add(rowHead);
                    }
                    else if (GetPairedHead(eHeadType) != null)
                    {
                        Log.Instance().Err("Head of type {0} already paired", eHeadType);
                        lstRemoveRows.Add(rowHead);
                    }
                    else
                    {
                        Log.Instance().Info("Creating paired head: type={0}, addr={1}",
                            eHeadType, rowHead.ShortAddress);

                        // Create a new paired head
                        PhysicalHead clsPairedHead = new PhysicalHead(
                            m_clsZigBit, 
                            rowHead.ShortAddress, 
                            eHeadType,
                            eHeadType == HeadType.eHEAD_A ? 
                                HeadDesignation.eSTATIONARY : 
                                HeadDesignation.eMOVEABLE);
                        m_lstPairedHeads.Add(clsPairedHead);
                    }
                }

                foreach (var rowRemove in lstRemoveRows)
                {
                    // The removal reaches the file only when SavePANConfig runs afterwards.
                    tblHeads.RemoveHeadsRow(rowRemove);
                }
            }
        }

        /// <summary>
        /// Every type except eHEAD_UNKNOWN may be paired.
        /// </summary>
        private static bool IsValidPairedHeadType(HeadType eType)
        {
            // Any valid head is valid for pairing.
            return (eType != HeadType.eHEAD_UNKNOWN);
        }

        /// <summary>
        /// Simply check to see if the shortAddress is that of one we already have in paired heads.
        /// </summary>
        /// <param name="nShortAddress"></param>
        /// <returns></returns>
        private bool IsPairedHead(int nShortAddress)
        {
            // Compared by short address only, against the paired list as last built.
            return m_lstPairedHeads.Any(headPaired => headPaired.ShortAddress == nShortAddress);
        }

        /// <summary>
        /// Initialize PAN
        /// </summary>
        /// <param name="nPANId"></param>
        /// <returns></returns>
        private bool InitPAN(long nPANId)
        {
            // Starts the module on the given PAN id: refused while comms are eNOT_READY or eREADY,
            // always successful in simulation; success means only that Initialise accepted the
            // request, with readiness reported later through mode events.
            bool bSuccess;

            if (IsSimulating)
            {
                bSuccess = true;
            }
            else
            {
                if (CommsStatus == CommsStatus.eNOT_READY ||
                    CommsStatus == CommsStatus.eREADY)
                {
                    Log.Instance().Err("Cannot init PAN as it's currently active {0}", CommsStatus);
                    bSuccess = false;
                }
                else
                {
                    m_clsZigBit.NetworkID = nPANId;
                    // Re-arms the address check and version query for the first ready of this
                    // start, and marks the stored versions stale.
                    m_bCheckExtendedAddress = true;
                    m_bCheckVersion = true;
                    m_bVersionValid = false;

                    // A valid saved address is preloaded so the module starts with the known
                    // identity.
                    if (!HandheldConfig.IsExtendedAddressNull() &&
                        Device.IsExtendedAddressValid(HandheldConfig.ExtendedAddress))
                    {
                        m_clsZigBit.ExtendedAddress = HandheldConfig.ExtendedAddress;
                    }

                    bSuccess = m_clsZigBit.Initialise();
                    if (!bSuccess)
                    {
                        Log.Instance().Err("Failed to initialise ZigBit module on PAN id {0}", nPANId);
                    }
                }
            }

            return bSuccess;
        }

        private bool EnableActivePAN()
        {
            bool bSuccess;

            // Repeats the enable call matching the last recorded PAN; an unexpected value is
            // logged and falls back to the operating PAN.
            switch (ActivePAN)
            {
                case PAN.eOPERATING:
                    bSuccess = EnableOperatingPAN();
                    break;

                case PAN.ePAIRING:
                    bSuccess = EnablePairingPAN();
                    break;

                default:
                    Log.Instance().Err("{0}: Invalid PAN {1}", GetType(), ActivePAN);
                    bSuccess = EnableOperatingPAN();
                    break;
            }

            return bSuccess;
        }

        /// <summary>
        /// First PAN row, guaranteed to exist by InitPANConfig.
        /// </summary>
        private ZigBitConfig.PANRow PANConfig
        {
            get { return m_clsZigBitConfig.PAN.First(); }
        }

        /// <summary>
        /// First Handheld row, guaranteed to exist by InitPANConfig.
        /// </summary>
        private ZigBitConfig.HandheldRow HandheldConfig
        {
            get { return m_clsZigBitConfig.Handheld.First(); }
        }

        /// <summary>
        /// Read from the PAN row, which holds Int64.MinValue unless the config file sets another
        /// id.
        /// </summary>
        private long PairingPANId
        {
            get { return PANConfig.PairingId; }
        }

        /// <summary>
        /// Getter for active PAN.
        /// </summary>
        public PAN ActivePAN { get; private set; }

        /// <summary>
        /// Getter for simulation state.
        /// </summary>
        public bool IsSimulating { get; private set; }

        public bool IsDisposed { get; private set; }

        /// <summary>
        /// Writes are private and go through the change check below, so listeners see each distinct
        /// transition once.
        /// </summary>
        public CommsStatus CommsStatus
        {
            get { return m_eCommsStatus; }

            private set
            {
                if (value != m_eCommsStatus)
                {
                    m_eCommsStatus = value;

                    if (CommsStatusChanged != null)
                    {
                        try
                        {
                            CommsStatusChanged(m_eCommsStatus);
                        }
                        catch (Exception e)
                        {
                            Log.Instance().Warn("Exception while trying to notify head comms status: {0}", e);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// True only after the module has reported its versions since the last start or refresh.
        /// </summary>
        public bool IsVersionValid
        {
            get { return m_bVersionValid; }
        }

        public string SerialNetVersionStr
        {
            get { return m_strSerialNetVersion; }
        }

        /// <summary>
        /// Parsed from the stored string, or 0.0.0 until a version has been reported.
        /// </summary>
        public Version SerialNetVersion
        {
            get
            {
                Version clsVer;

                if (IsVersionValid)
                {
                    clsVer = GetZigbitFwVersionFromStr(SerialNetVersionStr);
                }
                else
                {
                    clsVer = new Version(0, 0, 0);
                }

                return clsVer;
            }
        }

        /// <summary>
        /// Parsed from the stored string, or 0.0.0 until a version has been reported.
        /// </summary>
        public Version BitCloudVersion
        {
            get
            {
                Version clsVer;

                if (IsVersionValid)
                {
                    clsVer = GetZigbitFwVersionFromStr(BitCloudVersionStr);
                }
                else
                {
                    clsVer = new Version(0, 0, 0);
                }

                return clsVer;
            }
        }

        public string BitCloudVersionStr
        {
            get { return m_strBitCloudVersion; }
        }

        /// <summary>
        /// Invalidates the stored versions and queries now if comms are eREADY, otherwise leaves
        /// the query pending for the next ready in OnZigBitModeReady.
        /// </summary>
        public void UpdateZigbitFirmwareVersion()
        {
            m_strBitCloudVersion = string.Empty;
            m_strSerialNetVersion = string.Empty;
            m_bVersionValid = false;
            
            if (CommsStatus == CommsStatus.eREADY)
            {
                m_clsZigBit.QueryVersion();
                m_bCheckVersion = false;
            }
            else
            {
                // Will check version when comms become operational
                m_bCheckVersion = true;
            }
        }

        /// <summary>
        /// Updates the module's own firmware; progress and completion arrive through the forwarded
        /// module events.
        /// </summary>
        public bool UpdateZigbitFirmware(string strSRECFnm)
        {
            return m_clsZigBit.UpdateFirmware(strSRECFnm);
        }

        /// <summary>
        /// Sends a ZigBit firmware file to one head line by line: fewer than 3 parsed lines fails,
        /// simulation only sleeps 100 ms per line while reporting progress, and a real head gets
        /// each line, stopping at the first failure, then one write call with the line count.
        /// </summary>
        public bool UpdateHeadZigbitFirmware(HeadType eHead, string strSRECFnm)
        {
            bool bComplete = true;

            // Parse SREC file
            List<string> lstFileLines = SRECFile.ParseASCIIData(strSRECFnm);
            // A null or very short parse result means the file is unusable and nothing is sent.
            if (lstFileLines == null ||
                lstFileLines.Count < 3)
            {
                // Not enough data
                bComplete = false;
                Log.Instance().Err("{0}: Zigbit fw update failed on head {1} due to invalid file {2}", 
                    GetType(), eHead, strSRECFnm);
            }
            else if (IsSimulating)
            {
                // Simulate fw update
                for (int nIndex = 0; nIndex < lstFileLines.Count; nIndex++)
                {
                    Thread.Sleep(100);

                    if (FirmwareUpdateStatusChanged != null)
                    {
                        FirmwareUpdateStatusChanged(eHead, nIndex + 1, lstFileLines.Count);
                    }
                }
            }
            else
            {
                // Perform the ZigBit fw update to the corresponding head
                PhysicalHead clsHead = GetPairedHead(eHead) as PhysicalHead;
                if (clsHead == null)
                {
                    bComplete = false;
                    Log.Instance().Err("{0}: Zigbit fw update failed as head {1} not available", 
                        GetType(), eHead);
                }
                else
                {
                    // Send the firmware update
                    for (int nIndex = 0; nIndex < lstFileLines.Count && bComplete != false; nIndex++)
                    {
                        if (clsHead.SendZigbitFirmwareUpdate(lstFileLines[nIndex]) != OpCodes.eSUCCESS)
                        {
                            bComplete = false;
                        }
                        else
                        {
                            // Update the progress
                            if (FirmwareUpdateStatusChanged != null)
                            {
                                FirmwareUpdateStatusChanged(eHead, nIndex + 1, lstFileLines.Count);
                            }
                        }
                    }

                    // Write if necessary
                    if (bComplete)
                    {
                        if (clsHead.WriteZigbitFirmwareUpdate(lstFileLines.Count) != OpCodes.eSUCCESS)
                        {
                            bComplete = false;
                        }
                    }
                }
            }

            return bComplete;
        }

        /// <summary>
        /// Sends an Intel-hex style file to a head: the first character must be ':', lines are
        /// counted and the stream rewound, then each line is sent, stopping at the first failure,
        /// and a final write commits them; any exception is logged and gives false.
        /// </summary>
        public bool UpdateHeadFirmware(HeadType eHead, string strHexFileName)
        {
            bool bSuccess = false;

            try
            {
                // The reader is disposed on every path, including exceptions from the head calls.
                using (StreamReader sReader = new StreamReader(strHexFileName))
                {
                    // Validate it starts with a ':'
                    if (sReader.Peek() != ':')
                    {
                        Log.Instance().Err("Bad Hex file, first line '{0}'", sReader.ReadLine());
                    }
                    else
                    {
                        AlignmentHead clsHead = GetPairedHead(eHead);
                        // Counted up front so progress has a total; a 120-line file reports 0/120
                        // to 119/120 before each send, then 120/120 after the write.
                        int nTotalLines = GetTotalNumLines(sReader);
                        bool bError = false;
                        int nLine = 0;

                        // Read through until the end or if we get an error returned
                        while (!sReader.EndOfStream && !bError)
                        {
                            // Update progress
                            if (FirmwareUpdateStatusChanged != null)
                            {
                                FirmwareUpdateStatusChanged(eHead, nLine, nTotalLines);
                            }

                            // Send the next line
                            string strLine = sReader.ReadLine();

                            // The paired head is looked up by type without a null check before
                            // this call.
                            if (clsHead.SendFirmwareUpdate(strLine) != OpCodes.eSUCCESS)
                            {
                                Log.Instance().Err("Error sending firmware update to {0}", clsHead);
                                bError = true;
                            }
                            else
                            {
                                // Success so far.  Increment the line number.
                                nLine++;
                                Log.Instance().Info("Sent hex line {0}", nLine);
                            }
                        }

                        // Write it out if there were no errors
                        if (!bError)
                        {
                            // The write is told how many lines were accepted, which equals the
                            // whole file when no error occurred.
                            if (clsHead.WriteFirmwareUpdate(nLine) == OpCodes.eSUCCESS)
                            {
                                Log.Instance().Info("Successful firmware update for {0}", clsHead);

                                if (FirmwareUpdateStatusChanged != null)
                                {
                                    FirmwareUpdateStatusChanged(eHead, nLine, nTotalLines);
                                }

                                bSuccess = true;
                            }
                            else
                            {
                                Log.Instance().Err("Error writing firmware update for {0}", clsHead);
                            }
                        }
                    }

                }
            }
            catch (Exception e)
            {
                Log.Instance().Err(e, "Exception programming {0} to head {1}", strHexFileName, eHead);
            }

            return bSuccess;
        }

        /// <summary>
        /// Init inclinometer calibration data for the paired physical heads.
        /// </summary>
        public void InitInclinometerCalibration()
        {
            // Only physical heads qualify; simulated heads fail the casts and nothing is loaded.
            PhysicalHead clsHeadA = GetPairedHead(HeadType.eHEAD_A) as PhysicalHead;
            PhysicalHead clsHeadB = GetPairedHead(HeadType.eHEAD_B) as PhysicalHead;

            if (clsHeadA != null && clsHeadB != null)
            {
                HeadPairInclinometerCalib clsCalibData = InclinometerCalibMgr.Instance().GetCalibData();
                // Calibration data is loaded from the resources path for this particular pair of
                // short addresses.
                clsCalibData.InitFromFile(CMCPath.ResourcesPath, clsHeadA.ShortAddress, clsHeadB.ShortAddress);
            }
        }

        /// <summary>
        /// Blocks up to 2 s for a power-up signal; if one arrives, the network restart handles
        /// recovery and success is returned; otherwise the module's error recovery runs between the
        /// initiated and complete events, and its failure becomes eCOMMS_ERROR.
        /// </summary>
        public OpCodes PerformCommsRecovery()
        {
            OpCodes eOpCode = OpCodes.eSUCCESS;

            // A successful wait on the auto-reset event also clears it, so a second call in the
            // same power cycle goes ahead with recovery.
            if (m_evtPowerHandler.WaitOne(2000, false))
            {
                // We have been powered on again, so don't go ahead with recovery.
                return eOpCode;
            }

            if (CommsRecoveryInitiated != null)
            {
                CommsRecoveryInitiated();
            }

            if (!m_clsZigBit.PerformErrorRecovery())
            {
                eOpCode = OpCodes.eCOMMS_ERROR;
            }

            if (CommsRecoveryComplete != null)
            {
                CommsRecoveryComplete();
            }

            return eOpCode;
        }

        #region Private Methods

        /// <summary>
        /// Drops the first character and parses the rest as a dotted version, so a leading prefix
        /// then 2.4.1 yields 2.4.1; a string that is too short, null or not dotted numeric throws
        /// inside the try and yields 0.0.0.
        /// </summary>
        private Version GetZigbitFwVersionFromStr(string strVer)
        {
            try
            {
                return new Version(strVer.Remove(0, 1));
            }
            catch (Exception e)
            {
                Log.Instance().Err(e, "{0}: Invalid version string {1}", GetType(), strVer);
                return new Version(0, 0, 0);
            }
        }

        /// <summary>
        /// Counts lines by reading to the end, then seeks the underlying stream back to the start
        /// so the caller can read it again; a stream that cannot seek gives 0 and is logged.
        /// </summary>
        private int GetTotalNumLines(StreamReader clsStream)
        {
            int nTotalLines;

            // Get the total number of lines by looping through the stream
            if (clsStream.BaseStream.CanSeek)
            {
                nTotalLines = 0;

                while (!clsStream.EndOfStream)
                {
                    clsStream.ReadLine();
                    nTotalLines++;
                }

                clsStream.BaseStream.Seek(0, SeekOrigin.Begin);
            }
            else
            {
                Log.Instance().Err("Cannot seek on stream {0}", clsStream);
                nTotalLines = 0;
            }

            return nTotalLines;
        }

        #endregion
    }
}
