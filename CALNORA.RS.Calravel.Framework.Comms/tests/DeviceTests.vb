Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports CALNORA.RS.Calravel.Framework.Comms.ZigBit
Imports PowerNotifications
Imports Stubs.ZigBit
Imports Xunit

''' <summary>
''' A measuring head on the stand-in's network: keeps every text the handheld sends it.
''' </summary>
Public Class TestNode
   Inherits ChildNode

   ''' <summary>
   ''' Each text a head receives is queued here in arrival order, so a test can compare the whole
   ''' sequence against an array once the sends have returned.
   ''' </summary>
   Public ReadOnly Texts As New ConcurrentQueue(Of String)
   Private ReadOnly m_nMacAddress As Long

   Public Sub New(ByVal nMacAddress As Long)
      m_nMacAddress = nMacAddress
   End Sub

   ''' <summary>
   ''' The tests address these heads as &amp;H12 and &amp;H13, the low byte of the MAC each is built
   ''' with.
   ''' </summary>
   Public Overrides ReadOnly Property MacAddress As Long
      Get
         Return m_nMacAddress
      End Get
   End Property

   ''' <summary>
   ''' Every head reports the coordinator's PAN ID, so it belongs to the same network that the
   ''' constructor gives the device.
   ''' </summary>
   Public Overrides ReadOnly Property PanId As Long
      Get
         Return DeviceTests.k_nPanId
      End Get
   End Property

   ''' <summary>
   ''' Only the text is kept. The module argument is ignored, so a head cannot tell a unicast from a
   ''' broadcast.
   ''' </summary>
   Public Overrides Sub Receive(ByVal clsModule As ZigBitModule, ByVal strText As String)
      Texts.Enqueue(strText)
   End Sub

End Class

''' <summary>
''' The ZigBit Device of 001 against the module stand-in on a pty, one coordinator per test.
''' </summary>
Public Class DeviceTests
   Implements IDisposable

   ''' <summary>
   ''' The same value is read by TestNode.PanId, and the network-parameter test expects to read it
   ''' back after changing NetworkID.
   ''' </summary>
   Friend Const k_nPanId As Long = &H1234

   Private ReadOnly m_clsModule As New ZigBitModule
   Private ReadOnly m_clsDevice As New Device
   Private ReadOnly m_clsHeadA As New TestNode(&H1122334455660012L)
   Private ReadOnly m_clsHeadB As New TestNode(&H1122334455660013L)

   ''' <summary>
   ''' Each xUnit test gets a new instance, so the module is started and the device pointed at its
   ''' port fresh every time. The device is configured but not initialised until StartDevice runs.
   ''' </summary>
   Public Sub New()
      m_clsModule.Start()
      m_clsDevice.PortName = m_clsModule.PortName
      m_clsDevice.CommsRole = Role.eROLE_COORDINATOR
      m_clsDevice.NetworkID = k_nPanId
   End Sub

   ''' <summary>
   ''' The device is shut down and the test waits until it is uninitialised before either object is
   ''' disposed, so the port stays open while the device leaves the network. The module is disposed
   ''' last.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      m_clsDevice.Shutdown()
      WaitFor(Function() m_clsDevice.CommsMode = Mode.eMODE_UNINITIALISED)
      m_clsDevice.Dispose()
      m_clsModule.Dispose()
   End Sub

   ''' <summary>
   ''' Polls the condition every 10 ms and gives up after 10 seconds, returning False instead of
   ''' throwing. Callers wrap it in Assert.True, so a timeout fails the test rather than hanging it.
   ''' </summary>
   Private Shared Function WaitFor(ByVal fnCondition As Func(Of Boolean)) As Boolean
      Dim swTimeout As Stopwatch = Stopwatch.StartNew
      While Not fnCondition()
         If swTimeout.ElapsedMilliseconds > 10000 Then Return False
         Thread.Sleep(10)
      End While
      Return True
   End Function

   ''' <summary>
   ''' Heads are added to the module before Initialise, so they are already present when the network
   ''' forms. With no heads, the last wait is for a child count of 0.
   ''' </summary>
   Private Sub StartDevice(ByVal ParamArray aclsHeads As TestNode())
      For Each clsHead As TestNode In aclsHeads
         m_clsModule.AddChild(clsHead)
      Next
      Assert.True(m_clsDevice.Initialise())
      Assert.True(WaitFor(Function() m_clsDevice.CommsMode = Mode.eMODE_READY))
      Assert.True(WaitFor(Function() m_clsDevice.NumChildren = aclsHeads.Length))
   End Sub

   ' S-record text: type, count, address and data, checksum (ones' complement of the sum)
   Private Shared Function SRecord(ByVal chType As Char, ByVal abyData As Byte(), Optional ByVal nChecksumError As Integer = 0) As String
      ' The byte count covers the data plus the one checksum byte. For {0, 0}, the count is 3 and
      ' the sum is 3, so Not 3 And &HFF gives FC and the record is "S9030000FC". Because Not binds
      ' looser than +, nChecksumError is added before the complement, so 1 shifts the checksum by
      ' one.
      Dim nSum As Integer = abyData.Length + 1 + abyData.Sum(Function(by) CInt(by))
      Return "S" & chType & (abyData.Length + 1).ToString("X2") & BitConverter.ToString(abyData).Replace("-", "") & _
             ((Not nSum + nChecksumError) And &HFF).ToString("X2") & vbCrLf
   End Function

   ''' <summary>
   ''' The handlers are attached before StartDevice, so no event is missed. The returned queue holds
   ''' every completion status raised.
   ''' </summary>
   Private Function UpdateFirmware(ByVal strSREC As String, ByVal aclsProgress As ConcurrentQueue(Of Integer)) As ConcurrentQueue(Of FirmwareUpdateCompletion)
      Dim aeComplete As New ConcurrentQueue(Of FirmwareUpdateCompletion)
      Dim strFile As String = Path.GetTempFileName

      File.WriteAllText(strFile, strSREC)
      AddHandler m_clsDevice.FirmwareUpdateProgress, Sub(s, e) aclsProgress.Enqueue(e.Progress)
      AddHandler m_clsDevice.FirmwareUpdateComplete, Sub(s, e) aeComplete.Enqueue(e.CompletionStatus)
      StartDevice()
      ' A firmware file that can only be read
      File.SetAttributes(strFile, FileAttributes.ReadOnly)
      ' The file is read-only and held open with read sharing, so the update only works if the
      ' device opens it for reading and allows sharing.
      Using New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.Read)
         Assert.True(m_clsDevice.UpdateFirmware(strFile))
         Assert.True(WaitFor(Function() m_clsDevice.CommsMode = Mode.eMODE_READY))
      End Using
      ' The read-only attribute is cleared first, because File.Delete refuses a read-only file.
      File.SetAttributes(strFile, FileAttributes.Normal)
      File.Delete(strFile)
      Return aeComplete
   End Function

   <Fact>
   Public Sub Initialise_JoinsNetworkAndReportsReadyOnActiveChannel()
      Dim astrModes As New ConcurrentQueue(Of String)
      AddHandler m_clsDevice.ModeChanged, Sub(s, e) astrModes.Enqueue(e.EventName)

      StartDevice(m_clsHeadA)

      Assert.Contains("Mode Change ->eMODE_READY", astrModes)
      Assert.True(m_clsModule.NetworkUp)
      Assert.Equal(0, m_clsModule.Role)
      Assert.Equal(11, m_clsDevice.ActiveChannel)
      ' The default indexed property returns the child address at that position, which here is the
      ' one head.
      Assert.Equal(&H12, m_clsDevice(0))
   End Sub

   <Fact>
   Public Sub SendTextAndBroadcastTextReachTheHeadsAndDataLinesAreReceived()
      Dim aclsData As New ConcurrentQueue(Of DataEventArgs)
      AddHandler m_clsDevice.DataReceived, Sub(s, e) aclsData.Enqueue(e)
      StartDevice(m_clsHeadA, m_clsHeadB)

      Assert.Equal(SendStatus.eOK, m_clsDevice.SendText(&H12, "HELLO"))
      Assert.Equal(SendStatus.eOK, m_clsDevice.BroadcastText("ALL"))
      m_clsModule.SendFromChild(m_clsHeadB, "REPLY,1")

      ' Only the head's reply raises DataReceived. The texts sent to the heads do not, so exactly
      ' one event is expected.
      Assert.True(WaitFor(Function() aclsData.Count = 1))
      Assert.Equal({"HELLO", "ALL"}, m_clsHeadA.Texts)
      Assert.Equal({"ALL"}, m_clsHeadB.Texts)
      Assert.Equal(&H13, aclsData.Single.SrcAddr)
      Assert.Equal("REPLY,1", aclsData.Single.Data)
   End Sub

   <Fact>
   Public Sub ChildJoinedAndLostKeepTheChildrenAndNetworkParamsAreQueried()
      Dim astrUpdates As New ConcurrentQueue(Of String)
      AddHandler m_clsDevice.NetworkParamsUpdated, Sub(s, e) astrUpdates.Enqueue(e.EventName)
      StartDevice(m_clsHeadA)

      m_clsModule.AddChild(m_clsHeadB)
      Assert.True(WaitFor(Function() m_clsDevice.NumChildren = 2))
      ' A joining child is appended, so head B lands at index 1.
      Assert.Equal(&H13, m_clsDevice(1))
      ' Once head A leaves, head B moves up to index 0.
      m_clsModule.RemoveChild(m_clsHeadA)
      Assert.True(WaitFor(Function() m_clsDevice.NumChildren = 1))
      Assert.Equal(&H13, m_clsDevice(0))

      ' The module's own values replace what the handheld holds
      m_clsDevice.RemoveChild(&H13)
      ' The child list and network ID are altered locally first, so the later asserts prove that
      ' QueryNetworkParams rebuilt them from the module.
      m_clsDevice.NetworkID = 1
      m_clsDevice.QueryNetworkParams()
      Assert.True(WaitFor(Function() astrUpdates.Contains("Network Params Updated")))
      Assert.Equal(k_nPanId, m_clsDevice.NetworkID)
      Assert.Equal(&H13, m_clsDevice(0))
      Assert.Equal(Role.eROLE_COORDINATOR, m_clsDevice.CommsRole)
   End Sub

   <Fact>
   Public Sub QuerySignalQualityReportsTheHeadsLinkQuality()
      Dim aclsQuality As New ConcurrentQueue(Of SignalQualityEventArgs)
      AddHandler m_clsDevice.SignalQualityMeasured, Sub(s, e) aclsQuality.Enqueue(e)
      StartDevice(m_clsHeadA)

      m_clsDevice.QuerySignalQuality(&H12)

      Assert.True(WaitFor(Function() aclsQuality.Count = 1))
      Assert.Equal(&H12, aclsQuality.Single.NodeAddr)
      Assert.Equal(255, aclsQuality.Single.LQI)
      Assert.Equal(-40, aclsQuality.Single.RSSI)
   End Sub

   <Fact>
   Public Sub QueryVersionSplitsBitCloudAndSerialNetVersions()
      Dim aclsVersions As New ConcurrentQueue(Of VersionEventArgs)
      AddHandler m_clsDevice.VersionChecked, Sub(s, e) aclsVersions.Enqueue(e)
      m_clsModule.Version = "PC_TC0304 BitCloud v1.14; SerialNet v2.6"
      StartDevice()

      m_clsDevice.QueryVersion()

      Assert.True(WaitFor(Function() aclsVersions.Count = 1))
      Assert.Equal("v1.14", aclsVersions.Single.BitCloudVersion)
      Assert.Equal("v2.6", aclsVersions.Single.SerialNetVersion)
   End Sub

   <Fact>
   Public Sub UpdateFirmwareSendsEachRecordOfAReadOnlyFile()
      Dim anProgress As New ConcurrentQueue(Of Integer)

      Dim aeComplete = UpdateFirmware(SRecord("0"c, {0, 0, 72, 68, 82}) & _
                                      SRecord("1"c, {0, 0, 1, 2, 3, 4}) & _
                                      SRecord("1"c, {0, 4, 5, 6, 7, 8}) & _
                                      SRecord("9"c, {0, 0}), anProgress)

      Assert.Equal(FirmwareUpdateCompletion.eCOMPLETE, aeComplete.Single)
      ' Four records give one progress report for each of 0, 25, 50 and 75. No report of 100 is
      ' expected.
      Assert.Equal({0, 25, 50, 75}, anProgress)
      Assert.Equal(4, m_clsModule.FirmwareRecords)
   End Sub

   <Fact>
   Public Sub UpdateFirmwareFailsOnANackedRecord()
      Dim anProgress As New ConcurrentQueue(Of Integer)

      ' The extra 1 corrupts the second record's checksum, so the module rejects it. Reports stop
      ' after the first value, 0.
      Dim aeComplete = UpdateFirmware(SRecord("1"c, {0, 0, 1, 2}) & _
                                      SRecord("1"c, {0, 2, 3, 4}, 1) & _
                                      SRecord("9"c, {0, 0}), anProgress)

      Assert.Equal(FirmwareUpdateCompletion.eFAILED, aeComplete.Single)
      Assert.Equal({0}, anProgress)
   End Sub

   <Fact>
   Public Sub UpdateFirmwareRefusesAMissingFile()
      StartDevice()

      ' A missing file is refused at once, and the device stays in ready mode instead of entering
      ' update mode.
      Assert.False(m_clsDevice.UpdateFirmware(Path.Combine(Path.GetTempPath, "missing.srec")))
      Assert.Equal(Mode.eMODE_READY, m_clsDevice.CommsMode)
   End Sub

   <Fact>
   Public Sub ByteSequenceIsFoundAfterAFalseStart()
      Dim clsFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
      ' The private response buffer is fetched by reflection. Bytes added to this list are seen by
      ' the device's own method.
      Dim abyData As List(Of Byte) = GetType(Device).GetField("m_abyFwUpdateResponseData", clsFlags).GetValue(m_clsDevice)

      ' The first byte matches the start of the sequence but the second does not, so the match can
      ' only be found starting at index 1.
      abyData.AddRange({&H4D, &H4D, &H5A, &H9A, &HB4})

      Assert.True(CBool(GetType(Device).GetMethod("CheckForByteSeq", clsFlags).Invoke(m_clsDevice, {New Byte() {&H4D, &H5A, &H9A, &HB4}})))
      ' After the match, only the false-start byte before it is left in the buffer.
      Assert.Equal(New Byte() {&H4D}, abyData)
   End Sub

   <Fact>
   Public Sub PerformErrorRecoveryWaitsForTheChildrenToRejoin()
      StartDevice(m_clsHeadA, m_clsHeadB)
      ' The channel mask is captured before recovery, so the test can check that recovery does not
      ' change it.
      Dim nChannelMask As Integer = m_clsDevice.ChannelMask

      Assert.True(m_clsDevice.PerformErrorRecovery())

      Assert.Equal(Mode.eMODE_READY, m_clsDevice.CommsMode)
      Assert.Equal(2, m_clsDevice.NumChildren)
      Assert.Equal(nChannelMask, m_clsDevice.ChannelMask)
      Assert.Equal(m_clsModule.Channel, m_clsDevice.ActiveChannel)
   End Sub

   <Fact>
   Public Sub ShutdownLeavesTheNetworkAndClosesThePort()
      StartDevice(m_clsHeadA)

      m_clsDevice.Shutdown()

      Assert.True(WaitFor(Function() m_clsDevice.CommsMode = Mode.eMODE_UNINITIALISED))
      Assert.False(m_clsModule.NetworkUp)
      Assert.Equal(0, m_clsDevice.NumChildren)
   End Sub

   <Fact>
   Public Sub LostNetworkShutsTheDeviceDown()
      StartDevice(m_clsHeadA)

      m_clsModule.LoseNetwork()

      ' Losing the network with no call from the test must still take the device to uninitialised
      ' and empty its child list.
      Assert.True(WaitFor(Function() m_clsDevice.CommsMode = Mode.eMODE_UNINITIALISED))
      Assert.Equal(0, m_clsDevice.NumChildren)
   End Sub

   <Fact>
   Public Sub PowerUpClearsTheChildren()
      StartDevice(m_clsHeadA)

      ' The children are checked without WaitFor, so Resume must clear them before it returns.
      DevicePower.Resume()

      Assert.Equal(0, m_clsDevice.NumChildren)
   End Sub

   <Fact>
   Public Sub TextLongerThanAPacketIsRefusedAndAnErrorAnswerIsReported()
      StartDevice(m_clsHeadA)

      ' A text one character over MaxDataPacketSize is refused, while one of exactly that length
      ' is accepted.
      Assert.Equal(SendStatus.eERROR, m_clsDevice.SendText(&H12, New String("x"c, Device.MaxDataPacketSize + 1)))
      Assert.Equal(SendStatus.eOK, m_clsDevice.SendText(&H12, New String("x"c, Device.MaxDataPacketSize)))
      ' No head at this address: the module answers ERROR
      Assert.Equal(SendStatus.eERROR, m_clsDevice.SendText(&H99, "HELLO"))
      ' Only the text of exactly the packet size reaches head A. The oversized text is never sent.
      Assert.Equal({New String("x"c, Device.MaxDataPacketSize)}, m_clsHeadA.Texts)
   End Sub

End Class
