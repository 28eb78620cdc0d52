// Stand-in for System.IO.Ports.SerialPort, used by the ZigBit Device of 001 Comms.
// Mono's SerialPort can't run Device: Open() on a pty fails (TIOCMGET gives ENOTTY), the setters of
// DiscardNull and ReceivedBytesThreshold throw NotImplementedException, and DataReceived is never
// raised. This one holds only the members Device uses: it opens the named tty, sets it raw at the
// given speed (termios through libc), reads and writes bytes, and raises DataReceived from its own
// reader thread. DataBits, Parity, StopBits, Handshake and the line settings are kept as given; the
// raw mode is 8 data bits, no parity, one stop bit, as Device asks.
// It lies in the global namespace, so the name SerialPort in Device binds to it ahead of the
// file's Imports System.IO.Ports, and Device's code stays as written.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

public class SerialDataReceivedEventArgs : EventArgs
{
    public SerialDataReceivedEventArgs(SerialData eventType) { EventType = eventType; }
    public SerialData EventType { get; private set; }
}

public class SerialPort : IDisposable
{
    public int BaudRate { get; set; } = 9600;
    public int DataBits { get; set; } = 8;
    public bool DiscardNull { get; set; }
    public bool DtrEnable { get; set; }
    public Encoding Encoding { get; set; } = Encoding.ASCII;
    public Handshake Handshake { get; set; }
    public string NewLine { get; set; } = "\n";
    public Parity Parity { get; set; }
    public string PortName { get; set; }
    public int ReadBufferSize { get; set; } = 4096;
    public int ReadTimeout { get; set; } = -1;
    public int ReceivedBytesThreshold { get; set; } = 1;
    public bool RtsEnable { get; set; }
    public StopBits StopBits { get; set; } = StopBits.One;
    public bool BreakState { get; set; }

    public event EventHandler<SerialDataReceivedEventArgs> DataReceived;

    private int m_nFd = -1;
    private volatile bool m_bOpen;
    private Thread m_thrReader;
    private readonly Queue<byte> m_abyReceived = new Queue<byte>();

    public bool IsOpen { get { return m_bOpen; } }

    public int BytesToRead { get { lock (m_abyReceived) { return m_abyReceived.Count; } } }

    public void Open()
    {
        if (m_bOpen) throw new InvalidOperationException("Port already open");
        int nFd = open(PortName, O_RDWR | O_NOCTTY);
        if (nFd < 0) throw new IOException("Cannot open " + PortName + ": errno " + Marshal.GetLastWin32Error());
        byte[] abyTermios = new byte[256];
        if (tcgetattr(nFd, abyTermios) != 0 || cfsetspeed(abyTermios, (uint)BaudRate) != 0)
        {
            close(nFd);
            throw new IOException("Cannot set " + PortName + " to " + BaudRate + " baud");
        }
        cfmakeraw(abyTermios);
        tcsetattr(nFd, 0, abyTermios);
        m_nFd = nFd;
        m_bOpen = true;
        m_thrReader = new Thread(ReadLoop) { IsBackground = true, Name = "SerialPort " + PortName };
        m_thrReader.Start();
    }

    public void Close()
    {
        if (!m_bOpen) return;
        m_bOpen = false;
        // The reader closes the descriptor as it leaves; a handler that closes the port from the
        // reader thread itself is not waited for.
        if (Thread.CurrentThread != m_thrReader) m_thrReader.Join();
    }

    public void Dispose() { Close(); }

    public void Write(string strText)
    {
        byte[] abyData = Encoding.GetBytes(strText);
        Write(abyData, 0, abyData.Length);
    }

    public void Write(byte[] abyBuffer, int nOffset, int nCount)
    {
        if (!m_bOpen) throw new InvalidOperationException("Port is closed");
        while (nCount > 0)
        {
            int nWritten = write(m_nFd, abyBuffer, nOffset, nCount);
            if (nWritten < 0) throw new IOException("Write to " + PortName + " failed: errno " + Marshal.GetLastWin32Error());
            nOffset += nWritten;
            nCount -= nWritten;
        }
    }

