// Stand-in for the PC-side head simulator that SimulatedHead (002) talks to over TCP; the simulator
// itself is not in the first commit. Each message is a 4-byte big-endian length and UTF-8 text.
// "!Type: <head>" and "!Designation: <designation>" are noted, "?Battery:", "?Centroid:",
// "?Inclinometer:" (answered "x+y", the angle being Atan2(y, x)) and "?Temperature:" are answered
// from a small model of each head that a test or the example sets. DropConnections() closes the
// heads' connections (the simulator keeps listening), as a lost link does. Start it in-process with
// new HeadSimulator().Start(), or run HeadSimulator.exe [port].
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Stubs.HeadSimulator
{
    /// <summary>State of one simulated head; what the simulator answers from.</summary>
    public class SimulatedHeadState
    {
        public double BatteryVoltage = 2.9;
        public double Centroid;          // metres on the sensor
        public double AngleRadians;      // inclinometer angle
        public double Temperature = 21;  // degrees Celsius
        public string Designation = string.Empty;
    }

    public class HeadSimulator : IDisposable
    {
        private readonly TcpListener m_clsListener;
        private readonly Dictionary<string, SimulatedHeadState> m_mapHeads = new Dictionary<string, SimulatedHeadState>();
        private readonly List<TcpClient> m_lstClients = new List<TcpClient>();

        public HeadSimulator(int nPort = 0)
        {
            m_clsListener = new TcpListener(IPAddress.Loopback, nPort);
        }

        /// <summary>Head state by head type name ("eHEAD_A", "eHEAD_B").</summary>
        public SimulatedHeadState this[string strHead]
        {
            get
            {
                lock (m_mapHeads)
                {
                    SimulatedHeadState clsState;
                    if (!m_mapHeads.TryGetValue(strHead, out clsState))
                    {
                        m_mapHeads[strHead] = clsState = new SimulatedHeadState();
                    }
                    return clsState;
                }
            }
        }

        public string Address
        {
            get { return "127.0.0.1:" + ((IPEndPoint)m_clsListener.LocalEndpoint).Port; }
        }

        public HeadSimulator Start()
        {
            m_clsListener.Start();
            new Thread(AcceptLoop) { IsBackground = true, Name = "HeadSimulator" }.Start();
            return this;
        }

        /// <summary>Writes the address file that SimulatedHead reads ("ip:port" on its first line).</summary>
        public void WriteAddressFile(string strPath)
        {
            File.WriteAllText(strPath, Address + Environment.NewLine);
        }

        /// <summary>Closes every connection accepted so far, as a lost link does; new ones are still accepted.</summary>
        public void DropConnections()
        {
            lock (m_lstClients)
            {
                foreach (TcpClient clsClient in m_lstClients)
                {
                    Socket clsSocket = clsClient.Client;   // null once the head has closed it
                    try { if (clsSocket != null) clsSocket.Shutdown(SocketShutdown.Both); }
                    catch (SocketException) { }
                    catch (ObjectDisposedException) { }
                    clsClient.Close();
                }
                m_lstClients.Clear();
            }
        }

        public void Dispose()
        {
            m_clsListener.Stop();
        }

        private void AcceptLoop()
        {
            try
            {
                while (true)
                {
                    TcpClient clsClient = m_clsListener.AcceptTcpClient();
                    lock (m_lstClients) m_lstClients.Add(clsClient);
                    new Thread(() => Serve(clsClient)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        private void Serve(TcpClient clsClient)
        {
            using (clsClient)
            {
                string strHead = string.Empty;
                try
                {
                    NetworkStream clsStream = clsClient.GetStream();
                    string strMsg;
                    while ((strMsg = Read(clsStream)) != null)
                    {
                        int nColon = strMsg.IndexOf(':');
                        string strKey = nColon < 0 ? strMsg : strMsg.Substring(0, nColon);
                        string strArg = nColon < 0 ? string.Empty : strMsg.Substring(nColon + 1).Trim();
                        if (strKey == "!Type")
                        {
                            strHead = strArg;
                            continue;
                        }
                        SimulatedHeadState clsHead = this[strKey.StartsWith("?") && strArg.Length > 0 ? strArg : strHead];
                        string strReply = Answer(strKey, strArg, clsHead);
                        if (strReply != null)
                        {
                            Write(clsStream, strReply);
                        }
                    }
                }
                catch (IOException) { }
                catch (ObjectDisposedException) { }
                catch (InvalidOperationException) { }   // dropped before it was served
            }
        }

        private static string Answer(string strKey, string strArg, SimulatedHeadState clsHead)
        {
            lock (clsHead)
            {
                switch (strKey)
                {
                    case "!Designation":
                        clsHead.Designation = strArg;
                        return null;
                    case "?Battery":
                        return Format(clsHead.BatteryVoltage);
                    case "?Centroid":
                        return Format(clsHead.Centroid);
                    case "?Inclinometer":
                        return Format(Math.Cos(clsHead.AngleRadians)) + "+" + Format(Math.Sin(clsHead.AngleRadians));
                    case "?Temperature":
                        return Format(clsHead.Temperature);
                    default:
                        return "?";
                }
            }
        }

        private static string Format(double fValue)
        {
            return fValue.ToString("0.##########", CultureInfo.CurrentCulture);
        }

        private static string Read(NetworkStream clsStream)
        {
            byte[] abyLen = ReadExactly(clsStream, 4);
            if (abyLen == null)
            {
                return null;
            }
            int nLen = (abyLen[0] << 24) | (abyLen[1] << 16) | (abyLen[2] << 8) | abyLen[3];
            byte[] abyText = ReadExactly(clsStream, nLen);
            return abyText == null ? null : Encoding.UTF8.GetString(abyText);
        }

        private static byte[] ReadExactly(NetworkStream clsStream, int nCount)
        {
            byte[] abyBuf = new byte[nCount];
            for (int nRead = 0, n; nRead < nCount; nRead += n)
            {
                if ((n = clsStream.Read(abyBuf, nRead, nCount - nRead)) <= 0)
                {
                    return null;
                }
            }
            return abyBuf;
        }

        private static void Write(NetworkStream clsStream, string strText)
        {
            byte[] abyText = Encoding.UTF8.GetBytes(strText);
            int nLen = abyText.Length;
            byte[] abyMsg = new byte[4 + nLen];
            abyMsg[0] = (byte)(nLen >> 24);
            abyMsg[1] = (byte)(nLen >> 16);
            abyMsg[2] = (byte)(nLen >> 8);
            abyMsg[3] = (byte)nLen;
            Array.Copy(abyText, 0, abyMsg, 4, nLen);
            clsStream.Write(abyMsg, 0, abyMsg.Length);
        }

        public static void Main(string[] astrArgs)
        {
            using (HeadSimulator clsSim = new HeadSimulator(astrArgs.Length > 0 ? int.Parse(astrArgs[0]) : 0).Start())
            {
                Console.WriteLine("Head simulator listening on {0} (Enter to stop)", clsSim.Address);
                Console.ReadLine();
            }
        }
    }
}
