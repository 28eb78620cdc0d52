// Stand-in for a measuring head (A or B) of the alignment kit: a device that joins the ZigBit
// module's network as a child node and answers the handheld's text frames (002 PhysicalHead).
// A frame is the command (3 characters), its data, the packet sequence character, the frame
// sequence (2 hex digits, counting down to 00) and a checksum character; an answer is a status
// character ('0' good), its data, the same packet sequence, "00" and a checksum.
// Answers come from a small model of the head: its sensor's peak is the ambient light plus the
// opposite head's laser (brightness times Gain, up to Saturation), so that autoranging converges;
// the inclinometer angle, temperatures, battery voltage and centroid are set by a test or the
// example; W06 (pairing) moves the head to the given PAN, which it joins when the network next
// starts; firmware lines (W03, W07) are acknowledged and, after the write command (C02, C06),
// the head restarts, leaving and rejoining the network with the next version.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;

namespace Stubs.ZigBit
{
    public class MeasuringHead : ChildNode
    {
        private const double k_fRadius = 10000;   // inclinometer ADC counts at 1 g
        private readonly long m_nMacAddress;
        private long m_nPanId;
        private string m_strFrameData = string.Empty;
        private readonly List<string> m_lstFirmwareLines = new List<string>();

        public MeasuringHead(bool bHeadB, long nMacAddress, long nPanId)
        {
            IsHeadB = bHeadB;
            m_nMacAddress = nMacAddress;
            m_nPanId = nPanId;
        }

        public override long MacAddress { get { return m_nMacAddress; } }
        public override long PanId { get { return m_nPanId; } }

        /// <summary>The head whose laser this head's sensor sees.</summary>
        public MeasuringHead Opposite { get; set; }

        public bool IsHeadB { get; set; }
        public bool IsPaired { get; set; }
        public double AngleDegrees { get; set; }
        public double Centroid { get; set; }          // metres on the sensor
        public double InternalTemperature { get; set; } = 25;
        public double ExternalTemperature { get; set; } = 21;
        public double BatteryVoltage { get; set; } = 2.9;
        public int Ambient { get; set; } = 100;
        public int Gain { get; set; } = 20;
        public int Saturation { get; set; } = 4000;
        public int Threshold { get; private set; }
        public bool LaserOn { get; private set; }
        public bool DarkFieldSubtraction { get; private set; }
        public int LaserBrightness { get; private set; }
        public bool IsV2 { get; set; } = true;
        public int FirmwareVersion { get; set; } = 0x0210;
        public Version SerialNetVersion { get; set; } = new Version(1, 2, 3);
        public Version BitCloudVersion { get; set; } = new Version(1, 4, 2);
        public DateTime CalibrationDate { get; set; } = new DateTime(2023, 5, 1);

        public int Peak
        {
            get
            {
                MeasuringHead clsLaser = Opposite;
                int nLight = (clsLaser != null && clsLaser.LaserOn) ? Gain * clsLaser.LaserBrightness : 0;
                return Math.Min(Saturation, Ambient + nLight);
            }
        }

        /// <summary>Raw X, Y, Z of one inclinometer chip at an angle (0 up, 90 right, -90 left, 180 down).</summary>
        public static int[] Readings(bool bInline, double fAngleDegrees)
        {
            // the inline chip reads Atan2 - 90, the chip mounted at 45 degrees 405 - Atan2
            double fAtan2 = (bInline ? fAngleDegrees + 90 : 405 - fAngleDegrees) * Math.PI / 180;
            return new[] { (int)Math.Round(k_fRadius * Math.Cos(fAtan2)), (int)Math.Round(k_fRadius * Math.Sin(fAtan2)), 1000 };
        }

        public override void Receive(ZigBitModule clsModule, string strFrame)
        {
            if (strFrame.Length < 7 || Checksum(strFrame.Substring(0, strFrame.Length - 1)) != strFrame[strFrame.Length - 1])
            {
                return;
            }
            string strCmd = strFrame.Substring(0, 3);
            char chPS = strFrame[strFrame.Length - 4];
            m_strFrameData += strFrame.Substring(3, strFrame.Length - 7);
            if (strFrame.Substring(strFrame.Length - 3, 2) != "00")
            {
                Reply(clsModule, '0', string.Empty, chPS);   // more frames of this command to come
                return;
            }
            string strData = m_strFrameData;
            m_strFrameData = string.Empty;
            string strAnswer = Answer(clsModule, strCmd, strData);
            if (strAnswer != null)
            {
                Reply(clsModule, strAnswer == "?" ? '1' : '0', strAnswer == "?" ? string.Empty : strAnswer, chPS);
            }
        }

