/*
 * Checks the framework helpers the data acquisition relies on. These are unit conversion and how
 * data objects show themselves, and the laser brightness table's interpolation and the entries it
 * accepts. They also include writing and reading back the ZigBit configuration, inclusive ranges,
 * normalising, averaging and comparing angles, and the quadratic fit and matrix inverse.
 */
using System;
using System.IO;
using System.Linq;
using CALNORA.RS.Calravel.Framework.Maths;
using CALNORA.RS.Calravel.Framework.Utilities;
using Xunit;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    public class UnitsAndTablesTests
    {
        private static readonly UnitsManager s_clsUnits = UnitsManager.Instance();

        [Fact]
        public void UnitsManagerConvertsAndGivesTheDisplayUnits()
        {
            // 25.4 mm is exactly one inch.
            Assert.Equal(1, s_clsUnits.Convert(25.4, UnitsManager.Unit.eMM, UnitsManager.Unit.In), 12);
            Assert.Equal(Math.PI / 2, s_clsUnits.ToBase(90, UnitsManager.Unit.eDEGREES), 12);
            Assert.Equal(180, s_clsUnits.FromBase(Math.PI, UnitsManager.Unit.eDEGREES), 12);
            Assert.Equal(UnitsManager.Unit.eMETERS, s_clsUnits.GetBaseUnit(UnitsManager.MeasType.eDISTANCE));
            // Distance's base unit is metres and its display unit here is mm, so 0.0123 m shows as
            // 12.3.
            Assert.Equal(12.3, s_clsUnits.ConvertBaseToDisplay(0.0123, UnitsManager.MeasType.eDISTANCE), 12);

            // As the data objects display themselves
            CentroidData clsCentroid = new CentroidData(HeadDesignation.eMOVEABLE);
            clsCentroid.Centroid = s_clsUnits.ToBase(1.23456, UnitsManager.Unit.eMM);
            // The indexer converts the base value to the unit asked for: 1.23456 mm is 1.23456 /
            // 25.4 in.
            Assert.Equal(1.23456 / 25.4, clsCentroid[UnitsManager.Unit.In], 12);
            // Shown to two decimals; the Replace lets a culture with a decimal comma pass too.
            Assert.Equal("1.23mm", clsCentroid.ToString().Replace(',', '.'));
            TemperatureData clsTemp = new TemperatureData(HeadDesignation.eMOVEABLE);
            clsTemp.Internal = 21.46;
            clsTemp.External = 19;
            // 21.46 is shown rounded to one decimal, while 19 is shown with no decimals.
            Assert.Equal("Internal:21.5°C External:19°C", clsTemp.ToString().Replace(',', '.'));
        }

        [Fact]
        public void LaserBrightnessTableInterpolatesBetweenItsDistances()
        {
            LaserBrightnessTable clsTable = new LaserBrightnessTable(HeadVariant.eHEAD_v2);
            clsTable.Add(120, 200);
            // Entries are added out of order; the lookups below depend on their distances, not on
            // the order of adding.
            clsTable.Add(40, 100);
            clsTable.Add(80, 140);

            // Entries are given in inches but lookups take base units, so each distance is
            // converted first.
            Func<double, int> fncAt = fInches => clsTable.GetLaserBrightness(s_clsUnits.ToBase(fInches, UnitsManager.Unit.In));
            // Worked: 60 in is halfway from 40 in (100) to 80 in (140), giving 120.
            Assert.Equal(120, fncAt(60));
            Assert.Equal(140, fncAt(80));
            // Below the shortest distance, that entry's brightness is kept.
            Assert.Equal(100, fncAt(10));
            // Beyond the longest distance the result is the maximum brightness, not the last
            // entry's 200.
            Assert.Equal(AlignmentHead.MaxLaserBrightness, fncAt(200));
        }

        [Fact]
        public void LaserBrightnessTableTakesOnlyValidEntriesAndReplacesADistanceGivenTwice()
        {
            LaserBrightnessTable clsTable = new LaserBrightnessTable();
            clsTable.Add(0, 100);
            clsTable.Add(50, AlignmentHead.MaxLaserBrightness + 1);
            // A zero distance and a brightness above the maximum are both refused, so nothing was
            // added.
            Assert.True(clsTable.IsEmpty);
            // An empty table gives the maximum brightness.
            Assert.Equal(AlignmentHead.MaxLaserBrightness, clsTable.GetLaserBrightness(1));

            clsTable.Add(50, 100);
            clsTable.Add(50, 60);
            // The second brightness for 50 in replaces the first instead of adding another entry.
            Assert.Equal(60, clsTable.GetLaserBrightness(s_clsUnits.ToBase(50, UnitsManager.Unit.In)));
        }

        [Fact]
        public void ZigBitConfigIsWrittenAndReadBack()
        {
            string strFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + "ZigBitConfig.xml");
            using (ZigBitConfig clsConfig = new ZigBitConfig())
            {
                ZigBitConfig.PANRow rowPAN = clsConfig.PAN.NewPANRow();
                // The row is added to its table before its fields are set.
                clsConfig.PAN.AddPANRow(rowPAN);
                rowPAN.PairingId = 0x1234;
                rowPAN.PortName = "/dev/pts/7";
                rowPAN.OperatingId = 0x0102030405060708;
                clsConfig.Handheld.AddHandheldRow(clsConfig.Handheld.NewHandheldRow());
                clsConfig.Handheld.First().ShortAddress = 0;
                clsConfig.Heads.AddHeadsRow(0x11, "eHEAD_A");
                // Head row 0x33 is added and removed again before AcceptChanges, so it is not in
                // the written file.
                clsConfig.Heads.RemoveHeadsRow(clsConfig.Heads.AddHeadsRow(0x33, "eHEAD_B"));
                clsConfig.Heads.AddHeadsRow(0x22, "eHEAD_B");
                clsConfig.AcceptChanges();
                clsConfig.WriteXml(strFile);
            }

            using (ZigBitConfig clsConfig = new ZigBitConfig())
            {
                clsConfig.ReadXml(strFile);
                ZigBitConfig.PANRow rowPAN = clsConfig.PAN.First();
                Assert.Equal(0x1234, rowPAN.PairingId);
                Assert.Equal("/dev/pts/7", rowPAN.PortName);
                Assert.Equal(0x0102030405060708, rowPAN.OperatingId);
                // Fields never set read back as null.
                Assert.True(rowPAN.IsChannelMaskNull());
                Assert.True(clsConfig.Handheld.First().IsExtendedAddressNull());
                // Short addresses 0x11 and 0x22 read back as 17 and 34, in the order they were
                // added.
                Assert.Equal(new[] { "eHEAD_A:17", "eHEAD_B:34" }, clsConfig.Heads.Select(rowHead => rowHead.Type + ":" + rowHead.ShortAddress));
            }
        }

        [Fact]
        public void RangesIncludeTheirLimits()
        {
            Range<int> stcRange = new Range<int>(10, 20);
            Assert.Equal(RangeValidation.eUNDER, stcRange.InRange(9));
            Assert.Equal(RangeValidation.eVALID, stcRange.InRange(10));
            // Both limits count as valid; only values outside them are under or over.
            Assert.Equal(RangeValidation.eVALID, stcRange.InRange(20));
            Assert.Equal(RangeValidation.eOVER, stcRange.InRange(21));
        }

        [Fact]
        public void AnglesNormaliseAverageAndCompareAcrossTheWrapAround()
        {
            Assert.Equal(270, AngleUtil.Normalise360(-90), 12);
            Assert.Equal(0, AngleUtil.Normalise360(720), 12);
            // -180 maps to 180, so the range runs from above -180 up to 180.
            Assert.Equal(180, AngleUtil.Normalise180(-180), 12);
            Assert.Equal(-170, AngleUtil.Normalise180(190), 12);
            Assert.Equal(Math.PI, AngleUtil.Normalise(-Math.PI, Math.PI), 12);
            Assert.Equal(0, AngleUtil.AverageAngleR(-0.1, 0.1), 12);
            // Across the wrap the average is ±π, so only its size is checked.
            Assert.Equal(Math.PI, Math.Abs(AngleUtil.AverageAngleR(Math.PI - 0.1, -Math.PI + 0.1)), 12);
            // 359° and 1° are 2° apart across the wrap, within the tolerance of 2; 350° and 10°
            // are 20° apart.
            Assert.True(AngleUtil.IsAngleEqual(359, 1, 2, 180));
            Assert.False(AngleUtil.IsAngleEqual(350, 10, 2, 180));
        }

        [Fact]
        public void QuadraticFitAndMatrixInverse()
        {
            double fA, fB, fC;
            double[] afX = { -2, 0, 1, 3 };
            // Four exact points of 0.5x² - 2x + 7 give back its coefficients.
            AngleUtil.SolveQuadratic(afX, afX.Select(fX => 0.5 * fX * fX - 2 * fX + 7).ToArray(), out fA, out fB, out fC);
            Assert.Equal(0.5, fA, 9);
            Assert.Equal(-2, fB, 9);
            Assert.Equal(7, fC, 9);

            MatrixF clsM = new MatrixF(2, 2);
            // The determinant is 0 × 1 - 2 × 4 = -8, so an inverse exists even with a zero in the
            // top left.
            clsM[0, 0] = 0; clsM[0, 1] = 2; clsM[1, 0] = 4; clsM[1, 1] = 1;
            MatrixF clsProduct = clsM * clsM.Inverse();
            Assert.Equal(1, clsProduct[0, 0], 12);
            Assert.Equal(0, clsProduct[0, 1], 12);
            Assert.Equal(1, clsProduct[1, 1], 12);
            // The determinant is 2 × 2 - 1 × 4 = 0, so the inverse throws.
            clsM[0, 0] = 2; clsM[0, 1] = 1; clsM[1, 0] = 4; clsM[1, 1] = 2;
            Assert.Throws<InvalidOperationException>(() => clsM.Inverse());
        }
    }
}
