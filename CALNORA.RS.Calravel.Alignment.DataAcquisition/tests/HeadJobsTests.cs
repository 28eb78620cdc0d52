/*
 * Drives the alignment heads end to end through AlignmentHeadsManager and AlignmentStateMachine,
 * against a ZigBit module object that carries two MeasuringHead children. HeadRig pairs the heads
 * once, under a lock, and then, before every test, resets the paths, waits until both paired heads
 * are on the operating PAN and reloads the inclinometer calibration. Tests share its static state
 * and may leave comms, simulation mode or calibration changed. MachineClient starts the state
 * machine with a Windows Forms client control, reinitialises it and drops stale events, then
 * queues each event it receives so a test can wait for the next match. Tests that change a head, a
 * module setting or an event subscription undo it in finally, so later tests start from the
 * paired, ready rig.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using CALNORA.RS.Calravel.Framework.Comms;
using CALNORA.RS.Calravel.Framework.Comms.ZigBit;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Platform;
using CALNORA.RS.Calravel.Framework.Utilities;
using Stubs.ZigBit;
using Xunit;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    /// <summary>
    /// The handheld's side as its application runs it: the ZigBit module stand-in with heads A and B,
    /// the paths and ZigBitConfig.xml, the heads paired through AlignmentHeadsManager, their
    /// inclinometer calibration file and a client control on a Windows Forms thread.
    /// </summary>
    internal static class HeadRig
    {
        /// <summary>
        /// The handheld's extended address, written to ZigBitConfig.xml; the pairing test expects
        /// GetHandheldMACAddress to return it.
        /// </summary>
        public const long k_nHandheldMac = 0x0025CA00000000F0;
        /// <summary>
        /// A new directory for each process, so no config or calibration file from an earlier run
        /// is read back.
        /// </summary>
        public static readonly string Dir = Path.Combine(Path.GetTempPath(), "heads-" + Guid.NewGuid().ToString("N"));
        public static readonly ZigBitModule Module = new ZigBitModule();
        /// <summary>
        /// HeadA and HeadB are linked as each other's Opposite and added to the module in SetUp;
        /// tests change their properties (firmware version, gain, battery voltage, kind) and must
        /// set them back.
        /// </summary>
        public static readonly MeasuringHead HeadA = new MeasuringHead(false, 0x0025CA00000012A1, long.MinValue);
        public static readonly MeasuringHead HeadB = new MeasuringHead(true, 0x0025CA00000012B2, long.MinValue);
        /// <summary>
        /// Filled by the CommsStatusChanged handler on whichever thread raises it, so every add,
        /// clear or read locks the list.
        /// </summary>
        public static readonly List<CommsStatus> CommsStatuses = new List<CommsStatus>();
        /// <summary>
        /// The head types found on the pairing PAN, in the order GetUnpairedHeads returned them.
        /// </summary>
        public static readonly List<HeadType> UnpairedTypes = new List<HeadType>();
        /// <summary>
        /// A copy of CommsStatuses taken at the end of pairing, kept apart because tests clear the
        /// live list.
        /// </summary>
        public static CommsStatus[] PairingStatuses;
        /// <summary>
        /// Incremented with Interlocked because AvailableHeadsChanged may be raised off the test
        /// thread.
        /// </summary>
        public static int AvailableHeadsChanges;
        /// <summary>
        /// Created on ClientThread, which pumps its messages; its hash code is the client id that
        /// commands carry.
        /// </summary>
        public static Control Client;
        public static Thread ClientThread;

        /// <summary>
        /// Read and set only while Module is locked, so concurrent first calls run SetUp once.
        /// </summary>
        private static bool s_bStarted;

        /// <summary>Sets the rig up once (not in a static constructor: the module's threads use these fields).</summary>
        public static void Start()
        {
            lock (Module)
            {
                if (!s_bStarted)
                {
                    s_bStarted = true;
                    SetUp();
                }
            }
            // other tests may have left other paths or calibration data
            CMCPath.UserPath = Dir;
            CMCPath.ResourcesPath = Dir;
            // Comms must be ready on the operating PAN before the calibration is read into the
            // manager.
            WaitForOperatingHeads();
            // Reloads the calibration from the files, restoring data that
            // InitHeadsAcceptsAValidPairAndNamesEachFailedRule clears.
            AlignmentHeadsManager.Instance().InitInclinometerCalibration();
        }

        private static void SetUp()
        {
            // Dir exists and both paths point at it before the module starts or the manager is
            // first used, so ZigBitConfig.xml and the calibration file are written there.
            Directory.CreateDirectory(Dir);
            CMCPath.UserPath = Dir;
            CMCPath.ResourcesPath = Dir;
            Module.Start();
            // Each head refers to the other before either joins the module.
            HeadA.Opposite = HeadB;
            HeadB.Opposite = HeadA;
            Module.AddChild(HeadA);
            Module.AddChild(HeadB);

            // the settings the application ships: the module's port and the handheld's address
            ZigBitConfig clsConfig = new ZigBitConfig();
            ZigBitConfig.PANRow rowPAN = clsConfig.PAN.NewPANRow();
            rowPAN.PortName = Module.PortName;
            clsConfig.PAN.AddPANRow(rowPAN);
            ZigBitConfig.HandheldRow rowHandheld = clsConfig.Handheld.NewHandheldRow();
            rowHandheld.ExtendedAddress = k_nHandheldMac;
            clsConfig.Handheld.AddHandheldRow(rowHandheld);
            // Written before AlignmentHeadsManager.Instance() is first called below, so the
            // manager's first use finds the port and handheld rows.
            clsConfig.WriteXml(Path.Combine(Dir, "ZigBitConfig.xml"));

            AlignmentHeadsManager clsManager = AlignmentHeadsManager.Instance();
            // Subscribed before pairing starts, so the statuses and head-list changes of pairing
            // are counted too.
            clsManager.CommsStatusChanged += eStatus => { lock (CommsStatuses) CommsStatuses.Add(eStatus); };
            clsManager.AvailableHeadsChanged += () => Interlocked.Increment(ref AvailableHeadsChanges);

            // pairing: both heads are found on the pairing PAN and moved to the operating PAN
            clsManager.EnablePairingPAN();
            // Both heads must answer on the pairing PAN before either is paired.
            WaitFor(() => clsManager.CommsStatus == CommsStatus.eREADY && clsManager.GetUnpairedHeads().Count == 2);
            // The unpaired list is read again after the wait; each head's type is kept so the
            // pairing test can check that A and B were both found.
            foreach (AlignmentHead clsHead in clsManager.GetUnpairedHeads())
            {
                UnpairedTypes.Add(clsHead.GetTypeOfHead());
                clsManager.StartPairing(clsHead);
            }
            // Pairing ends by shutting comms down; EnableOperatingPAN is called only once the
            // shutdown has reached eNOT_INITIALISED.
            clsManager.ShutdownComms();
            WaitFor(() => clsManager.CommsStatus == CommsStatus.eNOT_INITIALISED);
            clsManager.EnableOperatingPAN();
            WaitForOperatingHeads();
            // Taken after the heads are up on the operating PAN, so it holds the statuses of both
            // pairing and restart.
            lock (CommsStatuses) PairingStatuses = CommsStatuses.ToArray();

            // Written after pairing and uses each head's ShortAddress and CalibrationDate.
            WriteCalibrationFile();

            // SetUp returns only after the client control has a window handle, so Client and
            // ClientThread are set before any test addresses them.
            ManualResetEvent evtReady = new ManualResetEvent(false);
            ClientThread = new Thread(() =>
            {
                Client = new Form();
                Client.CreateControl();
                // Reading Handle creates the window handle on this thread; Invoke and BeginInvoke
                // on the control need it and then run their delegates on this thread.
                IntPtr hWnd = Client.Handle;
                evtReady.Set();
                // Application.Run without a form pumps this thread's messages for the rest of the
                // process; IsBackground lets the process end while it runs.
                Application.Run();
            });
            ClientThread.IsBackground = true;
            ClientThread.Start();
            evtReady.WaitOne();
        }

        public static AlignmentHeadsManager Manager { get { return AlignmentHeadsManager.Instance(); } }

        /// <summary>
        /// ResponsesForAnotherClientAreDropped adds 1 to this value to get a different client id.
        /// </summary>
        public static int ClientId { get { return Client.GetHashCode(); } }

        /// <summary>Comms up on the operating PAN with both paired heads on it (a test may have left it otherwise).</summary>
        public static void WaitForOperatingHeads()
        {
            AlignmentHeadsManager clsManager = AlignmentHeadsManager.Instance();
            // Simulation is left first; comms are then started on the operating PAN only if they
            // are down, and a running PAN is left as it is.
            if (clsManager.IsSimulating)
            {
                clsManager.DisableSimulationMode();
            }
            if (clsManager.CommsStatus == CommsStatus.eNOT_INITIALISED)
            {
                clsManager.EnableOperatingPAN();
            }
            // Ready comms and two paired heads are not enough: each head must also be IsOnPAN
            // again, as after a head is removed and re-added.
            Assert.True(WaitFor(() => clsManager.CommsStatus == CommsStatus.eREADY &&
                                      clsManager.GetPairedHeads().Count == 2 &&
                                      clsManager.GetPairedHeads().All(clsHead => clsHead.IsOnPAN)));
        }

        /// <summary>Comms shut down and started again, with new head objects made from ZigBitConfig.xml.</summary>
        public static void RecreatePairedHeads()
        {
            AlignmentHeadsManager clsManager = AlignmentHeadsManager.Instance();
            // The shutdown must reach eNOT_INITIALISED before simulation can be entered; entering
            // it must succeed, and leaving it again is what makes the heads anew.
            clsManager.ShutdownComms();
            Assert.True(WaitFor(() => clsManager.CommsStatus == CommsStatus.eNOT_INITIALISED));
            Assert.True(clsManager.EnableSimulationMode());
            clsManager.DisableSimulationMode();
            // Comms are still down after simulation ends, so this starts the operating PAN and
            // waits for both heads.
            WaitForOperatingHeads();
        }

        /// <summary>
        /// Polls every 50 ms until the condition holds or the timeout passes; the default 20000 ms
        /// allows about 400 checks. A condition already true returns at once; false comes only
        /// after the deadline passes with the condition still false.
        /// </summary>
        public static bool WaitFor(Func<bool> fncCondition, int nTimeout_ms = 20000)
        {
            DateTime stcEnd = DateTime.Now.AddMilliseconds(nTimeout_ms);
            while (!fncCondition())
            {
                if (DateTime.Now > stcEnd)
                {
                    return false;
                }
                Thread.Sleep(50);
            }
            return true;
        }

        /// <summary>
        /// The calibration a calibration run gives for this pair: the four positions of each chip as the
        /// heads read them, and angle pairs that leave the angle as read.
        /// </summary>
        public static void WriteCalibrationFile()
        {
            // Built per head and per chip, then saved as one file for the pair.
            HeadPairInclinometerCalib clsCalib = new HeadPairInclinometerCalib();
            foreach (MeasuringHead clsHead in new[] { HeadA, HeadB })
            {
                // The head is chosen by reference, so HeadA is stored as eHEAD_A and HeadB as
                // eHEAD_B.
                HeadType eType = clsHead == HeadA ? HeadType.eHEAD_A : HeadType.eHEAD_B;
                clsCalib.SetHeadInfo(eType, clsHead.ShortAddress, clsHead.CalibrationDate);
                foreach (ChipOrientation eChip in new[] { ChipOrientation.eINLINE, ChipOrientation.eOFFSET45 })
                {
                    // The four positions use 0, 180, -90 and 90 degrees, each stored as the ADC
                    // triple that MeasuringHead.Readings gives at that angle.
                    SetPosition(clsCalib, eType, eChip, InclinometerCalib.Position.eUP, 0);
                    SetPosition(clsCalib, eType, eChip, InclinometerCalib.Position.eDOWN, 180);
                    SetPosition(clsCalib, eType, eChip, InclinometerCalib.Position.eLEFT, -90);
                    SetPosition(clsCalib, eType, eChip, InclinometerCalib.Position.eRIGHT, 90);
                }
            }
            // Steps of 5 from 0 to 355 give 72 angle pairs.
            for (int nAngle = 0; nAngle < 360; nAngle += 5)
            {
                clsCalib.SetAnglePair(nAngle, -nAngle, -nAngle);
            }
            // A failed save fails setup here.
            Assert.True(clsCalib.SaveToFile(Dir));
        }

        private static void SetPosition(HeadPairInclinometerCalib clsCalib, HeadType eType, ChipOrientation eChip,
                                        InclinometerCalib.Position ePosition, double fAngle)
        {
            // The flag passed tells Readings whether the chip is the inline one; the first three
            // values become one InclinometerADCReadings.
            int[] anReadings = MeasuringHead.Readings(eChip == ChipOrientation.eINLINE, fAngle);
            clsCalib.SetPosition(eType, eChip, ePosition, new InclinometerADCReadings(anReadings[0], anReadings[1], anReadings[2]));
        }
    }

    /// <summary>The application's client of the state machine: its events, as they reach the client control's thread.</summary>
    internal sealed class MachineClient : IDisposable
    {
        /// <summary>
        /// Events of every kind in arrival order; BlockingCollection lets Next wait on it with a
        /// timeout.
        /// </summary>
        public readonly BlockingCollection<object> Events = new BlockingCollection<object>();
        /// <summary>
        /// Cleared by Record when an event arrives on any thread other than ClientThread, and never
        /// set back.
        /// </summary>
        public bool AllOnClientThread = true;

        public MachineClient()
        {
            AlignmentStateMachine clsMachine = Machine;
            // Subscribed before Start, so no event raised while the machine starts is missed.
            clsMachine.AcquisitionHeadDataEvent += OnHeadData;
            clsMachine.AcquisitionEvent += Record;
            clsMachine.ErrorEvent += Record;
            clsMachine.Start(HeadRig.Client);
            // The wait needs a different state object as well as eIDLE, so a machine already idle
            // must still pass through Reinit before the constructor goes on.
            AcquisitionState clsBefore = clsMachine.CurrentState;
            clsMachine.Reinit();
            Assert.True(HeadRig.WaitFor(() => clsMachine.CurrentState != clsBefore && clsMachine.CurrentStateId == AcqState.eIDLE));
            // events of earlier commands still queued for the client thread are not this test's
            HeadRig.Client.Invoke(new Action(() => { }));
            object clsStale;
            while (Events.TryTake(out clsStale)) { }
        }

        public static AlignmentStateMachine Machine { get { return AlignmentStateMachine.Instance(); } }

        /// <summary>The next event of type T that fncMatch accepts, or null after the timeout.</summary>
        public T Next<T>(Func<T, bool> fncMatch = null, int nTimeout_ms = 20000) where T : class
        {
            DateTime stcEnd = DateTime.Now.AddMilliseconds(nTimeout_ms);
            object clsEvent;
            // The remaining time is worked out again on each pass and clamped at 0. TryTake with 0
            // still returns a queued event, so past the deadline queued events are still scanned,
            // but the loop ends once the queue is empty. Events that don't match are taken and
            // lost, so a later Next can't see them.
            while (Events.TryTake(out clsEvent, Math.Max(0, (int)(stcEnd - DateTime.Now).TotalMilliseconds)))
            {
                T clsMatch = clsEvent as T;
                if (clsMatch != null && (fncMatch == null || fncMatch(clsMatch)))
                {
                    return clsMatch;
                }
            }
            return null;
        }

        public CommandResponseEvent<OpCodes> Response(AlignmentCommand clsCommand)
        {
            // Matched by reference to the command object the test posted.
            return Next<CommandResponseEvent<OpCodes>>(evt => evt.SourceCommand == clsCommand);
        }

        /// <summary>
        /// Only unsubscribes; the machine keeps running, and the next MachineClient starts and
        /// reinitialises it again.
        /// </summary>
        public void Dispose()
        {
            Machine.AcquisitionHeadDataEvent -= OnHeadData;
            Machine.AcquisitionEvent -= Record;
            Machine.ErrorEvent -= Record;
        }

        /// <summary>
        /// The HeadData payload is queued, not the response event that carried it.
        /// </summary>
        private void OnHeadData(CommandResponseEvent<OpCodes> evtSender, AlignmentEventArgs<HeadData> clsArgs)
        {
            Record(clsArgs.Data);
        }

        private void Record(AcquisitionEvent evtAcq)
        {
            Record((object)evtAcq);
        }

        private void Record(object clsEvent)
        {
            if (Thread.CurrentThread != HeadRig.ClientThread)
            {
                AllOnClientThread = false;
            }
            Events.Add(clsEvent);
        }
    }

    public class HeadJobsTests
    {
        public HeadJobsTests()
        {
            // xUnit makes a new instance for each test, so the rig is reset before every test.
            HeadRig.Start();
        }

        [Fact]
        public void PairingMovesBothHeadsToTheOperatingPANAndKeepsThemInZigBitConfig()
        {
            AlignmentHeadsManager clsManager = HeadRig.Manager;
            long nOperatingPAN;
            long nHandheldMac;

            // Sorted, so the order in which the heads were found does not matter.
            Assert.Equal("eHEAD_A eHEAD_B", string.Join(" ", HeadRig.UnpairedTypes.OrderBy(e => e)));
            Assert.True(clsManager.GetOperatingPANId(out nOperatingPAN));
            // The operating PAN id must equal the first eight bytes of the unit id, read as an
            // Int64.
            Assert.Equal(BitConverter.ToInt64(Framework.Platform.PdkApi.Platform.GetUnitId(), 0), nOperatingPAN);
            Assert.Equal(nOperatingPAN, HeadRig.HeadA.PanId);
            Assert.Equal(nOperatingPAN, HeadRig.Module.PanId);
            Assert.True(clsManager.GetHandheldMACAddress(out nHandheldMac));
            Assert.Equal(HeadRig.k_nHandheldMac, nHandheldMac);
            Assert.Equal(PAN.eOPERATING, clsManager.ActivePAN);
            Assert.Empty(clsManager.GetUnpairedHeads());
            Assert.Contains(CommsStatus.eREADY, HeadRig.PairingStatuses);
            Assert.Contains(CommsStatus.eNOT_INITIALISED, HeadRig.PairingStatuses);
            Assert.True(HeadRig.AvailableHeadsChanges >= 4);

            AlignmentHead clsHeadA = clsManager.GetPairedHead(HeadType.eHEAD_A);
            Assert.Equal(HeadRig.HeadA.ShortAddress, clsHeadA.ShortAddress);
            Assert.Equal(HeadPairedStatus.ePAIRED_AND_PRESENT, clsHeadA.GetPairedStatus());
            // With the default designation, head A is the stationary head.
            Assert.Same(clsHeadA, clsManager.GetPairedHead(HeadDesignation.eSTATIONARY));

            // the pairs are kept in ZigBitConfig.xml
            ZigBitConfig clsSaved = new ZigBitConfig();
            clsSaved.ReadXml(Path.Combine(HeadRig.Dir, "ZigBitConfig.xml"));
            // Both short addresses were saved; they are sorted to compare them.
            Assert.Equal(new[] { HeadRig.HeadA.ShortAddress, HeadRig.HeadB.ShortAddress },
                         clsSaved.Heads.Select(rowHead => rowHead.ShortAddress).OrderBy(n => n));

            // Swapping makes A the moveable head; the second swap restores the default for later
            // tests.
            clsManager.SwapHeadsDesignation();
            Assert.Same(clsHeadA, clsManager.GetPairedHead(HeadDesignation.eMOVEABLE));
            clsManager.SwapHeadsDesignation();
        }

        [Fact]
        public void InitHeadsAcceptsAValidPairAndNamesEachFailedRule()
        {
            AlignmentHeadsManager clsManager = HeadRig.Manager;
            // A valid pair succeeds first, so each failure below comes from the one rule it
            // breaks.
            Assert.Equal(OpCodes.eSUCCESS, clsManager.InitHeads());

            // The finally re-adds B, so a failing assert doesn't leave later tests without it.
            HeadRig.Module.RemoveChild(HeadRig.HeadB);
            try
            {
                // InitHeads is called only after the manager has seen B leave the PAN.
                Assert.True(HeadRig.WaitFor(() => !clsManager.GetPairedHead(HeadType.eHEAD_B).IsOnPAN));
                Assert.Equal(OpCodes.eNO_HEAD, clsManager.InitHeads());
                Assert.Equal(HeadPairedStatus.ePAIRED_NOT_PRESENT, clsManager.GetPairedHead(HeadType.eHEAD_B).GetPairedStatus());
            }
            finally
            {
                HeadRig.Module.AddChild(HeadRig.HeadB);
            }
            // The next checks need B back on the PAN.
            Assert.True(HeadRig.WaitFor(() => clsManager.GetPairedHead(HeadType.eHEAD_B).IsOnPAN));

            // Firmware 0x0200 is rejected as eNOT_SUPPORTED; 0x0210 lets the pair pass again.
            HeadRig.HeadB.FirmwareVersion = 0x0200;
            Assert.Equal(OpCodes.eNOT_SUPPORTED, clsManager.InitHeads());
            HeadRig.HeadB.FirmwareVersion = 0x0210;

            // Only the loaded data is cleared; InitInclinometerCalibration reads it back and
            // InitHeads succeeds.
            InclinometerCalibMgr.Instance().GetCalibData().Clear();
            Assert.Equal(OpCodes.eINVALID_CALIBRATION, clsManager.InitHeads());
            clsManager.InitInclinometerCalibration();
            Assert.Equal(OpCodes.eSUCCESS, clsManager.InitHeads());

            // a v1 head with a v2 head: the paired heads are made again, as after a restart
            HeadRig.HeadB.IsV2 = false;
            // Made again so the manager's heads reflect B now answering as v1; the mixed pair
            // fails as an invalid calibration.
            HeadRig.RecreatePairedHeads();
            Assert.Equal(OpCodes.eINVALID_CALIBRATION, clsManager.InitHeads());
            HeadRig.HeadB.IsV2 = true;

            // the head paired as A answers as a B head
            HeadRig.HeadA.IsHeadB = true;
            // A head paired as A that answers as a B head gives eINTERNAL_ERROR.
            HeadRig.RecreatePairedHeads();
            Assert.Equal(OpCodes.eINTERNAL_ERROR, clsManager.InitHeads());
            HeadRig.HeadA.IsHeadB = false;
            // Made again after the reset, so later tests get head objects that match the restored
            // heads.
            HeadRig.RecreatePairedHeads();
            Assert.Equal(OpCodes.eSUCCESS, clsManager.InitHeads());
        }

        /// <summary>
        /// Converts a base value to millimetres; Degrees below converts it to degrees.
        /// </summary>
        private static double Mm(double fBase) { return UnitsManager.Instance().FromBase(fBase, UnitsManager.Unit.eMM); }

        private static double Degrees(double fBase) { return UnitsManager.Instance().FromBase(fBase, UnitsManager.Unit.eDEGREES); }

        [Fact]
        public void AcquireDataGivesBothHeadsCombinedDataOnTheClientThreadUntilStopped()
        {
            // Set in base units: 1.5e-3 reads 1.5 mm in the asserts below.
            HeadRig.HeadA.Centroid = 1.5e-3;
            HeadRig.HeadB.Centroid = -0.7e-3;
            HeadRig.HeadA.AngleDegrees = 30;
            HeadRig.HeadB.AngleDegrees = 30;
            HeadRig.HeadA.ExternalTemperature = 19.5;
            using (MachineClient clsClient = new MachineClient())
            {
                // The flags request centroid, inclinometer and temperature data in each reading.
                AcquireDataCommand clsAcquire = new AcquireDataCommand(
                    AcquireDataCommand.Data.eCENTROID | AcquireDataCommand.Data.eINCLINOMETER | AcquireDataCommand.Data.eTEMPERATURE,
                    HeadRig.ClientId);
                MachineClient.Machine.PostCommand(clsAcquire);

                // Two readings show that the acquisition keeps streaming until it is stopped.
                for (int nReading = 0; nReading < 2; nReading++)
                {
                    HeadData clsData = clsClient.Next<HeadData>();
                    Assert.NotNull(clsData);
                    // With the default designation, A (1.5 mm) is the stationary head and B (-0.7
                    // mm) the moveable one.
                    CombinedData clsStationary = clsData.GetData(HeadDesignation.eSTATIONARY);
                    CombinedData clsMoveable = clsData.GetData(HeadDesignation.eMOVEABLE);
                    Assert.Equal(1.5, Mm(clsStationary.Centroid.Centroid), 3);
                    Assert.Equal(-0.7, Mm(clsMoveable.Centroid.Centroid), 3);
                    // both heads mirrored as designated: 30 degrees reads 330
                    Assert.Equal(330, Degrees(clsStationary.Inclinometer.Angle), 1);
                    Assert.Equal(330, Degrees(clsMoveable.Inclinometer.Angle), 1);
                    // Only head A had its external temperature set, and A is the stationary head.
                    Assert.Equal(19.5, UnitsManager.Instance().FromBase(clsStationary.Temperatures.External, UnitsManager.Unit.eDEGREES_C), 2);
                }
                Assert.Equal(AcqState.eACQUIRING, MachineClient.Machine.CurrentStateId);

                StopAcquisitionCommand clsStop = new StopAcquisitionCommand(HeadRig.ClientId);
                MachineClient.Machine.PostCommand(clsStop);
                // The stop is answered with eSUCCESS before the machine returns to idle.
                Assert.Equal(OpCodes.eSUCCESS, clsClient.Response(clsStop).Status);
                Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentStateId == AcqState.eIDLE));
                // Every event, readings included, reached the client on the client control's
                // thread.
                Assert.True(clsClient.AllOnClientThread);
            }
        }

        [Fact]
        public void AutorangingBringsEachSensorPeakIntoItsBand()
        {
            AlignmentHead.MaxAutorangeDistance = 5000;
            using (MachineClient clsClient = new MachineClient())
            {
                AlignmentHead clsHeadA = HeadRig.Manager.GetPairedHead(HeadType.eHEAD_A);
                AlignmentHead clsHeadB = HeadRig.Manager.GetPairedHead(HeadType.eHEAD_B);
                // Both flags are cleared, so the command must autorange each head for the assert
                // below to pass.
                clsHeadA.IsAutoranged = clsHeadB.IsAutoranged = false;
                DoAutorangingCommand clsAutorange = new DoAutorangingCommand(UnitsManager.Instance().ToBase(500, UnitsManager.Unit.eMM), HeadRig.ClientId);
                MachineClient.Machine.PostCommand(clsAutorange);
                Assert.Equal(OpCodes.eSUCCESS, clsClient.Response(clsAutorange).Status);

                Assert.True(clsHeadA.IsAutoranged && clsHeadB.IsAutoranged);
                // saturation 4000, ambient 100, gain 20 per step: the band 70..90% is 137..175
                Assert.InRange(clsHeadA.LaserBrightness, 137, 175);
                Assert.InRange(clsHeadB.LaserBrightness, 137, 175);
                // Both lasers are off again once autoranging has finished.
                Assert.False(HeadRig.HeadA.LaserOn || HeadRig.HeadB.LaserOn);

                // the sensors' peak range is set: readings with the autoranged lasers are good
                AcquireDataCommand clsAcquire = new AcquireDataCommand(HeadRig.ClientId);
                MachineClient.Machine.PostCommand(clsAcquire);
                // One reading is enough to check both sensors; the stop is posted without waiting
                // for its answer.
                HeadData clsData = clsClient.Next<HeadData>();
                MachineClient.Machine.PostCommand(new StopAcquisitionCommand(HeadRig.ClientId));
                Assert.Equal(CentroidData.SensorState.eOK, clsData.GetData(HeadDesignation.eSTATIONARY).Centroid.Sensor);
                Assert.Equal(CentroidData.SensorState.eOK, clsData.GetData(HeadDesignation.eMOVEABLE).Centroid.Sensor);
            }
        }

        [Fact]
        public void AutorangingFailsWhenNoLaserLightReachesTheSensor()
        {
            AlignmentHead.MaxAutorangeDistance = 5000;
            // With gain 0, no laser light reaches head B's sensor; the finally puts the gain back
            // to 20.
            HeadRig.HeadB.Gain = 0;
            try
            {
                using (MachineClient clsClient = new MachineClient())
                {
                    HeadRig.Manager.GetPairedHead(HeadType.eHEAD_A).IsAutoranged = false;
                    DoAutorangingCommand clsAutorange = new DoAutorangingCommand(UnitsManager.Instance().ToBase(500, UnitsManager.Unit.eMM), HeadRig.ClientId);
                    MachineClient.Machine.PostCommand(clsAutorange);
                    Assert.Equal(OpCodes.eLASER_TOO_DIM, clsClient.Response(clsAutorange).Status);
                    // A's flag was cleared beforehand and stays false, so the failed run did not
                    // mark A as autoranged.
                    Assert.False(HeadRig.Manager.GetPairedHead(HeadType.eHEAD_A).IsAutoranged);
                    // The machine is left in eERROR; the next MachineClient's Reinit brings it
                    // back to idle.
                    Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentStateId == AcqState.eERROR));
                }
            }
            finally
            {
                HeadRig.HeadB.Gain = 20;
            }
        }

        [Fact]
        public void SwitchLasersTurnsBothOnAndReinitTurnsThemOff()
        {
            using (MachineClient clsClient = new MachineClient())
            {
                DoSwitchLasersCommand clsSwitch = new DoSwitchLasersCommand(SwitchState.eON, HeadRig.ClientId);
                MachineClient.Machine.PostCommand(clsSwitch);
                Assert.Equal(OpCodes.eSUCCESS, clsClient.Response(clsSwitch).Status);
                Assert.True(HeadRig.HeadA.LaserOn && HeadRig.HeadB.LaserOn);
                // Switching on sets the laser to the maximum brightness.
                Assert.Equal(AlignmentHead.MaxLaserBrightness, HeadRig.HeadA.LaserBrightness);

                MachineClient.Machine.Reinit();
                // Polled, because the lasers go off some time after Reinit is called.
                Assert.True(HeadRig.WaitFor(() => !HeadRig.HeadA.LaserOn && !HeadRig.HeadB.LaserOn));
            }
        }

        [Fact]
        public void AFailedCommandLeadsToErrorStateAndReinitBringsTheMachineBack()
        {
            using (MachineClient clsClient = new MachineClient())
            {
                // B leaves while the client is subscribed, so the failure's events reach it; the
                // finally re-adds B.
                HeadRig.Module.RemoveChild(HeadRig.HeadB);
                try
                {
                    Assert.True(HeadRig.WaitFor(() => !HeadRig.Manager.GetPairedHead(HeadType.eHEAD_B).IsOnPAN));
                    AcquireDataCommand clsAcquire = new AcquireDataCommand(HeadRig.ClientId);
                    MachineClient.Machine.PostCommand(clsAcquire);
                    // The acquisition fails as eNO_HEAD and is answered to this client.
                    Assert.Equal(OpCodes.eNO_HEAD, clsClient.Response(clsAcquire).Status);
                    Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentStateId == AcqState.eERROR));

                    // initialising without head B fails again, with an ErrorEvent
                    MachineClient.Machine.Reinit();
                    Assert.Equal(OpCodes.eNO_HEAD, clsClient.Next<ErrorEvent<OpCodes>>().Status);
                    Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentStateId == AcqState.eERROR));
                }
                finally
                {
                    HeadRig.Module.AddChild(HeadRig.HeadB);
                }
                // B must be on the PAN again before Reinit can reach idle.
                Assert.True(HeadRig.WaitFor(() => HeadRig.Manager.GetPairedHead(HeadType.eHEAD_B).IsOnPAN));
                MachineClient.Machine.Reinit();
                Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentStateId == AcqState.eIDLE));
            }
        }

        [Fact]
        public void ResponsesForAnotherClientAreDropped()
        {
            using (MachineClient clsClient = new MachineClient())
            {
                // The acquisition is addressed to another client id.
                MachineClient.Machine.PostCommand(new AcquireDataCommand(HeadRig.ClientId + 1));
                Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentStateId == AcqState.eACQUIRING));
                // Waits 1.5 s: the machine is acquiring, yet no reading reaches this client.
                Assert.Null(clsClient.Next<HeadData>(null, 1500));

                StopAcquisitionCommand clsStop = new StopAcquisitionCommand(HeadRig.ClientId + 1);
                MachineClient.Machine.PostCommand(clsStop);
                Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentStateId == AcqState.eIDLE));
                // The stop's response is not delivered to this client either.
                Assert.Null(clsClient.Next<CommandResponseEvent<OpCodes>>(evt => evt.SourceCommand == clsStop, 500));
            }
        }

        [Fact]
        public void HeadBatteryStatusIsReportedEveryCheckInterval()
        {
            // Head A at 2.1 reads eLOW and head B stays eFULL; a check interval of 1 and a battery
            // check on the next command start the reports at once.
            HeadRig.HeadA.BatteryVoltage = 2.1;
            AlignmentHead.HeadBatteryCheckInterval = 1;
            AlignmentHead.CheckBatteryStateNextCmd();
            try
            {
                using (MachineClient clsClient = new MachineClient())
                {
                    BatteryDefines.State eState;
                    Assert.Equal(OpCodes.eSUCCESS, HeadRig.Manager.GetPairedHead(HeadType.eHEAD_A).GetBatteryState(out eState));
                    Assert.Equal(BatteryDefines.State.eLOW, eState);

                    MachineClient.Machine.PostCommand(new AcquireDataCommand(HeadRig.ClientId));
                    DateTime stcFirst = DateTime.Now;
                    // Each round waits for an A event and then a B event; any B event that comes
                    // before the A one is taken by the first search and lost, so the second wait
                    // uses a later one.
                    for (int nCheck = 0; nCheck < 2; nCheck++)
                    {
                        HeadBatteryStatusEvent evtA = clsClient.Next<HeadBatteryStatusEvent>(evt => evt.Head == HeadType.eHEAD_A);
                        Assert.Equal(BatteryDefines.State.eLOW, evtA.BatteryStatus);
                        Assert.Equal(BatteryDefines.State.eFULL, clsClient.Next<HeadBatteryStatusEvent>(evt => evt.Head == HeadType.eHEAD_B).BatteryStatus);
                    }
                    MachineClient.Machine.PostCommand(new StopAcquisitionCommand(HeadRig.ClientId));
                    // Two rounds must take at least 0.9 s from the moment the command was posted.
                    Assert.True(DateTime.Now - stcFirst >= TimeSpan.FromSeconds(0.9));
                }
            }
            finally
            {
                // Restores the defaults other tests expect: interval 60 and voltage 2.9.
                AlignmentHead.HeadBatteryCheckInterval = 60;
                HeadRig.HeadA.BatteryVoltage = 2.9;
            }
        }

        /// <summary>An S-record file (CR LF lines, as the firmware files come): a header, data records of nBytes each and an end record, checksums right.</summary>
        private static string WriteSRecFile(string strName, int nRecords, int nBytes)
        {
            List<string> lstLines = new List<string>();
            // Record 0 is the header, records 1 to nRecords carry data and record nRecords + 1 is
            // the end record, so the file has nRecords + 2 lines.
            for (int nRecord = 0; nRecord <= nRecords + 1; nRecord++)
            {
                string strType = nRecord == 0 ? "0" : (nRecord > nRecords ? "9" : "1");
                // Two address bytes: high 0, low nRecord * 16.
                List<byte> lstBytes = new List<byte> { 0, (byte)(nRecord * 16) };
                for (int nByte = 0; strType == "1" && nByte < nBytes; nByte++)
                {
                    // Data bytes run nRecord + nByte, cut to a byte.
                    lstBytes.Add((byte)(nRecord + nByte));
                }
                // The count byte covers the address, the data and the checksum: 40 data bytes give
                // 2 + 40 + 1 = 43.
                lstBytes.Insert(0, (byte)(lstBytes.Count + 1));
                // The checksum is the ones' complement of the low byte of the sum; the end record
                // for 2 data records has bytes 03 00 30, sum 51, checksum CC, so its line is
                // S9030030CC.
                lstBytes.Add((byte)~lstBytes.Sum(by => by));
                lstLines.Add("S" + strType + string.Concat(lstBytes.Select(by => by.ToString("X2"))));
            }
            string strPath = Path.Combine(HeadRig.Dir, strName);
            File.WriteAllText(strPath, string.Join("\r\n", lstLines) + "\r\n");
            return strPath;
        }

        [Fact]
        public void HeadFirmwareUpdatesAreSentLineByLineAndTheNewVersionsReadBack()
        {
            AlignmentHeadsManager clsManager = HeadRig.Manager;
            List<string> lstProgress = new List<string>();
            AlignmentHeadsManager.FirmwareUpdateStatus fncProgress = (eHead, nCurrent, nTotal) => lstProgress.Add(eHead + " " + nCurrent + "/" + nTotal);
            clsManager.FirmwareUpdateStatusChanged += fncProgress;
            try
            {
                // head firmware from an Intel hex file
                string strHex = Path.Combine(HeadRig.Dir, "head.hex");
                // Three hex lines; progress is reported with a total of 3, starting at 0.
                File.WriteAllLines(strHex, new[] { ":0400000001020304F2", ":0400040005060708DE", ":00000001FF" });
                int nOldVersion, nNewVersion;
                Assert.Equal(OpCodes.eSUCCESS, clsManager.GetPairedHead(HeadType.eHEAD_A).GetFirmwareVersion(out nOldVersion));
                Assert.True(clsManager.UpdateHeadFirmware(HeadType.eHEAD_A, strHex));
                Assert.Equal(new[] { "eHEAD_A 0/3", "eHEAD_A 1/3", "eHEAD_A 2/3", "eHEAD_A 3/3" }, lstProgress);
                // The head is back on the PAN after the update before its version is read.
                Assert.True(HeadRig.WaitFor(() => clsManager.GetPairedHead(HeadType.eHEAD_A).IsOnPAN));
                Assert.Equal(OpCodes.eSUCCESS, clsManager.GetPairedHead(HeadType.eHEAD_A).GetFirmwareVersion(out nNewVersion));
                Assert.Equal(nOldVersion + 1, nNewVersion);
                // A missing file returns false.
                Assert.False(clsManager.UpdateHeadFirmware(HeadType.eHEAD_A, Path.Combine(HeadRig.Dir, "missing.hex")));

                // the head's ZigBit firmware from an SREC file, records longer than one frame
                lstProgress.Clear();
                // Two data records of 40 bytes give 4 lines, reported 1/4 to 4/4, with no 0 report
                // as the hex update has.
                Assert.True(clsManager.UpdateHeadZigbitFirmware(HeadType.eHEAD_B, WriteSRecFile("head.srec", 2, 40)));
                Assert.Equal(new[] { "eHEAD_B 1/4", "eHEAD_B 2/4", "eHEAD_B 3/4", "eHEAD_B 4/4" }, lstProgress);
                Version clsSerialNet, clsBitCloud;
                // Polled: head B must rejoin and answer with the new SerialNet version before
                // BitCloud is checked.
                Assert.True(HeadRig.WaitFor(() => clsManager.GetPairedHead(HeadType.eHEAD_B).IsOnPAN &&
                    clsManager.GetPairedHead(HeadType.eHEAD_B).GetZigbitFwVersion(out clsSerialNet, out clsBitCloud) == OpCodes.eSUCCESS &&
                    clsSerialNet == new Version(1, 2, 4)));
                clsManager.GetPairedHead(HeadType.eHEAD_B).GetZigbitFwVersion(out clsSerialNet, out clsBitCloud);
                Assert.Equal(new Version(1, 4, 2), clsBitCloud);
            }
            finally
            {
                clsManager.FirmwareUpdateStatusChanged -= fncProgress;
            }
        }

        [Fact]
        public void HandheldZigBitFirmwareUpdateReportsProgressAndTheVersionIsReadBack()
        {
            AlignmentHeadsManager clsManager = HeadRig.Manager;
            List<int> lstProgress = new List<int>();
            List<FirmwareUpdateCompletion> lstComplete = new List<FirmwareUpdateCompletion>();
            List<Version> lstVersions = new List<Version>();
            AlignmentHeadsManager.ZigbitFwUpdateProgressHandler fncProgress = nPercent => lstProgress.Add(nPercent);
            AlignmentHeadsManager.ZigbitFwUpdateCompleteHandler fncComplete = eStatus => lstComplete.Add(eStatus);
            AlignmentHeadsManager.ZigbitVersionCheckedHandler fncVersion = (clsSerialNet, strSerialNet, clsBitCloud, strBitCloud) => lstVersions.Add(clsSerialNet);
            clsManager.ZigbitFwUpdateProgress += fncProgress;
            clsManager.ZigbitFwUpdateComplete += fncComplete;
            clsManager.ZigbitVersionChecked += fncVersion;
            // The module's version string is restored in finally.
            string strOldVersion = HeadRig.Module.Version;
            try
            {
                HeadRig.Module.Version = "ZigBit BitCloud v1.9.0; SerialNet v2.3.1";   // what the new image reports
                // Three data records give 5 lines, all of which the module must receive.
                Assert.True(clsManager.UpdateZigbitFirmware(WriteSRecFile("handheld.srec", 3, 16)));
                // Completion is reported through ZigbitFwUpdateComplete, so the test waits until
                // it has fired.
                Assert.True(HeadRig.WaitFor(() => lstComplete.Count > 0));
                Assert.Equal(FirmwareUpdateCompletion.eCOMPLETE, lstComplete.Single());
                Assert.Equal(5, HeadRig.Module.FirmwareRecords);
                Assert.NotEmpty(lstProgress);

                // the module starts afresh: comms are started again and the version read back
                clsManager.ShutdownComms();
                Assert.True(HeadRig.WaitFor(() => clsManager.CommsStatus == CommsStatus.eNOT_INITIALISED));
                HeadRig.WaitForOperatingHeads();
                // The versions are read after comms restart, so validity is polled.
                Assert.True(HeadRig.WaitFor(() => clsManager.IsVersionValid));
                Assert.Equal(new Version(2, 3, 1), clsManager.SerialNetVersion);
                Assert.Equal(new Version(1, 9, 0), clsManager.BitCloudVersion);
                // ZigbitVersionChecked also reported the new SerialNet version.
                Assert.Contains(new Version(2, 3, 1), lstVersions);
            }
            finally
            {
                HeadRig.Module.Version = strOldVersion;
                clsManager.ZigbitFwUpdateProgress -= fncProgress;
                clsManager.ZigbitFwUpdateComplete -= fncComplete;
                clsManager.ZigbitVersionChecked -= fncVersion;
            }
        }

        [Fact]
        public void AResumeRestartsTheNetworkAndCommsRecoveryBringsTheHeadsBack()
        {
            AlignmentHeadsManager clsManager = HeadRig.Manager;
            List<string> lstRecovery = new List<string>();
            Action fncInitiated = () => lstRecovery.Add("initiated");
            Action fncComplete = () => lstRecovery.Add("complete");
            clsManager.CommsRecoveryInitiated += fncInitiated;
            clsManager.CommsRecoveryComplete += fncComplete;
            try
            {
                // Cleared, so the check below sees only statuses from the resume.
                lock (HeadRig.CommsStatuses) HeadRig.CommsStatuses.Clear();
                PowerNotifications.DevicePower.Resume();
                HeadRig.WaitForOperatingHeads();
                // eNOT_INITIALISED shows that the resume shut comms down before they came back.
                Assert.Contains(CommsStatus.eNOT_INITIALISED, HeadRig.CommsStatuses);

                // once the restarted network is up, a comms failure is recovered: the module is
                // recovered and waits for its heads to rejoin
                Assert.Equal(OpCodes.eSUCCESS, clsManager.PerformCommsRecovery());
                // Recovery fires initiated, then complete, once each.
                Assert.Equal(new[] { "initiated", "complete" }, lstRecovery);
                Assert.True(clsManager.GetPairedHeads().All(clsHead => clsHead.IsOnPAN));
                // The heads can be initialised again after recovery.
                Assert.Equal(OpCodes.eSUCCESS, clsManager.InitHeads());

                // just after a resume the restarting network is left to come up
                PowerNotifications.DevicePower.Resume();
                // Recovery succeeds without firing either event again: the count stays 2.
                Assert.Equal(OpCodes.eSUCCESS, clsManager.PerformCommsRecovery());
                Assert.Equal(2, lstRecovery.Count);
                // Comms are left up on the operating PAN for later tests.
                HeadRig.WaitForOperatingHeads();
            }
            finally
            {
                clsManager.CommsRecoveryInitiated -= fncInitiated;
                clsManager.CommsRecoveryComplete -= fncComplete;
            }
        }
    }
}
