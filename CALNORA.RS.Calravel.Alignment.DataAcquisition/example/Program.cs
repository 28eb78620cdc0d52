/*
 * Runs the whole head-pair acquisition in one process against in-process ZigBitModule and
 * MeasuringHead objects. It writes the radio settings and an inclinometer calibration file into a
 * work folder, pairs the heads, moves them to the operating PAN, and starts the state machine with
 * a Windows Forms control as its client. The machine's events all go into one shared blocking
 * queue, which Next reads, while WaitFor polls status properties. Each step waits for the previous
 * one to finish. Readings at 0, 90, 180 and 270 degrees feed the misalignment calculation, whose
 * validity sets the exit code.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using CALNORA.RS.Calravel.Framework.Comms;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Platform;
using CALNORA.RS.Calravel.Framework.Utilities;
using Stubs.ZigBit;
using Measurement = CALNORA.RS.Calravel.Alignment.DataAcquisition.AlignmentPostProcessor.Measurement;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Example
{
    /// <summary>
    /// Example of the alignment data acquisition, playing the handheld application's part against the
    /// ZigBit module stand-in and its two measuring heads: sets the paths and settings, pairs and
    /// initialises the heads, autoranges, acquires a reading at four shaft positions and prints them
    /// with the misalignment. Usage: CALNORA.RS.Calravel.Alignment.DataAcquisition.Example.exe [work folder]
    /// (run under Xvfb: the state machine's client is a Windows Forms control).
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Shared between the handlers registered on the state machine, which add events, and the
        /// main thread, which takes them through Next and drains leftovers after each reading.
        /// </summary>
        private static readonly BlockingCollection<object> s_clsEvents = new BlockingCollection<object>();

        public static int Main(string[] astrArgs)
        {
            // The optional first argument names the work folder; without it a relative folder is
            // used, made absolute so both paths below name the same place.
            string strDir = Path.GetFullPath(astrArgs.Length > 0 ? astrArgs[0] : "heads-example");
            Directory.CreateDirectory(strDir);
            // Both paths point at the work folder, where ZigBitConfig.xml and the calibration file
            // are written below.
            CMCPath.UserPath = strDir;
            CMCPath.ResourcesPath = strDir;

            // the devices: the handheld's ZigBit module and heads A and B, switched on, on the pairing PAN
            ZigBitModule clsModule = new ZigBitModule();
            clsModule.Start();
            MeasuringHead clsHeadA = new MeasuringHead(false, 0x0025CA00000012A1, long.MinValue);
            MeasuringHead clsHeadB = new MeasuringHead(true, 0x0025CA00000012B2, long.MinValue);
            // Each head holds a reference to the other, linking the pair both ways.
            clsHeadA.Opposite = clsHeadB;
            clsHeadB.Opposite = clsHeadA;
            clsModule.AddChild(clsHeadA);
            clsModule.AddChild(clsHeadB);

            // the settings: the module's port and the handheld's address
            ZigBitConfig clsConfig = new ZigBitConfig();
            // One PAN row and one handheld row are written; the port name is taken from the module
            // so the settings name the module's own port.
            ZigBitConfig.PANRow rowPAN = clsConfig.PAN.NewPANRow();
            rowPAN.PortName = clsModule.PortName;
            clsConfig.PAN.AddPANRow(rowPAN);
            ZigBitConfig.HandheldRow rowHandheld = clsConfig.Handheld.NewHandheldRow();
            rowHandheld.ExtendedAddress = 0x0025CA00000000F0;
            clsConfig.Handheld.AddHandheldRow(rowHandheld);
            // Written before AlignmentHeadsManager.Instance() is first called below.
            clsConfig.WriteXml(Path.Combine(strDir, "ZigBitConfig.xml"));

            // pairing
            AlignmentHeadsManager clsManager = AlignmentHeadsManager.Instance();
            clsManager.EnablePairingPAN();
            // Pairing starts only once comms are ready and exactly two unpaired heads are seen;
            // WaitFor throws after 30 s otherwise.
            WaitFor(() => clsManager.CommsStatus == CommsStatus.eREADY && clsManager.GetUnpairedHeads().Count == 2, "heads on the pairing PAN");
            foreach (AlignmentHead clsHead in clsManager.GetUnpairedHeads())
            {
                Console.WriteLine("Pairing head {0} at {1:X4}: {2}", AlignmentHead.GetHeadLabel(clsHead.GetTypeOfHead()),
                                  clsHead.ShortAddress, clsManager.StartPairing(clsHead));
            }
            // Waiting for eNOT_INITIALISED ensures the shutdown has finished before
            // EnableOperatingPAN brings comms up again.
            clsManager.ShutdownComms();
            WaitFor(() => clsManager.CommsStatus == CommsStatus.eNOT_INITIALISED, "comms shut down");
            clsManager.EnableOperatingPAN();
            // All() is true on an empty list, so this wait also ends once comms are ready if no
            // head ended up paired.
            WaitFor(() => clsManager.CommsStatus == CommsStatus.eREADY && clsManager.GetPairedHeads().All(clsHead => clsHead.IsOnPAN),
                    "paired heads on the operating PAN");
            long nPANId;
            clsManager.GetOperatingPANId(out nPANId);
            Console.WriteLine("Operating PAN {0:X16}: heads {1}", nPANId,
                              string.Join(", ", clsManager.GetPairedHeads().Select(clsHead => clsHead.GetHeadLabel() + " " + clsHead.Designation)));

            // the pair's inclinometer calibration file, as the calibration at the factory leaves it
            WriteCalibrationFile(strDir, clsHeadA, clsHeadB);
            clsManager.InitInclinometerCalibration();

            // the client: a Windows Forms control on a thread of its own
            Form clsClient = null;
            ManualResetEvent evtClientReady = new ManualResetEvent(false);
            Thread thdClient = new Thread(() =>
            {
                clsClient = new Form();
                // Reading Handle creates the window handle on this thread, binding the control to
                // it. The event is set only afterwards, so the main thread never reads clsClient
                // before it is assigned. Application.Run then pumps the messages that carry the
                // machine's BeginInvoke calls.
                IntPtr hWnd = clsClient.Handle;
                evtClientReady.Set();
                Application.Run();
            });
            // A background thread, so the message loop does not keep the process alive once Main
            // returns.
            thdClient.IsBackground = true;
            thdClient.Start();
            evtClientReady.WaitOne();
            // The form's hash code serves as the client id carried by every command below.
            int nClientId = clsClient.GetHashCode();

            AlignmentStateMachine clsMachine = AlignmentStateMachine.Instance();
            // All three kinds of event go into the same queue; Next separates them by type.
            clsMachine.AcquisitionHeadDataEvent += (evtSender, clsArgs) => s_clsEvents.Add(clsArgs.Data);
            clsMachine.AcquisitionEvent += evtAcq => s_clsEvents.Add(evtAcq);
            clsMachine.ErrorEvent += evtError => s_clsEvents.Add(evtError);
            clsMachine.Start(clsClient);
            // eERROR is accepted as well, so a failed initialisation ends the wait instead of
            // running into the timeout.
            WaitFor(() => clsMachine.CurrentStateId == AcqState.eIDLE || clsMachine.CurrentStateId == AcqState.eERROR, "heads initialised");
            Console.WriteLine("Heads initialised: {0}", clsMachine.CurrentStateId);

            // autoranging for heads 500 mm apart
            AlignmentHead.MaxAutorangeDistance = 5000;
            // The 500 mm distance is converted to the base unit by UnitsManager before it goes
            // into the command.
            DoAutorangingCommand clsAutorange = new DoAutorangingCommand(UnitsManager.Instance().ToBase(500, UnitsManager.Unit.eMM), nClientId);
            clsMachine.PostCommand(clsAutorange);
            // Next discards other events until the response whose SourceCommand is this same
            // command object (AcquisitionCommand defines no equality, so == compares references).
            Console.WriteLine("Autoranging: {0}, laser brightness A {1}, B {2}", Next<CommandResponseEvent<OpCodes>>(evt => evt.SourceCommand == clsAutorange).Status,
                              clsManager.GetPairedHead(HeadType.eHEAD_A).LaserBrightness, clsManager.GetPairedHead(HeadType.eHEAD_B).LaserBrightness);

            // a reading at four shaft positions; the misaligned machine moves each laser spot with the rotation
            List<Measurement> lstMeasurements = new List<Measurement>();
            foreach (double fRotation in new double[] { 0, 90, 180, 270 })
            {
                double fRadians = fRotation * Math.PI / 180;
                clsHeadA.AngleDegrees = clsHeadB.AngleDegrees = fRotation;
                // Each spot moves on a circle around a fixed offset. At 0 deg head A reads (0.30 +
                // 2.0)e-3 = 2.3e-3 and at 90 deg (0.10 + 2.0)e-3 = 2.1e-3; head B at 0 deg reads
                // (-0.05 - 1.0)e-3 = -1.05e-3.
                clsHeadA.Centroid = (0.30 * Math.Cos(fRadians) + 0.10 * Math.Sin(fRadians) + 2.0) * 1e-3;
                clsHeadB.Centroid = (-0.05 * Math.Cos(fRadians) + 0.20 * Math.Sin(fRadians) - 1.0) * 1e-3;

                // Acquisition is started, the first HeadData is taken and acquisition is stopped;
                // readings produced before the stop is handled must be thrown away.
                clsMachine.PostCommand(new AcquireDataCommand(nClientId));
                HeadData clsData = Next<HeadData>(null);
                clsMachine.PostCommand(new StopAcquisitionCommand(nClientId));
                WaitFor(() => clsMachine.CurrentStateId == AcqState.eIDLE, "acquisition stopped");
                // An empty Invoke returns only after every BeginInvoke queued earlier on the
                // client thread has run, so all pre-stop events are in the queue before it is
                // drained.
                clsClient.Invoke(new Action(() => { }));   // the readings taken before the stop arrived
                object clsStale;
                // Draining here makes the next position's Next receive a fresh reading rather than
                // one left over from this position.
                while (s_clsEvents.TryTake(out clsStale)) { }

                // Data is selected by stationary or moveable designation, not by head A or B, so
                // the Measurement order follows the pairing's designations.
                CombinedData clsS = clsData.GetData(HeadDesignation.eSTATIONARY);
                CombinedData clsM = clsData.GetData(HeadDesignation.eMOVEABLE);
                Measurement clsMeas = new Measurement(clsS.Inclinometer.Angle, clsM.Inclinometer.Angle, clsS.Centroid.Centroid, clsM.Centroid.Centroid);
                lstMeasurements.Add(clsMeas);
                Console.WriteLine("Reading at {0,3} deg: S angle {1:0.0} deg, centroid {2} ({3}); M angle {4:0.0} deg, centroid {5} ({6})", fRotation,
                                  UnitsManager.Instance().FromBase(clsS.Inclinometer.Angle, UnitsManager.Unit.eDEGREES), clsS.Centroid, clsS.Centroid.Sensor,
                                  UnitsManager.Instance().FromBase(clsM.Inclinometer.Angle, UnitsManager.Unit.eDEGREES), clsM.Centroid, clsM.Centroid.Sensor);
            }

            // Both distances are converted from millimetres to the base unit; lstMeasurements
            // holds the four readings taken above.
            AlignmentPostProcessor.Misalignment clsMisalignment = AlignmentPostProcessor.CalcMisalignment(
                lstMeasurements, UnitsManager.Instance().ToBase(500, UnitsManager.Unit.eMM), UnitsManager.Instance().ToBase(250, UnitsManager.Unit.eMM));
            UnitsManager clsUnits = UnitsManager.Instance();
            Console.WriteLine("Misalignment: angular vertical {0:0.000}/100, horizontal {1:0.000}/100; parallel vertical {2:0.000} mm, horizontal {3:0.000} mm",
                              clsMisalignment.AngularVertical, clsMisalignment.AngularHorizontal,
                              clsUnits.FromBase(clsMisalignment.ParallelVertical, UnitsManager.Unit.eMM),
                              clsUnits.FromBase(clsMisalignment.ParallelHorizontal, UnitsManager.Unit.eMM));

            // Disposal runs in the reverse order of creation: machine, then manager, then module.
            clsMachine.Dispose();
            clsManager.Dispose();
            clsModule.Dispose();
            // The exit code is 0 only when the misalignment result is valid.
            return clsMisalignment.IsValid ? 0 : 1;
        }

        /// <summary>
        /// Takes events in order and discards any of another type or rejected by fncMatch; a null
        /// fncMatch accepts any event of type T. Each take waits up to 30 s, so the timeout
        /// restarts after every discarded event.
        /// </summary>
        private static T Next<T>(Func<T, bool> fncMatch) where T : class
        {
            object clsEvent;
            while (s_clsEvents.TryTake(out clsEvent, 30000))
            {
                T clsMatch = clsEvent as T;
                if (clsMatch != null && (fncMatch == null || fncMatch(clsMatch)))
                {
                    return clsMatch;
                }
            }
            throw new TimeoutException("No " + typeof(T).Name + " from the state machine");
        }

        private static void WaitFor(Func<bool> fncCondition, string strWhat)
        {
            // Polls every 50 ms against a wall-clock deadline 30 s ahead; the condition is checked
            // before the deadline, so it throws only if the condition is still false after the
            // deadline.
            DateTime stcEnd = DateTime.Now.AddSeconds(30);
            while (!fncCondition())
            {
                if (DateTime.Now > stcEnd)
                {
                    throw new TimeoutException("Timed out waiting for " + strWhat);
                }
                Thread.Sleep(50);
            }
        }

        /// <summary>
        /// Builds a complete pair calibration: head info, then ADC readings at four positions for
        /// each of the two chips, then the angle pairs, and saves it into strDir. SaveToFile needs
        /// all of these to be set.
        /// </summary>
        private static void WriteCalibrationFile(string strDir, MeasuringHead clsHeadA, MeasuringHead clsHeadB)
        {
            HeadPairInclinometerCalib clsCalib = new HeadPairInclinometerCalib();
            foreach (MeasuringHead clsHead in new[] { clsHeadA, clsHeadB })
            {
                HeadType eType = clsHead == clsHeadA ? HeadType.eHEAD_A : HeadType.eHEAD_B;
                clsCalib.SetHeadInfo(eType, clsHead.ShortAddress, clsHead.CalibrationDate);
                foreach (ChipOrientation eChip in new[] { ChipOrientation.eINLINE, ChipOrientation.eOFFSET45 })
                {
                    // Each position is paired with a rotation in degrees, from which
                    // MeasuringHead.Readings gives that chip's three ADC values.
                    foreach (KeyValuePair<InclinometerCalib.Position, double> clsPosition in new Dictionary<InclinometerCalib.Position, double>
                             { { InclinometerCalib.Position.eUP, 0 }, { InclinometerCalib.Position.eDOWN, 180 },
                               { InclinometerCalib.Position.eLEFT, -90 }, { InclinometerCalib.Position.eRIGHT, 90 } })
                    {
                        int[] anReadings = MeasuringHead.Readings(eChip == ChipOrientation.eINLINE, clsPosition.Value);
                        clsCalib.SetPosition(eType, eChip, clsPosition.Key, new InclinometerADCReadings(anReadings[0], anReadings[1], anReadings[2]));
                    }
                }
            }
            // 0 to 355 in 5-degree steps gives 72 pairs, the minimum IsCalibrationValid accepts;
            // both heads' actual angle is the negated nominal.
            for (int nAngle = 0; nAngle < 360; nAngle += 5)
            {
                clsCalib.SetAnglePair(nAngle, -nAngle, -nAngle);
            }
            clsCalib.SaveToFile(strDir);
        }
    }
}
