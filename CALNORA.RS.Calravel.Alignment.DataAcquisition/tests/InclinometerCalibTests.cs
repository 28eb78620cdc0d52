/*
 * Checks the inclinometer calibration of a head pair end to end. CalibrateAndSave feeds made-up
 * ADC readings at four positions for both chips of both heads, adds 72 angle pairs, calculates the
 * circles and writes the file. The first test adds temperature-offset rows to that file and
 * reloads it, then checks validity, the calibrated angle and the temperature adjustment. The
 * second checks that validity depends on head, address and date, and that a failed load leaves
 * head A no longer valid. The third checks that an incomplete calibration is neither calculated
 * nor saved, and each test uses its own fresh temporary folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace CALNORA.RS.Calravel.Alignment.DataAcquisition.Tests
{
    public class InclinometerCalibTests
    {
        /// <summary>
        /// The two head addresses; they appear in the saved file's name and are checked by
        /// IsCalibrationValid.
        /// </summary>
        private const int k_nAddrA = 0x1234;
        private const int k_nAddrB = 0x5678;
        private static readonly DateTime s_stcCalibDate = new DateTime(2024, 3, 5);

        /// <summary>
        /// ADC readings of a chip whose X,Y trace a circle of radius 8000 about (1000, -500);
        /// upright (0°) is at the top of the circle, turning right moves towards -X
        /// </summary>
        private static InclinometerADCReadings Reading(double fDeg)
        {
            // Worked positions: 0° gives (1000, 7500), 90° gives (-7000, -500), 180° gives (1000,
            // -8500) and -90° gives (9000, -500); the third value is always 100.
            double fR = fDeg * Math.PI / 180;
            return new InclinometerADCReadings(1000 - 8000 * Math.Sin(fR), -500 + 8000 * Math.Cos(fR), 100);
        }

        private static string NewDir()
        {
            // A GUID-named folder under the temp path, so files written by one test are never
            // found by another.
            return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        }

        /// <summary>
        /// Calibrates both heads' chips at the four positions with 72 angle pairs, then saves the file
        /// </summary>
        private static HeadPairInclinometerCalib CalibrateAndSave(string strDir)
        {
            HeadPairInclinometerCalib clsCalib = InclinometerCalibMgr.Instance().GetCalibData();
            // Cleared first so no heads, positions or angle pairs already held by this object are
            // counted.
            clsCalib.Clear();
            clsCalib.SetHeadInfo(HeadType.eHEAD_A, k_nAddrA, s_stcCalibDate);
            clsCalib.SetHeadInfo(HeadType.eHEAD_B, k_nAddrB, s_stcCalibDate);
            var mapPositions = new Dictionary<InclinometerCalib.Position, double>
            {
                { InclinometerCalib.Position.eUP, 0 }, { InclinometerCalib.Position.eRIGHT, 90 },
                { InclinometerCalib.Position.eDOWN, 180 }, { InclinometerCalib.Position.eLEFT, -90 },
            };
            foreach (HeadType eHead in new[] { HeadType.eHEAD_A, HeadType.eHEAD_B })
            {
                foreach (ChipOrientation eChip in new[] { ChipOrientation.eINLINE, ChipOrientation.eOFFSET45 })
                {
                    foreach (var clsPos in mapPositions)
                    {
                        clsCalib.SetPosition(eHead, eChip, clsPos.Key, Reading(clsPos.Value));
                    }
                }
            }
            // Index 0 to 71 steps the values by 5° from 0 to 355, the first argument being the
            // negation of the other two.
            for (int nIndex = 0; nIndex < 72; nIndex++)
            {
                clsCalib.SetAnglePair(-5 * nIndex, 5 * nIndex, 5 * nIndex);
            }
            clsCalib.SetCalibrationTemp(20);
            // Circles are calculated before saving, and both must succeed; the third test shows
            // neither does with positions missing.
            Assert.True(clsCalib.CalculateCircles());
            Assert.True(clsCalib.SaveToFile(strDir));
            return clsCalib;
        }

        [Fact]
        public void CalibrationIsSavedLoadedAndGivesTheAngleAdjustedForTemperature()
        {
            string strDir = NewDir();
            HeadPairInclinometerCalib clsCalib = CalibrateAndSave(strDir);
            // The expected name carries the two addresses as hex digits, head A's first.
            string strFile = Path.Combine(strDir, "InclinometerCalib1234-5678.xml");
            Assert.True(File.Exists(strFile));

            // Head A's offsets measured at 10°C and 30°C go into the file
            XDocument clsDoc = XDocument.Load(strFile);
            // From 10°C to 30°C the offsets change by 200 in X and -100 in Y, so 10 and -5 per
            // degree.
            foreach (var astrOffsets in new[] { new[] { "10", "0", "0" }, new[] { "30", "200", "-100" } })
            {
                clsDoc.Root.Add(new XElement("TempOffsets", new XElement("HeadType", "eHEAD_A"), new XElement("Temp", astrOffsets[0]),
                    new XElement("XOffset", astrOffsets[1]), new XElement("YOffset", astrOffsets[2])));
            }
            clsDoc.Save(strFile);

            clsCalib.Clear();
            // Cleared before loading so every value checked below comes from the file.
            Assert.True(clsCalib.InitFromFile(strDir, k_nAddrA, k_nAddrB));

            Assert.True(clsCalib.IsCalibrationValid(HeadType.eHEAD_A, k_nAddrA, s_stcCalibDate));
            Assert.True(clsCalib.IsCalibrationValid(HeadType.eHEAD_B, k_nAddrB, s_stcCalibDate));
            var mapReadings = new Dictionary<ChipOrientation, InclinometerADCReadings> { { ChipOrientation.eINLINE, Reading(30) } };
            // Only the inline chip's reading is given, and it is enough to get back the 30° it was
            // made at, to six places.
            Assert.Equal(30, clsCalib.GetCalibratedAngle(HeadType.eHEAD_A, mapReadings), 6);

            // At 25°C, 5° above calibration: X moves 10 a degree, Y -5 a degree, the other way
            InclinometerADCReadings stcAdjusted = clsCalib.AdjustForTemp(HeadType.eHEAD_A, ChipOrientation.eINLINE, Reading(30), 25);
            // Worked: 25 - 20 = 5 degrees, so the X drift is 5 × 10 = 50 and the Y drift 5 × -5 =
            // -25, and the adjustment takes both off.
            Assert.Equal(Reading(30).X - 50, stcAdjusted.X, 9);
            Assert.Equal(Reading(30).Y + 25, stcAdjusted.Y, 9);
            // Head B has no offsets: its readings stay
            Assert.Equal(Reading(30).X, clsCalib.AdjustForTemp(HeadType.eHEAD_B, ChipOrientation.eINLINE, Reading(30), 25).X, 9);

            // A single offset row for head B gives no change per degree: its readings stay too
            clsDoc.Root.Add(new XElement("TempOffsets", new XElement("HeadType", "eHEAD_B"), new XElement("Temp", "10"),
                new XElement("XOffset", "200"), new XElement("YOffset", "-100")));
            // The row goes into the document already holding head A's two rows, so those stay in
            // the file.
            clsDoc.Save(strFile);
            clsCalib.Clear();
            Assert.True(clsCalib.InitFromFile(strDir, k_nAddrA, k_nAddrB));
            stcAdjusted = clsCalib.AdjustForTemp(HeadType.eHEAD_B, ChipOrientation.eINLINE, Reading(30), 25);
            Assert.Equal(Reading(30).X, stcAdjusted.X, 9);
            Assert.Equal(Reading(30).Y, stcAdjusted.Y, 9);
        }

        [Fact]
        public void CalibrationIsValidOnlyForItsHeadAddressAndDate()
        {
            string strDir = NewDir();
            HeadPairInclinometerCalib clsCalib = CalibrateAndSave(strDir);
            Assert.True(clsCalib.InitFromFile(strDir, k_nAddrA, k_nAddrB));

            // Head A's own date with head B's address, then head A's address a day later: both
            // must fail.
            Assert.False(clsCalib.IsCalibrationValid(HeadType.eHEAD_A, k_nAddrB, s_stcCalibDate));
            Assert.False(clsCalib.IsCalibrationValid(HeadType.eHEAD_A, k_nAddrA, s_stcCalibDate.AddDays(1)));
            // Another pair of heads has no file
            Assert.False(clsCalib.InitFromFile(strDir, k_nAddrA, 0x9999));
            // After the failed load, even head A's earlier match is no longer valid.
            Assert.False(clsCalib.IsCalibrationValid(HeadType.eHEAD_A, k_nAddrA, s_stcCalibDate));
        }

        [Fact]
        public void CalibrationWithAPositionMissingIsNotSaved()
        {
            // A new object rather than the manager's, with only head A's inline chip given its
            // upright position.
            HeadPairInclinometerCalib clsCalib = new HeadPairInclinometerCalib();
            clsCalib.SetHeadInfo(HeadType.eHEAD_A, k_nAddrA, s_stcCalibDate);
            clsCalib.SetHeadInfo(HeadType.eHEAD_B, k_nAddrB, s_stcCalibDate);
            clsCalib.SetPosition(HeadType.eHEAD_A, ChipOrientation.eINLINE, InclinometerCalib.Position.eUP, Reading(0));

            Assert.False(clsCalib.CalculateCircles());
            string strDir = NewDir();
            Assert.False(clsCalib.SaveToFile(strDir));
            // A failed save writes nothing, not even a partial file.
            Assert.Empty(Directory.GetFiles(strDir));
        }
    }
}
