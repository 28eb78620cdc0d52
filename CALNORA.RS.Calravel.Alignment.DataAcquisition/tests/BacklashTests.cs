using System;
using CALNORA.RS.Calravel.Framework.Utilities;
using Xunit;
using Measurement = CALNORA.RS.Calravel.Alignment.DataAcquisition.AlignmentPostProcessor.Measurement;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    /// <summary>
    /// Backlash compensation applies to a pair of v1 heads (sensors offset from the shaft), so these run with
    /// the head stand-ins of HeadRig made v1.
    /// </summary>
    public class BacklashTests
    {
        private static readonly UnitsManager s_clsUnits = UnitsManager.Instance();

        private static Measurement Meas(double fDegS, double fDegM)
        {
            return new Measurement(s_clsUnits.ToBase(fDegS, UnitsManager.Unit.eDEGREES), s_clsUnits.ToBase(fDegM, UnitsManager.Unit.eDEGREES),
                                   s_clsUnits.ToBase(1, UnitsManager.Unit.eMM), s_clsUnits.ToBase(2, UnitsManager.Unit.eMM));
        }

        /// <summary>Millimetres added to the centroids for a sensor 6 mm off the shaft and the heads fDeg apart</summary>
        private static double Shift(Measurement clsMeas, double fDeg)
        {
            Assert.Equal(clsMeas.DataS.Centroid - s_clsUnits.ToBase(1, UnitsManager.Unit.eMM), clsMeas.DataM.Centroid - s_clsUnits.ToBase(2, UnitsManager.Unit.eMM), 12);
            return s_clsUnits.FromBase(clsMeas.DataS.Centroid, UnitsManager.Unit.eMM) - 1 - 6 * Math.Tan(fDeg * Math.PI / 180);
        }

        private static void WithV1Heads(Action<AlignmentPostProcessor> fncTest)
        {
            HeadRig.Start();
            HeadRig.HeadA.IsV2 = false;
            HeadRig.HeadB.IsV2 = false;
            AlignmentPostProcessor clsProcessor = AlignmentPostProcessor.Instance();
            try
            {
                HeadRig.RecreatePairedHeads();
                Assert.Equal(HeadVariant.eHEAD_v1, HeadRig.Manager.GetPairedHeadsVariant());
                clsProcessor.BacklashCompMode = BacklashCompensationMode.eBACKLASH_COMP_PARTIAL;
                clsProcessor.ResetBacklashCompensation();
                fncTest(clsProcessor);
            }
            finally
            {
                clsProcessor.BacklashCompMode = BacklashCompensationMode.eBACKLASH_COMP_PARTIAL;
                HeadRig.HeadA.IsV2 = true;
                HeadRig.HeadB.IsV2 = true;
                HeadRig.RecreatePairedHeads();
            }
        }

        [Fact]
        public void CompensateBacklashMovesTheCentroidsByTheSensorOffsetAtTheAngleBetweenTheHeads()
        {
            WithV1Heads(clsProcessor => Assert.Equal(0, Shift(clsProcessor.CompensateBacklash(Meas(30, 32)), 2), 9));
        }

        [Fact]
        public void CompensateBacklashSmoothsTheAngleIgnoresLargeAnglesAndCanBeOff()
        {
            WithV1Heads(clsProcessor =>
            {
                clsProcessor.CompensateBacklash(Meas(30, 32));
                // within the smoothing threshold of the last reading: the angles are averaged
                Assert.Equal(0, Shift(clsProcessor.CompensateBacklash(Meas(30.1, 32.2)), 2.05), 9);
                // a turn past the threshold starts the average again; more than 10° apart gives no compensation
                Assert.Equal(0, Shift(clsProcessor.CompensateBacklash(Meas(60, 72)), 0), 9);

                clsProcessor.BacklashCompMode = BacklashCompensationMode.eBACKLASH_COMP_OFF;
                Measurement clsRaw = Meas(30, 32);
                Assert.Same(clsRaw, clsProcessor.CompensateBacklash(clsRaw));
            });
        }
    }
}
