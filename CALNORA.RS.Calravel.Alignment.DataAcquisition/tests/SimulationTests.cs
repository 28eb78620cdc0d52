/*
 * Runs the heads against the PC head simulator in place of the real network. The real comms must
 * be shut down first. The simulator then writes the address file and is given each head's
 * centroid, angle and temperature, and simulation mode brings the heads up on the PAN. A combined
 * acquisition must return those values in base units. After the simulator drops its connections, a
 * single centroid or temperature acquisition must end in a comms error, with Reinit bringing the
 * machine back to idle each time; simulation mode is turned off and the address file removed even
 * if an assertion fails.
 */
using System;
using System.IO;
using System.Linq;
using CALNORA.RS.Calravel.Framework.Comms;
using CALNORA.RS.Calravel.Framework.DataAcquisition;
using CALNORA.RS.Calravel.Framework.Utilities;
using Stubs.HeadSimulator;
using Xunit;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    public class SimulationTests
    {
        [Fact]
        public void SimulatedHeadsAcquireFromThePCSimulatorWhileRealCommsAreInactive()
        {
            HeadRig.Start();
            AlignmentHeadsManager clsManager = HeadRig.Manager;
            Assert.False(clsManager.EnableSimulationMode());   // not while the real network is up
            clsManager.ShutdownComms();
            // Shutdown is not instant, so the test waits for the status rather than checking it at
            // once.
            Assert.True(HeadRig.WaitFor(() => clsManager.CommsStatus == CommsStatus.eNOT_INITIALISED));

            using (HeadSimulator clsSimulator = new HeadSimulator().Start())
            {
                // the address file SimulatedHead reads, where it looks for it
                clsSimulator.WriteAddressFile("\\ActiveSyncServer.txt");
                // Values are set in base units; head A ends up the stationary head and head B the
                // moveable one.
                clsSimulator["eHEAD_A"].Centroid = UnitsManager.Instance().ToBase(0.25, UnitsManager.Unit.eMM);
                clsSimulator["eHEAD_B"].Centroid = UnitsManager.Instance().ToBase(-0.5, UnitsManager.Unit.eMM);
                clsSimulator["eHEAD_B"].AngleRadians = Math.PI / 2;
                clsSimulator["eHEAD_A"].Temperature = 18;
                try
                {
                    Assert.True(clsManager.EnableSimulationMode());
                    Assert.Equal(CommsStatus.eREADY, clsManager.CommsStatus);
                    // Every paired head must have joined the PAN, not only the first.
                    Assert.True(clsManager.GetPairedHeads().All(clsHead => clsHead.IsOnPAN));

                    using (MachineClient clsClient = new MachineClient())
                    {
                        Assert.Equal("eMOVEABLE", clsSimulator["eHEAD_B"].Designation);
                        AlignmentHead.CheckBatteryStateNextCmd();   // checked now, so not again in this test
                        MachineClient.Machine.PostCommand(new AcquireDataCommand(
                            AcquireDataCommand.Data.eCENTROID | AcquireDataCommand.Data.eINCLINOMETER | AcquireDataCommand.Data.eTEMPERATURE,
                            HeadRig.ClientId));
                        // Blocks until the first HeadData event; the stop is posted only after it,
                        // so the reply checked is for this stop.
                        HeadData clsData = clsClient.Next<HeadData>();
                        StopAcquisitionCommand clsStop = new StopAcquisitionCommand(HeadRig.ClientId);
                        MachineClient.Machine.PostCommand(clsStop);
                        Assert.Equal(OpCodes.eSUCCESS, clsClient.Response(clsStop).Status);

                        CombinedData clsStationary = clsData.GetData(HeadDesignation.eSTATIONARY);
                        CombinedData clsMoveable = clsData.GetData(HeadDesignation.eMOVEABLE);
                        // Turned back to mm, degrees and °C so they compare with the values given
                        // to the simulator.
                        Assert.Equal(0.25, UnitsManager.Instance().FromBase(clsStationary.Centroid.Centroid, UnitsManager.Unit.eMM), 6);
                        Assert.Equal(-0.5, UnitsManager.Instance().FromBase(clsMoveable.Centroid.Centroid, UnitsManager.Unit.eMM), 6);
                        Assert.Equal(90, UnitsManager.Instance().FromBase(clsMoveable.Inclinometer.Angle, UnitsManager.Unit.eDEGREES), 6);
                        Assert.Equal(18, UnitsManager.Instance().FromBase(clsStationary.Temperatures.External, UnitsManager.Unit.eDEGREES_C), 6);

                        // with the link to the simulator lost, a centroid or temperature read is a comms error, not a reading of 0
                        foreach (AcquireDataCommand.Data eData in new[] { AcquireDataCommand.Data.eCENTROID, AcquireDataCommand.Data.eTEMPERATURE })
                        {
                            // Dropped on each pass, since the Reinit at the end of the previous
                            // pass connects the heads again.
                            clsSimulator.DropConnections();
                            AcquireDataCommand clsAcquire = new AcquireDataCommand(eData, HeadRig.ClientId);
                            MachineClient.Machine.PostCommand(clsAcquire);
                            // Takes the first HeadData or the response to this command, whichever
                            // comes first, so a reading arriving instead of the error fails the
                            // type check.
                            object clsEvent = clsClient.Next<object>(evt => evt is HeadData ||
                                (evt is CommandResponseEvent<OpCodes> && ((CommandResponseEvent<OpCodes>)evt).SourceCommand == clsAcquire));
                            Assert.Equal(OpCodes.eCOMMS_ERROR, Assert.IsType<CommandResponseEvent<OpCodes>>(clsEvent).Status);

                            // reinit connects the heads again
                            AcquisitionState clsBefore = MachineClient.Machine.CurrentState;
                            MachineClient.Machine.Reinit();
                            Assert.True(HeadRig.WaitFor(() => MachineClient.Machine.CurrentState != clsBefore && MachineClient.Machine.CurrentStateId == AcqState.eIDLE));
                        }
                    }
                }
                finally
                {
                    clsManager.DisableSimulationMode();
                    // The same rooted path the simulator wrote to at the start.
                    File.Delete("\\ActiveSyncServer.txt");
                }
            }
        }
    }
}
