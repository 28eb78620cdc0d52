/*
 * Checks AlignmentPostProcessor's sums, with inputs built in base units through UnitsManager. It
 * fits centroids taken at several shaft angles to a misalignment, and checks the power loss
 * factor, the offset at a foot and the total drop in the plane of an angle. HorizontalCorrections
 * starts from an aligned machine and gives the shims as single measurements are updated. Angular
 * values are per 100, so a gradient times a distance in mm, divided by 100, gives mm.
 */
using System;
using System.Collections.Generic;
using CALNORA.RS.Calravel.Framework.Utilities;
using Xunit;
using Measurement = CALNORA.RS.Calravel.Alignment.DataAcquisition.AlignmentPostProcessor.Measurement;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    public class PostProcessorTests
    {
        private static readonly UnitsManager s_clsUnits = UnitsManager.Instance();

        /// <summary>
        /// Mm and Deg turn test values into base units, since the post processor works only in
        /// those.
        /// </summary>
        private static double Mm(double fMm) { return s_clsUnits.ToBase(fMm, UnitsManager.Unit.eMM); }

        private static double Deg(double fDeg) { return s_clsUnits.ToBase(fDeg, UnitsManager.Unit.eDEGREES); }

        /// <summary>
        /// Both heads at fDeg, centroids in mm
        /// </summary>
        private static Measurement Meas(double fDeg, double fCentroidSMm, double fCentroidMMm)
        {
            return new Measurement(Deg(fDeg), Deg(fDeg), Mm(fCentroidSMm), Mm(fCentroidMMm));
        }

        [Fact]
        public void CalcMisalignmentFitsTheCentroidsAtSeveralAngles()
        {
            // Static centroid = 0.1 sin + 0.3 cos + 2; moveable = 0.2 sin - 0.05 cos - 1 (mm)
            List<Measurement> lstMeas = new List<Measurement>();
            foreach (double fDeg in new double[] { 0, 60, 135, 200, 290 })
            {
                double fR = fDeg * Math.PI / 180;
                lstMeas.Add(Meas(fDeg, 0.1 * Math.Sin(fR) + 0.3 * Math.Cos(fR) + 2, 0.2 * Math.Sin(fR) - 0.05 * Math.Cos(fR) - 1));
            }

            // The constant terms 2 and -1 drop out. The expected values agree with the sine terms
            // giving (0.1 + 0.2) / 500 × 100 = 0.06 and 0.2 - 0.06 × 250 / 100 = 0.05 mm, and the
            // cosine terms giving (0.3 - 0.05) / 500 × 100 = 0.05 and -0.05 - 0.05 × 250 / 100 =
            // -0.175 mm.
            AlignmentPostProcessor.Misalignment clsMis = AlignmentPostProcessor.CalcMisalignment(lstMeas, Mm(500), Mm(250));

            Assert.True(clsMis.IsValid);
            Assert.Equal(0.06, clsMis.AngularHorizontal, 9);
            Assert.Equal(0.05, clsMis.AngularVertical, 9);
            Assert.Equal(Mm(0.05), clsMis.ParallelHorizontal, 9);
            Assert.Equal(Mm(-0.175), clsMis.ParallelVertical, 9);
        }

        [Fact]
        public void CalcMisalignmentNeedsThreeAnglesThatDiffer()
        {
            // Two angles are too few for the fit, and the result is invalid rather than an
            // exception.
            Assert.False(AlignmentPostProcessor.CalcMisalignment(new List<Measurement> { Meas(0, 1, 1), Meas(90, 1, 1) }, Mm(500), Mm(250)).IsValid);
            // All at one angle: no fit, the singular matrix is caught
            Assert.False(AlignmentPostProcessor.CalcMisalignment(new List<Measurement> { Meas(30, 1, 1), Meas(30, 2, 1), Meas(30, 3, 1) }, Mm(500), Mm(250)).IsValid);
        }

        [Fact]
        public void CalcPowerLossFactorCombinesAngularAndParallelLoss()
        {
            // Angular 3 and 4 per 100, parallel 0.3 mm and 0.4 mm over a 10 mm coupling: each a 5 per 100 gradient
            AlignmentPostProcessor.Misalignment clsMis = new AlignmentPostProcessor.Misalignment(4, Mm(0.4), 3, Mm(0.3));

            Assert.Equal(0.0973814683, AlignmentPostProcessor.CalcPowerLossFactor(clsMis, Mm(10)), 9);
        }

        [Fact]
        public void CalcFootOffsetAddsTheGradientOverTheDistance()
        {
            // Worked: 0.1 mm + 0.05 × 200 / 100 = 0.2 mm.
            Assert.Equal(Mm(0.2), AlignmentPostProcessor.CalcFootOffset(Mm(0.1), 0.05, Mm(200)), 12);
        }

        [Fact]
        public void CalcTotalDropTakesThePlaneOfTheAngle()
        {
            // Pv 0.1 mm, Ph 0.2 mm, Av 0.03, Ah 0.04 per 100, 500 mm from the coupling
            Assert.Equal(Mm(0.25), AlignmentPostProcessor.CalcTotalDrop(0, Mm(0.1), Mm(0.2), 0.03, 0.04, Mm(500)), 12);
            // At π/2 the horizontal ones are taken: 0.2 + 0.04 × 500 / 100 = 0.4 mm.
            Assert.Equal(Mm(0.4), AlignmentPostProcessor.CalcTotalDrop(Math.PI / 2, Mm(0.1), Mm(0.2), 0.03, 0.04, Mm(500)), 12);
        }

        private static AlignmentPostProcessor.HorizontalCorrections AlignedCorrections()
        {
            // An aligned machine: the centroids do not move as the shafts turn
            AlignmentPostProcessor.HorizontalCorrections clsCorr = new AlignmentPostProcessor.HorizontalCorrections();
            // Zero targets, so any misalignment measured later is all to be corrected.
            clsCorr.SetTargets(0, 0, 0, 0);
            // Three distinct angles, the fewest the fit accepts.
            clsCorr.Initialise(new List<Measurement> { Meas(0, 1, 2), Meas(90, 1, 2), Meas(180, 1, 2) }, Mm(500), Mm(250), Mm(100), Mm(400));
            return clsCorr;
        }

        [Fact]
        public void HorizontalCorrectionsGiveTheShimsForTheMovedFeet()
        {
            AlignmentPostProcessor.HorizontalCorrections clsCorr = AlignedCorrections();
            Assert.Equal(0, clsCorr.FrontFeet, 12);
            Assert.Equal(0, clsCorr.BackFeet, 12);

            // The moveable centroid rises 0.1 mm with the heads upright
            clsCorr.Update(Meas(0, 1, 2.1));

            Assert.Equal(AlignmentPostProcessor.HorizontalCorrections.CorrectionPlane.eVERTICAL, clsCorr.CurrentCorrectionPlane);
            // These agree with the fit above: 0.1 / 500 × 100 = 0.02 and 0.1 - 0.02 × 250 / 100 =
            // 0.05 mm. The back feet need 0.08 mm more than the front, which is 0.02 per 100 over
            // 400 mm.
            Assert.Equal(0.02, clsCorr.AngularMisalignment, 9);
            Assert.Equal(Mm(0.05), clsCorr.ParallelMisalignment, 9);
            Assert.Equal(Mm(0.12), clsCorr.FrontFeet, 9);
            Assert.Equal(Mm(0.2), clsCorr.BackFeet, 9);

            // Turned to the side, the same rise is lateral
            clsCorr.Update(Meas(90, 1, 2.1));

            Assert.Equal(AlignmentPostProcessor.HorizontalCorrections.CorrectionPlane.eLATERAL, clsCorr.CurrentCorrectionPlane);
            Assert.Equal(0.02, clsCorr.Misalignment.AngularHorizontal, 9);
            Assert.Equal(Mm(0.12), clsCorr.FrontFeet, 9);
        }

        [Fact]
        public void HorizontalCorrectionsGiveNoCorrectionAtAnAngleTheyCannotCorrect()
        {
            AlignmentPostProcessor.HorizontalCorrections clsCorr = AlignedCorrections();

            // Lateral plane with the heads' average angle at 0: its sine is zero
            clsCorr.Update(new Measurement(Deg(-90), Deg(90), Mm(1), Mm(2)));

            Assert.Equal(AlignmentPostProcessor.HorizontalCorrections.CorrectionPlane.eLATERAL, clsCorr.CurrentCorrectionPlane);
            // No possible correction shows as zero at both feet, not as an error.
            Assert.Equal(0, clsCorr.FrontFeet, 12);
            Assert.Equal(0, clsCorr.BackFeet, 12);
        }
    }
}
