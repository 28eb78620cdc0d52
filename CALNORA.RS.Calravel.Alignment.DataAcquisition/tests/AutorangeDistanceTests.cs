/*
 * Checks that an autorange request for 6000 mm, past a 5000 mm maximum, succeeds, marks head A as
 * autoranged and sets full brightness without switching the laser on.
 */
using CALNORA.RS.Calravel.Framework.Utilities;
using Xunit;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    public class AutorangeDistanceTests
    {
        [Fact]
        public void AutorangingBeyondTheMaximumDistanceSetsFullBrightnessWithoutMeasuringSaturation()
        {
            HeadRig.Start();
            AlignmentHead.MaxAutorangeDistance = 5000;   // millimetres
            using (MachineClient clsClient = new MachineClient())
            {
                AlignmentHead clsHeadA = HeadRig.Manager.GetPairedHead(HeadType.eHEAD_A);
                // Cleared first, so the assertion below shows that the command set it.
                clsHeadA.IsAutoranged = false;
                // The distance is converted from millimetres to base units before it goes into the
                // command.
                DoAutorangingCommand clsAutorange = new DoAutorangingCommand(UnitsManager.Instance().ToBase(6000, UnitsManager.Unit.eMM), HeadRig.ClientId);
                MachineClient.Machine.PostCommand(clsAutorange);
                Assert.Equal(OpCodes.eSUCCESS, clsClient.Response(clsAutorange).Status);

                Assert.True(clsHeadA.IsAutoranged);
                Assert.Equal(AlignmentHead.MaxLaserBrightness, clsHeadA.LaserBrightness);
                // the saturation is taken as known, so the laser is never switched on
                Assert.False(HeadRig.HeadA.LaserOn);
            }
        }
    }
}