    public int Read(byte[] abyBuffer, int nOffset, int nCount)
    {
        lock (m_abyReceived)
        {
            WaitForData();
            int nRead = 0;
            while (nRead < nCount && m_abyReceived.Count > 0) abyBuffer[nOffset + nRead++] = m_abyReceived.Dequeue();
            return nRead;
        }
    }

    public int Read(char[] achBuffer, int nOffset, int nCount)
    {
        lock (m_abyReceived)
        {
            WaitForData();
            byte[] abyData = new byte[Math.Min(nCount, m_abyReceived.Count)];
            for (int i = 0; i < abyData.Length; i++) abyData[i] = m_abyReceived.Dequeue();
            return Encoding.GetChars(abyData, 0, abyData.Length, achBuffer, nOffset);
        }
    }

    public void DiscardInBuffer()
    {
        lock (m_abyReceived) { m_abyReceived.Clear(); }
        if (m_bOpen) tcflush(m_nFd, TCIFLUSH);
    }

    public void DiscardOutBuffer()
    {
        if (m_bOpen) tcflush(m_nFd, TCOFLUSH);
    }

    // Called under the lock of the receive queue.
    private void WaitForData()
    {
        if (m_abyReceived.Count == 0 && !Monitor.Wait(m_abyReceived, ReadTimeout))
            throw new TimeoutException("No data from " + PortName);
    }

    private void ReadLoop()
    {
        byte[] abyBuf = new byte[Math.Max(ReadBufferSize, 1)];
        int[] anPollFd = { m_nFd, POLLIN };
        try
        {
            while (m_bOpen)
            {
                anPollFd[1] = POLLIN;
                if (poll(anPollFd, 1, 100) <= 0) continue;
                int nRead = read(m_nFd, abyBuf, (IntPtr)abyBuf.Length).ToInt32();
                if (nRead <= 0)
                {
                    // The other end of a pty has hung up; wait for it to come back.
                    Thread.Sleep(100);
                    continue;
                }
                lock (m_abyReceived)
                {
                    for (int i = 0; i < nRead; i++) m_abyReceived.Enqueue(abyBuf[i]);
                    Monitor.PulseAll(m_abyReceived);
                }
                if (BytesToRead >= ReceivedBytesThreshold)
                    DataReceived?.Invoke(this, new SerialDataReceivedEventArgs(SerialData.Chars));
            }
        }
        finally
        {
            close(m_nFd);
            m_nFd = -1;
        }
    }

    private const int O_RDWR = 2, O_NOCTTY = 0x100, TCIFLUSH = 0, TCOFLUSH = 1, POLLIN = 1;

    [DllImport("libc", SetLastError = true)] private static extern int open(string strPath, int nFlags);
    [DllImport("libc")] private static extern int close(int nFd);
    [DllImport("libc", SetLastError = true)] private static extern IntPtr read(int nFd, byte[] abyBuf, IntPtr nCount);
    [DllImport("libc", SetLastError = true)] private static extern int poll(int[] anPollFds, int nFds, int nTimeout_ms);
    [DllImport("libc")] private static extern int tcgetattr(int nFd, byte[] abyTermios);
    [DllImport("libc")] private static extern int tcsetattr(int nFd, int nWhen, byte[] abyTermios);
    [DllImport("libc")] private static extern void cfmakeraw(byte[] abyTermios);
    [DllImport("libc")] private static extern int cfsetspeed(byte[] abyTermios, uint nSpeed);
    [DllImport("libc")] private static extern int tcflush(int nFd, int nQueue);

    private static int write(int nFd, byte[] abyBuf, int nOffset, int nCount)
    {
        GCHandle hBuf = GCHandle.Alloc(abyBuf, GCHandleType.Pinned);
        try { return write(nFd, hBuf.AddrOfPinnedObject() + nOffset, (IntPtr)nCount).ToInt32(); }
        finally { hBuf.Free(); }
    }
    [DllImport("libc", SetLastError = true)] private static extern IntPtr write(int nFd, IntPtr pBuf, IntPtr nCount);
}
