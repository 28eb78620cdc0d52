// Stand-in for the ZigBit radio module that the handheld's 001 Comms Device drives over a serial
// port. It opens a pty pair (openpty from libc); Device.PortName is set to PortName, the slave side.
// It answers the AT commands Device sends from its own settings, runs a network as coordinator on
// +WJOIN, sends DATA and EVENT lines for the child nodes added to it, and takes a firmware update
// through the boot loader (HANDSHAKE_REQ/CONF, one S-record at a time, ACK or NACK on its checksum).
//
// Hook for child nodes (e.g. measuring heads):
//   subclass ChildNode: MacAddress (64-bit) and PanId are set by the subclass, ShortAddress is
//   given on joining (the low 16 bits of MacAddress: the nodes use static addressing), Lqi and
//   Rssi are what +WLQI/+WRSSI report, and Receive(text) gets each text the handheld sends to it
//   (ATD to its short address, or ATDU), on the module's reader thread.
//   module.AddChild(node)   joins it if the network is up on its PanId: EVENT:CHILD_JOINED <16 hex>
//   module.RemoveChild(node) drops it; if it was joined: EVENT:CHILD_LOST <16 hex>
//   module.SendFromChild(node, text) sends DATA <addr>,0,<len>:<text> if it is joined
//   module.LoseNetwork()    drops the network and its children: EVENT:LOST
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace Stubs.ZigBit
{
    public abstract class ChildNode
    {
        public abstract long MacAddress { get; }
        public abstract long PanId { get; }
        public int ShortAddress { get; internal set; }
        public bool Joined { get; internal set; }
        public virtual int Lqi { get { return 255; } }
        public virtual int Rssi { get { return -40; } }
        public abstract void Receive(ZigBitModule module, string strText);
    }

    public class ZigBitModule : IDisposable
    {
        private static readonly byte[] k_abyHandshakeReq = { 178, 165, 101, 75 };
        private static readonly byte[] k_abyHandshakeConf = { 105, 211, 210, 38 };
        private static readonly byte[] k_abyAck = { 77, 90, 154, 180 };
        private static readonly byte[] k_abyNack = { 45, 89, 90, 178 };

        // Value formats the module accepts for a setting; others take any value.
        private static readonly Dictionary<string, string> k_dictFormats = new Dictionary<string, string>
        {
            { "+WSRC", "^[0-9A-F]{4}$" }, { "+WPANID", "^[0-9A-F]{16}$" }, { "+WCHMASK", "^[0-9A-F]{8}$" },
            { "+WROLE", "^[0-2]$" }, { "+GSN", "^[0-9A-F]{16}$" }, { "+IFC", "^[0-2],[0-2]$" },
        };

        // Settings as the module holds them, in the form +NAME? reports them.
        private readonly Dictionary<string, string> m_dictSettings = new Dictionary<string, string>();
        private readonly List<ChildNode> m_lstChildren = new List<ChildNode>();
        private readonly object m_clsWriteLock = new object();
        private readonly StringBuilder m_strLine = new StringBuilder();
        private readonly List<byte> m_abyPayload = new List<byte>();
        private readonly List<byte> m_abyRecord = new List<byte>();
        private string m_strDataCmd;
        private int m_nPayloadLen = -1;
        private uint m_nLastFour;
        private bool m_bBootLoader;
        private int m_nMasterFd = -1, m_nSlaveFd = -1;
        private volatile bool m_bRunning;
        private Thread m_thrReader;

        public ZigBitModule()
        {
            Reset(0);
        }

        public string PortName { get; private set; }
        public string Version { get; set; } = "ZigBit BitCloud v1.0; SerialNet v1.0";
        public bool NetworkUp { get; private set; }
        public int Channel { get; private set; }
        public int FirmwareRecords { get; private set; }
        public long ExtendedAddress { get { return Hex("+GSN"); } }
        public long PanId { get { return Hex("+WPANID"); } }
        public int ShortAddress { get { return (int)Hex("+WSRC"); } }
        public int Role { get { return (int)Hex("+WROLE"); } }

        public static void Main(string[] astrArgs)
        {
            using (ZigBitModule clsModule = new ZigBitModule())
            {
                clsModule.Start();
                Console.WriteLine("ZigBit module stand-in on {0}; Enter stops it", clsModule.PortName);
                if (Console.ReadLine() == null) Thread.Sleep(Timeout.Infinite);
            }
        }

        public void Start()
        {
            byte[] abyName = new byte[128];
            if (openpty(out m_nMasterFd, out m_nSlaveFd, abyName, IntPtr.Zero, IntPtr.Zero) != 0)
                throw new InvalidOperationException("openpty failed: errno " + Marshal.GetLastWin32Error());
            PortName = Encoding.ASCII.GetString(abyName, 0, Array.IndexOf(abyName, (byte)0));
            // Raw from the start, so nothing written before Device opens the port is echoed back.
            byte[] abyTermios = new byte[256];
            tcgetattr(m_nSlaveFd, abyTermios);
            cfmakeraw(abyTermios);
            tcsetattr(m_nSlaveFd, 0, abyTermios);
            m_bRunning = true;
            m_thrReader = new Thread(ReadLoop) { IsBackground = true, Name = "ZigBitModule" };
            m_thrReader.Start();
        }

        public void Dispose()
        {
            if (!m_bRunning) return;
            m_bRunning = false;
            m_thrReader.Join();
            close(m_nSlaveFd);
            close(m_nMasterFd);
        }

        public void AddChild(ChildNode clsNode)
        {
            lock (m_lstChildren) { m_lstChildren.Add(clsNode); }
            if (NetworkUp) Join(clsNode);
        }

        public void RemoveChild(ChildNode clsNode)
        {
            lock (m_lstChildren) { m_lstChildren.Remove(clsNode); }
            if (clsNode.Joined)
            {
                clsNode.Joined = false;
                WriteLine("EVENT:CHILD_LOST " + clsNode.MacAddress.ToString("X16"));
            }
        }

        public void SendFromChild(ChildNode clsNode, string strText)
        {
            if (clsNode.Joined)
                WriteLine(string.Format(CultureInfo.InvariantCulture, "DATA {0:X4},0,{1}:{2}", clsNode.ShortAddress, strText.Length, strText));
        }

        public void LoseNetwork()
        {
            LeaveNetwork();
            WriteLine("EVENT:LOST");
        }

        private ChildNode[] JoinedChildren()
        {
            lock (m_lstChildren) { return m_lstChildren.Where(clsNode => clsNode.Joined).ToArray(); }
        }

        private void Join(ChildNode clsNode)
        {
            if (clsNode.Joined || clsNode.PanId != PanId) return;
            clsNode.ShortAddress = (int)(clsNode.MacAddress & 0xFFFF);
            clsNode.Joined = true;
            WriteLine("EVENT:CHILD_JOINED " + clsNode.MacAddress.ToString("X16"));
        }

        private void LeaveNetwork()
        {
            NetworkUp = false;
            foreach (ChildNode clsNode in JoinedChildren()) clsNode.Joined = false;
        }

        // Power-on state; a firmware update leaves the module as new, without its address.
        private void Reset(long nExtendedAddress)
        {
            LeaveNetwork();
            m_dictSettings.Clear();
            m_dictSettings["+GSN"] = nExtendedAddress.ToString("X16");
            m_dictSettings["+WSRC"] = "0000";
            m_dictSettings["+WPANID"] = "0000000000000000";
            m_dictSettings["+WCHMASK"] = "07FFF800";
            m_dictSettings["+WROLE"] = "0";
        }

        private long Hex(string strName)
        {
            return long.Parse(m_dictSettings[strName], NumberStyles.HexNumber, CultureInfo.InvariantCulture);
        }

        private void ReadLoop()
        {
            byte[] abyBuf = new byte[256];
            int[] anPollFd = { m_nMasterFd, 1 };
            while (m_bRunning)
            {
                anPollFd[1] = 1;
                if (poll(anPollFd, 1, 100) <= 0) continue;
                int nRead = read(m_nMasterFd, abyBuf, (IntPtr)abyBuf.Length).ToInt32();
                for (int i = 0; i < nRead; i++) OnByte(abyBuf[i]);
            }
        }

        private void OnByte(byte byIn)
        {
            m_nLastFour = (m_nLastFour << 8) | byIn;
            if (m_nLastFour == 0xB2A5654B)
            {
                // HANDSHAKE_REQ: the boot loader takes over until the last record
                m_bBootLoader = true;
                m_strLine.Clear();
                m_abyRecord.Clear();
                Write(k_abyHandshakeConf);
            }
            else if (m_bBootLoader)
            {
                OnBootByte(byIn);
            }
            else if (m_nPayloadLen >= 0)
            {
                m_abyPayload.Add(byIn);
                if (m_abyPayload.Count == m_nPayloadLen) OnDataPayload();
            }
            else if (byIn == '\r')
            {
                string strLine = m_strLine.ToString().Trim();
                m_strLine.Clear();
                if (strLine.Length > 0) OnLine(strLine);
            }
            else if (byIn != '\n')
            {
                m_strLine.Append((char)byIn);
            }
        }

        // Records come as 'S', the type digit, then the bytes of the hex pairs: count, address,
        // data, checksum (the ones' complement of the sum of count, address and data).
        private void OnBootByte(byte byIn)
        {
            if (m_abyRecord.Count == 0 && byIn != 'S')
            {
                // An AT command: the boot loader gives up and the firmware runs again
                if (byIn == 'A' || byIn == 'a')
                {
                    m_bBootLoader = false;
                    OnByte(byIn);
                }
                return;
            }
            m_abyRecord.Add(byIn);
            if (m_abyRecord.Count < 3 || m_abyRecord.Count < 3 + m_abyRecord[2]) return;

            int nSum = m_abyRecord.Skip(2).Take(m_abyRecord.Count - 3).Sum(by => by);
            bool bValid = (byte)~nSum == m_abyRecord[m_abyRecord.Count - 1];
            bool bLast = m_abyRecord[1] >= '7' && m_abyRecord[1] <= '9';
            m_abyRecord.Clear();
            if (!bValid)
            {
                Write(k_abyNack);
                return;
            }
            FirmwareRecords++;
            Write(k_abyAck);
            if (bLast)
            {
                m_bBootLoader = false;
                Reset(0);
            }
        }

        private void OnLine(string strLine)
        {
            if (!strLine.StartsWith("AT", StringComparison.OrdinalIgnoreCase))
            {
                WriteLine("ERROR");
                return;
            }
            string strCmd = strLine.Substring(2);
            Match clsData = Regex.Match(strCmd, @"^(D ([0-9A-F]{4}),[01],|DU )([0-9]+)$");
            if (clsData.Success)
            {
                // The text follows the CR: read exactly the announced length
                m_strDataCmd = clsData.Groups[2].Value;
                m_nPayloadLen = int.Parse(clsData.Groups[3].Value, CultureInfo.InvariantCulture);
                m_abyPayload.Clear();
                if (m_nPayloadLen == 0) OnDataPayload();
                return;
            }
            string strReply = Answer(strCmd);
            if (strReply == null)
            {
                WriteLine("ERROR");
                return;
            }
            if (strReply.Length > 0) WriteLine(strReply);
            WriteLine("OK");
            if (strCmd.Equals("+WJOIN", StringComparison.OrdinalIgnoreCase))
            {
                ChildNode[] aclsChildren;
                lock (m_lstChildren) { aclsChildren = m_lstChildren.ToArray(); }
                foreach (ChildNode clsNode in aclsChildren) Join(clsNode);
            }
        }

        // The reply line before OK ("" for none), or null for ERROR.
        private string Answer(string strCmd)
        {
            Match clsMatch;
            if (strCmd.Length == 0) return "";
            if (strCmd.Equals("Z", StringComparison.OrdinalIgnoreCase))
            {
                LeaveNetwork();
                return "";
            }
            if (strCmd.Equals("+WLEAVE", StringComparison.OrdinalIgnoreCase))
            {
                if (!NetworkUp) return null;
                LeaveNetwork();
                return "";
            }
            if (strCmd.Equals("+WJOIN", StringComparison.OrdinalIgnoreCase))
            {
                // Only a coordinator starts a network: on the lowest channel of the mask, 11 to 26
                int nMask = (int)Hex("+WCHMASK");
                Channel = Enumerable.Range(11, 16).FirstOrDefault(n => (nMask & (1 << n)) != 0);
                if (Role != 0 || Channel == 0) return null;
                NetworkUp = true;
                return "";
            }
            if ((clsMatch = Regex.Match(strCmd, @"^(\+\w+)\?$")).Success)
            {
                string strName = clsMatch.Groups[1].Value.ToUpperInvariant();
                string strValue;
                switch (strName)
                {
                    case "+GMR": strValue = Version; break;
                    case "+WCHAN": strValue = NetworkUp ? Channel.ToString("X2") : null; break;
                    case "+WPARENT": strValue = null; break;     // a coordinator has no parent
                    case "+WCHILDREN":
                        strValue = string.Join(",", JoinedChildren().Select(clsNode => clsNode.ShortAddress.ToString("X4")));
                        break;
                    default: m_dictSettings.TryGetValue(strName, out strValue); break;
                }
                return strValue == null ? null : strName + ":" + strValue;
            }
            if ((clsMatch = Regex.Match(strCmd, @"^(\+WLQI|\+WRSSI) ([0-9A-F]{4})$", RegexOptions.IgnoreCase)).Success)
            {
                int nAddr = int.Parse(clsMatch.Groups[2].Value, NumberStyles.HexNumber);
                ChildNode clsNode = JoinedChildren().FirstOrDefault(clsChild => clsChild.ShortAddress == nAddr);
                if (clsNode == null) return null;
                bool bLqi = clsMatch.Groups[1].Value.ToUpperInvariant() == "+WLQI";
                return clsMatch.Groups[1].Value.ToUpperInvariant() + ":" + (bLqi ? clsNode.Lqi : clsNode.Rssi);
            }
            // Settings: +NAME=value, or a letter and a number (V1, E0, X0), or S<n>=value
            if ((clsMatch = Regex.Match(strCmd, @"^(\+\w+|S\d+)=(.+)$|^([A-Z])(\d)$", RegexOptions.IgnoreCase)).Success)
            {
                string strName = (clsMatch.Groups[1].Value + clsMatch.Groups[3].Value).ToUpperInvariant();
                string strValue = clsMatch.Groups[2].Value + clsMatch.Groups[4].Value;
                string strFormat;
                if (k_dictFormats.TryGetValue(strName, out strFormat) && !Regex.IsMatch(strValue, strFormat)) return null;
                m_dictSettings[strName] = strValue;
                return "";
            }
            return null;
        }

        private void OnDataPayload()
        {
            string strText = Encoding.ASCII.GetString(m_abyPayload.ToArray());
            m_nPayloadLen = -1;
            ChildNode[] aclsTargets = JoinedChildren()
                .Where(clsNode => m_strDataCmd.Length == 0 || clsNode.ShortAddress == int.Parse(m_strDataCmd, NumberStyles.HexNumber))
                .ToArray();
            if (!NetworkUp || (m_strDataCmd.Length > 0 && aclsTargets.Length == 0))
            {
                WriteLine("ERROR");
                return;
            }
            WriteLine("OK");
            foreach (ChildNode clsNode in aclsTargets) clsNode.Receive(this, strText);
        }

        private void WriteLine(string strLine)
        {
            Write(Encoding.ASCII.GetBytes(strLine + "\r\n"));
        }

        private void Write(byte[] abyData)
        {
            lock (m_clsWriteLock)
            {
                GCHandle hBuf = GCHandle.Alloc(abyData, GCHandleType.Pinned);
                try { write(m_nMasterFd, hBuf.AddrOfPinnedObject(), (IntPtr)abyData.Length); }
                finally { hBuf.Free(); }
            }
        }

        [DllImport("libc", SetLastError = true)]
        private static extern int openpty(out int nMaster, out int nSlave, byte[] abyName, IntPtr pTermios, IntPtr pWinSize);
        [DllImport("libc")] private static extern int close(int nFd);
        [DllImport("libc")] private static extern IntPtr read(int nFd, byte[] abyBuf, IntPtr nCount);
        [DllImport("libc")] private static extern IntPtr write(int nFd, IntPtr pBuf, IntPtr nCount);
        [DllImport("libc")] private static extern int poll(int[] anPollFds, int nFds, int nTimeout_ms);
        [DllImport("libc")] private static extern int tcgetattr(int nFd, byte[] abyTermios);
        [DllImport("libc")] private static extern int tcsetattr(int nFd, int nWhen, byte[] abyTermios);
        [DllImport("libc")] private static extern void cfmakeraw(byte[] abyTermios);
    }
}
