/*
 * Checks that answered firmware-version commands to heads A and B leave the manager's comms ready
 * without raising a CommsStatusChanged event.
 */
using CALNORA.RS.Calravel.Framework.Comms;
using Xunit;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    public class CommsStatusTests
    {
        [Fact]
        public void CommsStayReadyWhileCommandsAreAnswered()
        {
            HeadRig.Start();
            // The handler adds to this list from other threads, so clearing it under the same lock
            // leaves only what the two commands below raise.
            lock (HeadRig.CommsStatuses) HeadRig.CommsStatuses.Clear();

            // each command takes the module through awaiting a response and back to ready
            int nVersion;
            Assert.Equal(OpCodes.eSUCCESS, HeadRig.Manager.GetPairedHead(HeadType.eHEAD_A).GetFirmwareVersion(out nVersion));
            Assert.Equal(OpCodes.eSUCCESS, HeadRig.Manager.GetPairedHead(HeadType.eHEAD_B).GetFirmwareVersion(out nVersion));

            Assert.Equal(CommsStatus.eREADY, HeadRig.Manager.CommsStatus);
            // The module passes through awaiting a response and back for each command, yet the
            // list stays empty: those steps raise no CommsStatusChanged event.
            lock (HeadRig.CommsStatuses) Assert.Empty(HeadRig.CommsStatuses);
        }
    }
}