        // Data to answer with, null for the commands that have no answer, "?" for a bad command
        private string Answer(ZigBitModule clsModule, string strCmd, string strData)
        {
            switch (strCmd)
            {
                case "R04": return Hex8(Centroid);
                case "R05": return Temp(InternalTemperature) + Temp(ExternalTemperature);
                case "R06": return Inclinometer(strData);
                case "R07": return ((int)Math.Round(BatteryVoltage * 100)).ToString("X4");
                case "R08": return Peak.ToString("X4");
                case "R09": return FirmwareVersion.ToString("X4");
                case "R10": return Status();
                case "R13": return Threshold.ToString("X4");
                case "R14": return Hex8(Centroid) + Peak.ToString("X4") + Inclinometer("B") + Threshold.ToString("X4");
                case "C01": return string.Empty;            // dark field measured
                case "C03":
                    LaserOn = strData.StartsWith("1");
                    if (LaserOn && strData.Length >= 5) LaserBrightness = Convert.ToInt32(strData.Substring(1, 4), 16);
                    return null;
                case "W05": Threshold = Convert.ToInt32(strData, 16); return null;
                case "C04": DarkFieldSubtraction = strData == "1"; return null;
                case "W02": case "W04": case "C07": return null;
                case "W06":
                    m_nPanId = Convert.ToInt64(strData, 16);   // joins that PAN when the network next starts
                    IsPaired = true;
                    return null;
                case "W03": case "W07":
                    m_lstFirmwareLines.Add(strData);
                    return string.Empty;
                case "C02": case "C06":
                    if (Convert.ToInt32(strData, 16) != m_lstFirmwareLines.Count) return "?";
                    m_lstFirmwareLines.Clear();
                    bool bZigBit = strCmd == "C06";
                    new Thread(() => Restart(clsModule, bZigBit)) { IsBackground = true }.Start();
                    return string.Empty;
                default: return "?";
            }
        }

        private void Restart(ZigBitModule clsModule, bool bZigBit)
        {
            Thread.Sleep(200);
            clsModule.RemoveChild(this);
            if (bZigBit)
            {
                SerialNetVersion = new Version(SerialNetVersion.Major, SerialNetVersion.Minor, SerialNetVersion.Build + 1);
            }
            else
            {
                FirmwareVersion++;
            }
            Thread.Sleep(200);
            clsModule.AddChild(this);
        }

        private string Status()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}{1}{2:X16}{3}{4}{5:ddMMyy}{6}{7}{8}",
                IsPaired ? '1' : '0', IsHeadB ? '1' : '0', m_nPanId, LaserOn ? '1' : '0',
                DarkFieldSubtraction ? '1' : '0', CalibrationDate, Ver(SerialNetVersion), Ver(BitCloudVersion), IsV2 ? '1' : '0');
        }

        // "9" up, "A" down, "E" left, "D" right: the calibration positions; "B" the current angle
        private string Inclinometer(string strPosition)
        {
            double fAngle;
            switch (strPosition)
            {
                case "9": fAngle = 0; break;
                case "A": fAngle = 180; break;
                case "E": fAngle = -90; break;
                case "D": fAngle = 90; break;
                default: fAngle = AngleDegrees; break;
            }
            // head B answers with its inline chip first, head A with its 45 degree chip first
            string strText = string.Empty;
            foreach (bool bInline in new[] { IsHeadB, !IsHeadB })
            {
                foreach (int nValue in Readings(bInline, fAngle))
                {
                    strText += ((short)nValue).ToString("X4");
                }
            }
            return strText;
        }

        private void Reply(ZigBitModule clsModule, char chStatus, string strData, char chPS)
        {
            string strFrame = chStatus + strData + chPS + "00";
            clsModule.SendFromChild(this, strFrame + Checksum(strFrame));
        }

        private static string Hex8(double fCentroid)
        {
            return ((int)Math.Round(fCentroid / 7e-6 * 1000)).ToString("X8");
        }

        private static string Temp(double fCelsius)
        {
            return ((short)Math.Round(fCelsius * 256)).ToString("X4");
        }

        private static string Ver(Version clsVersion)
        {
            return string.Format("{0:X2}{1:X2}{2:X2}", clsVersion.Major, clsVersion.Minor, clsVersion.Build);
        }

        private static char Checksum(string strFrame)
        {
            uint nSum = 0;
            foreach (char chChar in strFrame)
            {
                nSum += chChar;
            }
            return (char)((nSum % ('~' - ' ' + 1)) + ' ');
        }
    }
}
