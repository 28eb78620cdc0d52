Imports System.IO.Ports
Imports System.Globalization
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports CALNORA.RS.Calravel.Framework.Platform
Imports CALNORA.RS.Calravel.Framework.Utilities
Imports System.IO

Namespace ZigBit
Partial Public Class Device
   Implements IPowerNotify
   Implements IDisposable

#Region " External Access "

#Region " Events "

#Region " Mode Changed "
   ''' <summary>
   ''' Signal change of operating mode
   ''' </summary>
   '''
   Public Event ModeChanged As EventHandler(Of ZigBitEventArgs)
#End Region

#Region " Data Received "
   ''' <summary>
   ''' Raised on receipt of a non-command message
   ''' </summary>
   Public Event DataReceived As EventHandler(Of DataEventArgs)
#End Region

#Region " Network Params Updated "
   ''' <summary>
   ''' Raised on receipt of a network hints async message (i.e. not checking for an expected
   ''' response, but volunteered from the module) or after performing a query of the module
   ''' </summary>
   Public Event NetworkParamsUpdated As EventHandler(Of ZigBitEventArgs)
#End Region

#Region " Signal Quality Measured "
   ''' <summary>
   ''' Raised after successfully querying the signal strength of a remote node
   ''' </summary>
   Public Event SignalQualityMeasured As EventHandler(Of SignalQualityEventArgs)
#End Region

#Region " Version Retrieved "
   ''' <summary>
   ''' Called when the ZigBit version is retrieved
   ''' </summary>
   Public Event VersionChecked As EventHandler(Of VersionEventArgs)
#End Region

#Region " Firmware Update Events "

   ''' <summary>
   ''' Raised once after each acknowledged SREC record, on the firmware update pool thread.
   ''' </summary>
   Public Event FirmwareUpdateProgress As EventHandler(Of FirmwareUpdateProgressEventArgs)
   ''' <summary>
   ''' Raised exactly once per update, with eCOMPLETE or eFAILED. It comes after the flow control
   ''' and address restore commands, but before the mode is set back to READY.
   ''' </summary>
   Public Event FirmwareUpdateComplete As EventHandler(Of FirmwareUpdateCompletionEventArgs)

#End Region

#End Region

#Region " Construction "

   ''' <summary>
   ''' Constructor - register for notifications
   ''' </summary>
   '''
   Public Sub New()
      ' Register for power notifications
      PowerHandler.Instance().Register(Me)
   End Sub

#End Region

#Region " IDisposable "

   ''' <summary>
   ''' deregister for power notifications
   ''' </summary>
   '''
   Public Sub Dispose() Implements IDisposable.Dispose
      ' This only deregisters from power notifications. The serial port is closed only by the
      ' Shutdown path.
      PowerHandler.Instance().Deregister(Me)
   End Sub

#End Region

#Region " Power Up/Down "

   ''' <summary>
   ''' Swallows power down notification
   ''' </summary>
   ''' <remarks>Reset will be invoked before any attempt to re-start communicating</remarks>
   ''' 
   Public Sub OnPowerDown() Implements IPowerNotify.OnPowerDown
   End Sub

   ''' <summary>
   ''' Clear out any stale network data
   ''' </summary>
   ''' 
   Public Sub OnPowerUp() Implements IPowerNotify.OnPowerUp
      ' Children are cleared on power up so stale addresses are not reported. They return through
      ' CHILD_JOINED events or QueryChildren.
      SyncLock m_anChildNodes
         m_anChildNodes.Clear()
      End SyncLock
   End Sub

#End Region

#Region " Body (Init/shutdown, Send/Recv ) "

#Region " Initialisation "


   ''' <summary>
   ''' Initialise the Zigbit module.  Port, role and network ID must be set before this
   ''' initialisation is attempted, as they are used to configure the device.  
   ''' </summary>
   ''' <remarks>Can still change the comm port after initialisation, but if successful
   ''' the module will reset to apply the new value.  All other parameters set before
   ''' initialisation and cannot be changed thereafter.</remarks>
   ''' <returns>TRUE if the init process was started OK, FALSE if prevented due to incorrect
   ''' parameters e.g. an attempt to start Zigbit comms without setting the Role.</returns>
   '''
   Public Function Initialise() As Boolean
      ' The real work runs on a thread pool thread, so True only means initialisation was queued.
      ' READY or ERROR is reported later through ModeChanged.
      Dim bInitOK As Boolean

      If Me.CommsRole = Role.eROLE_UNASSIGNED Then
         Log.Instance.Err("Role unassigned, cannot initialise ZigBit")
         bInitOK = False

      ElseIf Me.CommsMode <> Mode.eMODE_UNINITIALISED Then
         Log.Instance.Err("ZigBit already initialised, cannot re-init")
         bInitOK = False

      Else
         bInitOK = True
         ' The mode is set before queueing. A second call then sees INITIALISING and is refused,
         ' and SendCommand accepts the commands DoInit sends.
         Me.CommsMode = Mode.eMODE_INITIALISING
         ThreadPool.QueueUserWorkItem(AddressOf Me.DoInit, Nothing)
      End If

      Return bInitOK

   End Function

   ''' <summary>
   ''' Shut down the Zigbit module so the port can be closed (because the module might still 
   ''' draw power over the comm lines even after power is disconnected)
   ''' </summary>
   ''' <remarks></remarks>
   '''
   Public Sub Shutdown()
      ' Waits up to 20000 ms, polling every 200 ms, for initialisation or an outstanding command
      ' to finish. Once that limit passes it carries on regardless.
      If Me.CommsMode <> Mode.eMODE_SHUTDOWN Then
         Dim swTimeout As Stopwatch

         ' Careful to avoid [New] core function
         swTimeout = New Stopwatch
         swTimeout.Start()
         ' Code protected by monitor will cope with reset
         While swTimeout.ElapsedMilliseconds < 20000 _
           AndAlso (Me.CommsMode = Mode.eMODE_INITIALISING _
           OrElse Me.CommsMode = Mode.eMODE_AWAITING_RESPONSE)
            Thread.Sleep(Device.k_nFwUpdateResponsePollInterval_ms)
         End While
         swTimeout.Stop()

         ' Stopping the thread can cause gas gauge problems
         Me.CommsMode = Mode.eMODE_SHUTDOWN
         ' SendCommand still accepts commands in SHUTDOWN mode, which lets ShutdownThread send
         ' +WLEAVE before closing the port.
         ThreadPool.QueueUserWorkItem(AddressOf Me.ShutdownThread, Nothing)
      End If

   End Sub

#End Region

#Region " Firmware Update "

   ''' <summary>
   ''' Perform a firmware update
   ''' </summary>
   ''' <param name="strSRECFnm">SREC file to read the firmware data from</param>
   ''' <returns>Result</returns>
   Public Function UpdateFirmware(ByVal strSRECFnm As String) As Boolean
      ' Allowed only from READY and only when the SREC file exists. True means the update was
      ' queued; the outcome arrives through FirmwareUpdateComplete.
      Dim bSuccess As Boolean

      If Me.CommsMode <> Mode.eMODE_READY Then
         Log.Instance.Err("{0}: Attempt to update firmware when not ready({1})", _
                          Me.GetType, Me.CommsMode)
         bSuccess = False

      ElseIf File.Exists(strSRECFnm) = False Then
         Log.Instance.Err("{0}: Missing SREC file({1})", Me.GetType, strSRECFnm)
         bSuccess = False

      Else
         'Hijack the StateInfo parameter to pass in whatever data is needed
         Me.CommsMode = Mode.eMODE_INITIALISING
         ' The file name is passed as the thread state object, and DoFirmwareUpdate reads it back
         ' with TryCast to String.
         ThreadPool.QueueUserWorkItem(AddressOf Me.DoFirmwareUpdate, strSRECFnm)
         bSuccess = True
      End If

      Return bSuccess

   End Function

#End Region

#Region " Recovery Functions "

   ''' <summary>
   ''' Reset the ZigBit module by setting the RESETn line low and leaving it low.
   ''' Remember that serial data is sent little endian (LSB sent first) so the least
   ''' significant digit of the byte must be pin 0 and the most significant pin 7
   ''' </summary>
   ''' <remarks>Called by DoInit before initialisation and also on errors</remarks>
   ''' <returns>OK flag</returns>
   '''
   Public Function ResetModule() As Boolean
      ' Off Windows CE, DoResetModule does nothing and returns True, and the readiness check below
      ' is skipped.
      Dim bResetOK As Boolean

      ' Reset the device
      bResetOK = Me.DoResetModule()

      ' After reset delay, check that the device is back up and running and
      ' that it's mode, port etc is as expected
      If bResetOK AndAlso System.Environment.OSVersion.Platform = PlatformID.WinCE Then

         Log.Instance.Comms("ZigBit device reset, wait...")

         If Me.UseHandshaking Then
            ' In handshaking mode there is short timeout for commands and a long
            ' timeout for responses.  When a command is sent (e.g. AT)
            ' it must be recognised within the short timeout (1s) or dismissed.
            ' As the module is powering up and doing an output parse of the data
            ' the TX lines are not monitored during startup so AT commands are
            ' not recognised until up-and-running.  In non-handshaking mode the
            ' port must be left open during this setup time and with data transmission
            ' the transmit port is monitored and the command sent when it is idle
            Thread.Sleep(k_nWaitAfterModuleReset_ms)
         Else
            ' In non-handshaking mode de-assert RTS after the reset and the module
            ' is ready to respond quickly.  (The port can be reopened after the reset
            ' and RTS deasserted before the module is ready (~9000ms) to take 
            ' advantage of this quick response (~ 2ms).
            m_comZigBee.RtsEnable = True
         End If

         ' Expect the device to respond to an empty command by responding with
         ' OK
         Dim clsTimeout As Stopwatch = New Stopwatch
         Dim eSendStatus As SendStatus

         clsTimeout.Start()
         ' Sends a bare "AT" until the result is no longer a timeout. Each try waits up to 4000 ms
         ' plus a 100 ms sleep, so the 60000 ms limit allows roughly 15 attempts. Timeouts on an
         ' empty command are not logged by SendCommand.
         eSendStatus = SendCommand("", k_nShortTimeout_ms)
         While eSendStatus = SendStatus.eTIMEOUT _
         AndAlso clsTimeout.ElapsedMilliseconds < 60000
            Log.Instance.Comms("Waiting...")
            Thread.Sleep(100)
            eSendStatus = SendCommand("", k_nShortTimeout_ms)
         End While
         clsTimeout.Stop()

         ' Only eOK counts as ready. An eERROR result ends the wait loop at once and fails the
         ' reset.
         If eSendStatus <> SendStatus.eOK Then
            bResetOK = False
            Log.Instance.Err("Failed to receive reponse from Zigbit module after reset")
            Me.CommsMode = Mode.eMODE_ERROR
         Else
            Log.Instance.Comms("ZigBit ready to run")
         End If

      End If

      Return bResetOK

   End Function

   ''' <summary>
   ''' If we detect a loss of communications with child nodes then attempt to
   ''' recover by resetting the comm link and articulation of child nodes and
   ''' wait for the children to re-appear.
   ''' </summary>
   ''' <remarks>Comms module must be initialised</remarks>
   ''' <returns>OK</returns>
   ''' 
   Public Function PerformErrorRecovery() As Boolean
      ' Runs DoInit on the calling thread, so the caller is blocked through port rebuild, module
      ' reset, network join and up to 60000 ms of waiting for children.
      Log.Instance.Comms("Error recovery initiated")

      ' Store currently active network nodes
      Dim oldChildren As List(Of Integer)
      SyncLock m_anChildNodes
         ' A copy is taken before clearing so it can be compared against the children that
         ' re-associate through CHILD_JOINED events.
         oldChildren = New List(Of Integer)(m_anChildNodes)
         m_anChildNodes.Clear()
      End SyncLock

      ' If a reset of the comms module is required save the current channel settings
      Dim nChannelMask As Integer = Me.ChannelMask

      ' Do module startup
      Me.ChannelMask = 1 << Me.ActiveChannel
      ' The mask has just been narrowed to the active channel only. For example, channel 15 gives
      ' 1 << 15 = 32768, so the module rejoins on the channel it was using. DoInit rebuilds the
      ' serial port and resets the module, and the user's mask is restored straight after.
      DoInit(Nothing)
      Me.ChannelMask = nChannelMask

      ' If the attempt to re-initialise the module failed, give up because the 
      ' module is in need of maintenance
      If Me.CommsMode <> Mode.eMODE_READY Then
         Return False

      ElseIf oldChildren.Count > 0 Then
         ' Wait until all the old children have re-associated 
         Dim swTimeout As Stopwatch
         Dim lostChild As Boolean

         ' Careful to avoid adding [New] core function
         swTimeout = New Stopwatch
         swTimeout.Start()
         ' Polls every 100 ms and succeeds only when every address in the old list is present
         ' again. Extra new children do not matter. It gives up after 60000 ms.
         Do
            Thread.Sleep(100)
            SyncLock m_anChildNodes
               For Each child As Integer In oldChildren
                  lostChild = Not m_anChildNodes.Contains(child)
                  If lostChild Then
                     Exit For
                  End If
               Next child
            End SyncLock
         Loop Until lostChild = False OrElse swTimeout.ElapsedMilliseconds >= 60000

         If lostChild Then
            Log.Instance.Err("Failed to re-connect with child nodes")
         End If

         swTimeout.Stop()

         Return Not lostChild

      End If

      ' With no children before recovery there is nothing to wait for, so a READY module counts as
      ' recovered.
      Return True

   End Function

#End Region

#Region " Transmit "

   ' NB No support for broadcast text to end devices is provided

   ''' <summary>
   ''' Send text packet to a remote node
   ''' </summary>
   ''' <param name="nTarget">Address of device being addressed</param>
   ''' <param name="strText">Text data to send</param>
   ''' <remarks>Async text messages are sent ("send to device and forget") and quick
   ''' response (no ACK expected).  If the attempted delivery fails it is an error to
   ''' do a point-to-point resend.  Generally the message will have to be generated
   ''' again (because a new sensor or GPS reading is being action) or abandoned (because
   ''' the devices are off network).
   ''' In the latter case the error recovery attempt will reset all the children if needed,
   ''' while around waiting for children to report in again 
   ''' </remarks>
   ''' <returns>Success of send operation</returns>
   '''
   Public Function SendText(ByVal nTarget As Integer, ByVal strText As String) As SendStatus
      Dim eSendStatus As SendStatus
      Dim strCmd As String

      If Me.IsOkToSendText(strText) Then
         ' For target 0x12 and text "HELLO" this builds "D 0012,1,5<CR>HELLO". SendCommand then
         ' prepends AT and appends CR LF.
         strCmd = String.Format(CultureInfo.InvariantCulture, _
                                "D {0:X4},1,{1}{2}{3}", nTarget, strText.Length, Chr(13), strText)
         ' Waits only for the module's OK or ERROR line. Delivery to the remote node is not
         ' confirmed here.
         eSendStatus = Me.SendCommand(strCmd, Me.k_nShortTimeout_ms)

      Else
         eSendStatus = SendStatus.eERROR

      End If

      Return eSendStatus

   End Function

   ''' <summary>
   ''' Broadcast text to remote nodes
   ''' </summary>
   ''' <param name="strText">Text to send</param>
   ''' <returns>Send status</returns>
   '''
   Public Function BroadcastText(ByVal strText As String) As SendStatus
      Dim eSendStatus As SendStatus
      Dim strCmd As String

      If Me.IsOkToSendText(strText) Then
         ' Broadcasting has no reponse to wait for
         strCmd = String.Format(CultureInfo.InvariantCulture, "DU {0}{1}{2}", strText.Length, Chr(13), strText)
         ' For text "HI" this sends "ATDU 2<CR>HI<CR><LF>". Length checks are the same as for
         ' SendText.
         eSendStatus = Me.SendCommand(strCmd, Me.k_nShortTimeout_ms)

      Else
         eSendStatus = SendStatus.eERROR

      End If

      Return eSendStatus

   End Function

#End Region

#End Region

#Region " Module Mode "

   ''' <summary>
   ''' Changed from the caller's thread, from pool threads and from inside SendCommand. Every real
   ''' change raises ModeChanged on the thread that made it.
   ''' </summary>
   Private m_eMode As Mode = Mode.eMODE_UNINITIALISED

   ''' <summary>
   ''' Get current Zigbit module operating mode
   ''' </summary>
   Public Property CommsMode As Mode
      Get
         Return Me.m_eMode
      End Get
      ' Make setter protected so that this can only be changed from 
      ' within this module
      Protected Set(ByVal value As Mode)
         ' Setting the current mode again raises no event.
         If value <> Me.m_eMode Then
            Me.m_eMode = value
            ' When called from SendCommand, this event is raised while m_clsCommandLock is held.
            RaiseEvent ModeChanged(Me, New ZigBitEventArgs("Mode Change ->" & value.ToString))
         End If
      End Set
   End Property

#End Region

#Region " Network Hierarchy Params "

   ''' <summary>
   ''' Serial port used to talk to the module
   ''' </summary>
   Private m_comZigBee As SerialPort = Nothing

   ''' <summary>
   ''' Designated role for module
   ''' </summary>
   ''' <remarks>Warning:  if not set then default of END will be assumed at INIT</remarks>
   '''
   Private m_eRole As Role = Role.eROLE_UNASSIGNED

   ''' <summary>
   ''' Can only be set while UNINITIALISED; later attempts are logged and ignored. QueryCommsRole
   ''' writes the field directly and bypasses this rule.
   ''' </summary>
   Public Property CommsRole As Role
      Get
         Return Me.m_eRole
      End Get
      Set(ByVal eRole As Role)
         If Me.CommsMode = Mode.eMODE_UNINITIALISED Then
            Me.m_eRole = eRole
         Else
            Log.Instance.Err("Comms initialised, cannot change role")
         End If
      End Set
   End Property

   ''' <summary>
   ''' Name or port being used by the module.  Generally "COM1:" or "COM2:".  Note
   ''' the colon is required to close the Device Container window,
   ''' </summary>
   ''' <remarks>Warning:  if not set then default of COM2 will be assumed at INIT!</remarks>
   Private m_strPortName As String = "COM2:"
   ''' <summary>
   ''' Can only be set while UNINITIALISED. It is read by ResetPort each time the port is rebuilt.
   ''' </summary>
   Public Property PortName As String
      Get
         Return Me.m_strPortName
      End Get
      Set(ByVal value As String)
         If Me.CommsMode = Mode.eMODE_UNINITIALISED Then
            Me.m_strPortName = value
         Else
            Log.Instance.Err("Comms initialised, cannot set port")
         End If
      End Set
   End Property

   ''' <summary>
   ''' ID of the network to subscribe to.  Warning:  in non-handshaking mode ID over
   ''' 4095 does not work
   ''' </summary>
   ''' <remarks>Warning:  if not set then default of 0x1234 will be assumed at INIT with
   ''' no choice provided</remarks>
   Private m_nNetworkID As Long = 4660 'HelpText=The Network ID can be found in Module properties. Sometimes it does not match the NetID on a CC card.
   ''' <summary>
   ''' There is no mode check here. A new value reaches the module only on the next DoInit, as
   ''' +WPANID with 16 hex digits, and QueryNetworkID overwrites it with the module's value.
   ''' </summary>
   Public Property NetworkID As Long
      Get
         Return Me.m_nNetworkID
      End Get
      Set(ByVal value As Long)
         Me.m_nNetworkID = value
      End Set
   End Property

   ''' <summary>
   ''' Active channel being used by the device.  Generally this will initially derive
   ''' from the first bit set in the channel mask and not be user-selected
   ''' </summary>
   ''' <remarks>Gleaned from the module at startup rather than being explicitly set</remarks>
   Private m_nActiveChannel As Integer = 0
   ''' <summary>
   ''' Set only by QueryActiveChannel, which runs after a successful join and during network
   ''' queries. It is 0 until then.
   ''' </summary>
   Public ReadOnly Property ActiveChannel As Integer
      Get
         Return Me.m_nActiveChannel
      End Get
   End Property

   ''' <summary>
   ''' Bit mask of channels available for network access.  Note that bit
   ''' 15 (0x7FFF) is reserved for IEEE operation
   ''' </summary>
   ''' <remarks>Defaulted to a sensible value, but can be over-ridden</remarks>
   Private m_nChannelMask As Integer = 134215680
   ''' <summary>
   ''' Sent to the module as eight hex digits in +WCHMASK during DoInit. PerformErrorRecovery
   ''' replaces it temporarily and then restores it.
   ''' </summary>
   Public Property ChannelMask As Integer
      Get
         Return Me.m_nChannelMask
      End Get
      Set(ByVal value As Integer)
         Me.m_nChannelMask = value
      End Set
   End Property

   ''' <summary>
   ''' Automatic network join at start up rather than explicit join later
   ''' </summary>
   ''' <remarks>Set to NO as its role as End or Coordinator will be attained as needed</remarks>
   '''
   Private m_bAutoNetworkJoin As Boolean = False
   Public Property AutoNetworkJoin As Boolean
      Get
         Return Me.m_bAutoNetworkJoin
      End Get
      Set(ByVal value As Boolean)
         Me.m_bAutoNetworkJoin = value
      End Set
   End Property

   ''' <summary>
   ''' 8-byte unique address of this module
   ''' </summary>
   ''' <remarks>Will be taken from this module if the address has already been configured.</remarks>
   Private m_nExtendedAddress As Long = 0L
   ''' <summary>
   ''' Written to the module with +GSN as 16 hex digits during DoInit when OverwriteExtendedAddress
   ''' is set or the module's own value is invalid. It is written again after a firmware update.
   ''' </summary>
   Public Property ExtendedAddress As Long
      Get
         Return Me.m_nExtendedAddress
      End Get
      Set(ByVal value As Long)
         Me.m_nExtendedAddress = value
      End Set
   End Property

   Public Function IsExtendedAddressValid() As Boolean
      Return IsExtendedAddressValid(Me.ExtendedAddress)
   End Function

   ''' <summary>
   ''' Zero and negative values are invalid. The upper bound is one below Long.MaxValue.
   ''' </summary>
   Public Shared Function IsExtendedAddressValid(ByVal nExtendedAddress As Long) As Boolean
      Return nExtendedAddress > 0L _
       AndAlso nExtendedAddress <= &H7FFFFFFFFFFFFFFEL
   End Function

   ''' <summary>
   ''' Flag to indicate if the 8-byte extended address should be changed by this application
   ''' </summary>
   Private m_bOverwriteExtendedAddress As Boolean = False
   ''' <summary>
   ''' When True, DoInit does not query the module's address and writes ExtendedAddress instead.
   ''' </summary>
   Public Property OverwriteExtendedAddress As Boolean
      Get
         Return Me.m_bOverwriteExtendedAddress
      End Get
      Set(ByVal value As Boolean)
         Me.m_bOverwriteExtendedAddress = value
      End Set
   End Property


   ''' <summary>
   ''' Flag to indicate if no handshaking (e.g. hardware/RTS-CTS, software/XON-XOFF) is
   ''' performed on serial comms
   ''' </summary>
   '''
   Private m_bUseHandshaking As Boolean = False
   ''' <summary>
   ''' Chooses RTS/CTS on the port and +IFC=2,2 at initialisation. With it on, ResetModule waits a
   ''' fixed 10000 ms. With it off, RTS is raised straight after the reset. It is locked once the
   ''' mode leaves UNINITIALISED.
   ''' </summary>
   Public Property UseHandshaking As Boolean
      Get
         Return Me.m_bUseHandshaking
      End Get
      Set(ByVal value As Boolean)
         If Me.CommsMode <> Mode.eMODE_UNINITIALISED Then
            Log.Instance.Err("{0}: Can't modify handshaking once initialised", Me.GetType)
         Else
            Me.m_bUseHandshaking = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' Local address of this module
   ''' </summary>
   ''' <remarks></remarks>
   Private m_nShortAddress As Integer = 0
   Public Property ShortAddress As Integer
      Get
         Return Me.m_nShortAddress
      End Get
      Set(ByVal value As Integer)
         ' The valid range is 0 to 0xFFF7 (65527). An out-of-range value is logged and the
         ' previous value is kept. This also applies to values read back from the module by
         ' QueryShortAddress.
         If value < 0 OrElse value > &HFFF7 Then
            Log.Instance.Err("Invalid short address {0}", value)

         Else
            Me.m_nShortAddress = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' One of the associated children has disassociated.  Must be triggered from
   ''' a message handler.
   ''' </summary>
   ''' <param name="nChildAddr">Address of child not detected</param>
   ''' <remarks></remarks>
   '''
   Public Sub RemoveChild(ByVal nChildAddr As Integer)
      ' Removing an address that is not present does nothing, and no NetworkParamsUpdated event is
      ' raised here.
      SyncLock m_anChildNodes
         m_anChildNodes.Remove(nChildAddr)
      End SyncLock

   End Sub

   ''' <summary>
   ''' Array of the 1 or 2 children at this coordinator
   ''' </summary>
   '''
   Private m_anChildNodes As List(Of Integer) = New List(Of Integer)

   ''' <summary>
   ''' Current number of active child nodes
   ''' </summary>
   ''' <remarks>Threadsafe</remarks>
   ''' 
   Public ReadOnly Property NumChildren As Integer
      Get
         SyncLock m_anChildNodes
            Return Me.m_anChildNodes.Count
         End SyncLock
      End Get
   End Property

   ''' <summary>
   ''' Get child address by its index
   ''' </summary>
   ''' <param name="nIndex">Child index</param>
   ''' <value>Child address</value>
   ''' <returns>Child address (0 if the index was invalid)</returns>
   ''' <remarks>Threadsafe</remarks>
   '''
   Default Public ReadOnly Property ChildAddress(ByVal nIndex As Integer) As Integer
      Get
         SyncLock m_anChildNodes
            ' An invalid index returns 0, which cannot be told apart from a child at short address
            ' 0. The list may also change between reading NumChildren and calling this property.
            If nIndex >= 0 AndAlso nIndex < m_anChildNodes.Count Then
               Return m_anChildNodes.Item(nIndex)
            End If

            Log.Instance.Err("Illegal child index " & nIndex)
            Return 0
         End SyncLock
      End Get
   End Property

   ''' <summary>
   ''' Parent address of this module - only relevant to routers and end-devices
   ''' </summary>
   ''' <remarks></remarks>
   Private m_nParentNode As Integer
   ''' <summary>
   ''' Set by QueryParent, and reset to 0 when that query fails.
   ''' </summary>
   Public ReadOnly Property ParentAddress As Integer
      Get
         Return Me.m_nParentNode
      End Get
   End Property

   ''' <summary>
   ''' Get the size of the maximum data packet that this module can transmit
   ''' </summary>
   ''' <value>Max payload size (bytes)</value>
   '''
   Private Const k_nMaxPacketDataLength As Integer = 84

   ''' <summary>
   ''' The limit is 84 characters. IsOkToSendText rejects anything longer and accepts exactly 84.
   ''' </summary>
   Public Shared ReadOnly Property MaxDataPacketSize As Integer
      Get
         Return k_nMaxPacketDataLength
      End Get
   End Property

#End Region

#Region " Network Parameters Query "

   '''' <summary>
   ''' Initiate a re-check of the network hierarchy state (links & channels, 
   ''' addresses).  All but the SLEEPS parameter is queryable at any time; other
   ''' values (WSTACK etc ) can be acquired by listening out for responses on 
   ''' the wire, sleeps can only be obtained by expecting a response to a 
   ''' non-async command
   ''' </summary>
   ''' <remarks>Only operates if in READY mode</remarks>
   '''
   Public Sub QueryNetworkParams()
      ' Mode is checked only when the query is queued. SendCommand checks it again for each
      ' command the thread sends. The result arrives only through NetworkParamsUpdated or the log.
      If Me.CommsMode = Mode.eMODE_READY Then
         ThreadPool.QueueUserWorkItem(AddressOf Me.NetworkParamsThread, Nothing)
      Else
         Log.Instance.Err("Cannot execute query if not READY (mode {0})", Me.CommsMode)
      End If

   End Sub

   ''' <summary>
   ''' Query the signal quality of one of the child nodes.  Only works if
   ''' the child node is connected to the network (via a link at any level)
   ''' </summary>
   ''' <param name="nAddr">Address of the node to test</param>
   ''' <remarks></remarks>
   '''
   Public Sub QuerySignalQuality(ByVal nAddr As Integer)
      If Me.CommsMode = Mode.eMODE_READY Then
         ' The address is boxed as the thread state, and SignalQualityThread converts it back with
         ' CInt.
         ThreadPool.QueueUserWorkItem(AddressOf Me.SignalQualityThread, nAddr)
      Else
         Log.Instance.Err("Cannot execute query if not READY (mode {0})", Me.CommsMode)
      End If

   End Sub

   ''' <summary>
   ''' Initiate a get version operation on the Zigbit module
   ''' </summary>
   '''
   Public Sub QueryVersion()
      If Me.CommsMode = Mode.eMODE_READY Then
         ' The result arrives through VersionChecked, or only as a log entry on failure.
         ThreadPool.QueueUserWorkItem(AddressOf Me.VersionThread, Nothing)
      Else
         Log.Instance.Err("Cannot execute query if not READY (mode {0})", Me.CommsMode)
      End If

   End Sub

#End Region

#Region " Core module processing (send command) "

#Region " Send Command "

   ' Lines of response data received for the current command
   Private m_astrResponse As List(Of String) = New List(Of String)
   ' Received data not yet split into lines
   Private m_strDataReceived As String = String.Empty
   ''' <summary>
   ''' Held for a whole command exchange, including the wait for its response, so only one command
   ''' is ever in flight.
   ''' </summary>
   Private m_clsCommandLock As Object = New Object
   ''' <summary>
   ''' Guards m_astrResponse between the serial receive thread, which fills it, and ProcessResponse,
   ''' which reads and clears it.
   ''' </summary>
   Private m_clsResponseDataLock As Object = New Object
   ''' <summary>
   ''' Guards m_strDataReceived, which keeps any incomplete last line between receive events.
   ''' </summary>
   Private m_clsDataReceivedLock As Object = New Object
   ''' <summary>
   ''' Set by ParseResponseData on an OK or ERROR line, and reset by SendCommand before each write.
   ''' </summary>
   Private m_clsResponseReceived As ManualResetEvent = New ManualResetEvent(False)

   ' Time for timeout.  Large enough to handle delay while waiting for responses
   ' from network (initialisation).  Would think that 30 seconds would be long enough
   ' to send but appears to be an issue in practice
   Private Const k_nLongTimeout_ms As Integer = 30000
   ' Time for ACK or tx FREE
   Private Const k_nShortTimeout_ms As Integer = 4000
   ' Time to wait after module reset before using it again
   Private Const k_nWaitAfterModuleReset_ms As Integer = 10000

   ''' <summary>
   ''' Send a initialisation/no-response command to the Zigbit module
   ''' </summary>
   ''' <param name="strCommand">Command to send</param>
   ''' <remarks>Command validity checked using response timeout</remarks>
   '''
   Protected Function SendCommand(ByVal strCommand As String, _
                                  ByVal nResponseTimeout_ms As Integer) As SendStatus
      ' An empty marker means any reply ending in OK counts as success.
      Return Me.SendCommand(strCommand, nResponseTimeout_ms, String.Empty, String.Empty)

   End Function

   ''' <summary>
   ''' Send a command to the Zigbit module, expecting an 'OK' response
   ''' </summary>
   ''' <param name="strCommand">Command to sen</param>
   ''' <param name="nResponseTimeout_ms">Timeout for response reception</param>
   ''' <param name="strRespMarker">Marker for returned values data prefix</param>
   ''' <param name="rstrRespData">Data returned</param>
   ''' <returns></returns>
   Protected Function SendCommand(ByVal strCommand As String, _
                                  ByVal nResponseTimeout_ms As Integer, _
                                  ByVal strRespMarker As String, ByRef rstrRespData As String) As SendStatus
      Dim eSendStatus As SendStatus

      ' A second caller blocks here for up to the first caller's whole timeout. Only READY,
      ' INITIALISING and SHUTDOWN are accepted; ERROR and UNINITIALISED are refused.
      SyncLock m_clsCommandLock
         ' Only allow command to be sent if initialised or initialising (but only the start
         ' of initialisation)
         ' Answer originally (im, sn, bn, sl, etc) can be returned by router/end device before
         ' coordinator has initialised.  Note that the HANDSHAKE_CONF prevents this issue
         ' if handshaking is used
         If Me.CommsMode = Mode.eMODE_READY _
         OrElse Me.CommsMode = Mode.eMODE_INITIALISING _
         OrElse Me.CommsMode = Mode.eMODE_SHUTDOWN Then
            Dim eSavedMode As Mode
            Dim strATCmd As String

            ' Get the current mode and set to awaiting response mode
            eSavedMode = Me.CommsMode
            ' AWAITING_RESPONSE is the only mode in which ZigBeeDataReceived collects lines into
            ' the response buffer. The saved mode is always put back in Finally, even after an
            ' exception.
            Me.CommsMode = Mode.eMODE_AWAITING_RESPONSE

            ' Prepend the AT sign
            strATCmd = String.Format("AT{0}", strCommand)
            Log.Instance.Comms("Tx: {0}", ATFormat(strATCmd))

            ' Cleared before writing so a signal left over from an earlier exchange cannot end
            ' this wait early.
            m_clsResponseReceived.Reset()
            Try
               ' NB On timeout scenario below data takes about 150ms to send
               m_comZigBee.Write(strATCmd & Chr(13) & Chr(10))

               ' The wait ends on either OK or ERROR. ProcessResponse then requires the last line
               ' to be OK, so an ERROR reply becomes eERROR.
               If m_clsResponseReceived.WaitOne(nResponseTimeout_ms) = True Then
                  If Me.ProcessResponse(strCommand, nResponseTimeout_ms, strRespMarker, rstrRespData) Then
                     eSendStatus = SendStatus.eOK
                  Else
                     eSendStatus = SendStatus.eERROR
                  End If
               Else
                  ' Empty-command timeouts are expected while the module boots, because
                  ' ResetModule and DoFirmwareUpdate poll with a bare AT, so they are not logged.
                  If String.IsNullOrEmpty(strCommand) = False Then
                     ' No empty command was sent, so an event probably occured to cause it
                     Me.LogCmdError(strCommand, strRespMarker, nResponseTimeout_ms, _
                                    "Timed out waiting on response to command")
                  End If
                  eSendStatus = SendStatus.eTIMEOUT
               End If
            Catch clsExc As Exception
               ' If port is closed when evented it probably wasn't setup correctly, but don't 
               ' want to go into loop where the same thing fails repeatedly
               ' likewise if another command is in progress.  If this occurs though it indicates
               ' an overrun which we want to know about
               Me.LogCmdError(strCommand, strRespMarker, nResponseTimeout_ms, _
                              "Failed to write to serial port", clsExc)
               eSendStatus = SendStatus.eERROR

            Finally
               ' For initialisation commands set back to initialising; all others expect
               ' to be ready
               Me.CommsMode = eSavedMode
               ' A reply left by a timeout or failed write must not answer the next command
               SyncLock m_clsResponseDataLock
                  m_astrResponse.Clear()
               End SyncLock

            End Try
         Else
            ' Refused commands never touch the port and return eERROR.
            Me.LogCmdError(strCommand, strRespMarker, nResponseTimeout_ms, _
                           "Cannot send command if not READY")
            eSendStatus = SendStatus.eERROR
         End If

      End SyncLock

      Return eSendStatus

   End Function

#End Region

#End Region

#Region " Support Functions (Init/Shutdown etc) "

#Region " Firmware Update "

   ' Byte sequences exchanged with the module during a firmware update
   Private ReadOnly k_abyFwUpdateHandshakeReq As Byte() = {178, 165, 101, 75}
   Private ReadOnly k_abyFwUpdateHandshakeConf As Byte() = {105, 211, 210, 38}
   Private ReadOnly k_abyFwUpdateAck As Byte() = {77, 90, 154, 180}
   Private ReadOnly k_abyFwUpdateNack As Byte() = {45, 89, 90, 178}

   ''' <summary>
   ''' While True, ZigBeeDataReceived hands incoming bytes to ProcessFwUpdateResponse instead of
   ''' splitting them into text lines.
   ''' </summary>
   Private m_bExecutingFwUpdate As Boolean = False
   ''' <summary>
   ''' These three events are set on the serial receive thread by ProcessFwUpdateResponse and waited
   ''' on by DoFirmwareUpdate.
   ''' </summary>
   Private m_clsHandshakeConfRcvd As ManualResetEvent = New ManualResetEvent(False)
   Private m_clsAckRcvd As ManualResetEvent = New ManualResetEvent(False)
   Private m_clsNackRcvd As ManualResetEvent = New ManualResetEvent(False)
   ''' <summary>
   ''' Holds raw bytes received during the update. Matched sequences are removed, and the list is
   ''' cleared before each record is sent.
   ''' </summary>
   Private m_abyFwUpdateResponseData As List(Of Byte) = New List(Of Byte)

   Private ReadOnly Property HandshakeReq As Byte()
      Get
         Return k_abyFwUpdateHandshakeReq
      End Get
   End Property

   Private ReadOnly Property HandshakeConf As Byte()
      Get
         Return k_abyFwUpdateHandshakeConf
      End Get
   End Property

   Private ReadOnly Property UpdateAck As Byte()
      Get
         Return k_abyFwUpdateAck
      End Get
   End Property

   Private ReadOnly Property UpdateNack As Byte()
      Get
         Return k_abyFwUpdateNack
      End Get
   End Property

   ''' <summary>
   ''' With a 200 ms poll per request, this allows about 150 handshake requests (30000 / 200).
   ''' </summary>
   Private Const k_nMaxWaitHandshakeConf_ms As Integer = 30000

   Private ReadOnly Property MaxWaitHandshakeConf As Integer
      Get
         Return k_nMaxWaitHandshakeConf_ms
      End Get
   End Property

   ''' <summary>
   ''' Also used as the poll interval in Shutdown's wait loop.
   ''' </summary>
   Private Const k_nFwUpdateResponsePollInterval_ms As Integer = 200

   Private ReadOnly Property FwUpdateResponsePollInterval As Integer
      Get
         Return k_nFwUpdateResponsePollInterval_ms
      End Get
   End Property

   Private Property IsExecutingFwUpdate As Boolean
      Get
         Return m_bExecutingFwUpdate
      End Get

      Set(ByVal bValue As Boolean)
         m_bExecutingFwUpdate = bValue
      End Set

   End Property

   ''' <summary>
   ''' The steps run in order: turn flow control off if used, parse the SREC file, switch to raw
   ''' byte handling, reset the module, handshake, then send each record and wait for its ACK. Any
   ''' failure throws and is caught as eFAILED, and the restore steps below still run.
   ''' </summary>
   Private Sub DoFirmwareUpdate(ByVal clsThreadData As Object)
      Dim eCompletionStatus As FirmwareUpdateCompletion
      Dim alstlstbySRECRecord As List(Of List(Of Byte))

      Try
         ' Tune the serial port for firmware update.  Need to set handshaking
         ' on (for one way) or off (for other way).  This then disables further 
         ' string sends, so need to turn handshaking back on again when the 
         ' flag is toggled
         If Me.UseHandshaking Then
            ' Must be sent while the port still uses handshaking, because the port is rebuilt
            ' without it straight after.
            If Me.SendCommand("+IFC=0,0", k_nShortTimeout_ms) <> SendStatus.eOK Then
               Throw New ApplicationException("Failed to turn off flow control")

            ElseIf Not Me.ResetPort(Handshake.None) Then
               Throw New ApplicationException("Failed to reset port")
            End If
         End If

         ' Parse the file into binary chunks per record
         alstlstbySRECRecord = SRECFile.ParseBinaryData(TryCast(clsThreadData, String))
         ' A parse failure throws before IsExecutingFwUpdate is set, so incoming data is still
         ' parsed as text lines.
         If alstlstbySRECRecord Is Nothing Then
            Throw New ApplicationException("Failed to parse SREC file")

         Else
            ' Switched on, and all three events cleared, before the reset. Bytes the module sends
            ' after the reset then go to the byte matcher, and no stale signal is seen.
            Me.IsExecutingFwUpdate = True
            ' If the module is doing this to itself then tell user to do the update
            ' from somewhere else, as the module will be reset
            ' The master will initiate the update time by putting the ZigBit module
            ' into reset.  Explicitly reset all flags
            m_clsHandshakeConfRcvd.Reset()
            m_clsAckRcvd.Reset()
            m_clsNackRcvd.Reset()
            m_abyFwUpdateResponseData.Clear()

            ' DoResetModule sets ERROR itself on failure. Handshake requests start right after the
            ' reset pulse.
            If Not Me.DoResetModule() Then
               Throw New ApplicationException("Failed to reset module")

            Else
               ' PC continuously sends out HANDSHAKE_REQ until the HANDSHAKE_CONF 
               ' sequence has been received or the max time has expired.
               ' From this point all outgoing comms will be handled by this controlling
               ' thread, as there is no other source of outgoing packets (input sink
               ' node data is all (currently) sent in response to broadcasts, so 
               ' in this state the broadcast packets will backup and be ignored)
               ' The incoming data is handled separately in an EVENTED method
               Dim swTimeout As Stopwatch

               ' Send out handshake requests for a defined period
               swTimeout = New Stopwatch
               swTimeout.Start()
               Do Until swTimeout.ElapsedMilliseconds >= Me.MaxWaitHandshakeConf
                  ' Send out a handshake request
                  m_comZigBee.Write(Me.HandshakeReq, 0, Me.HandshakeReq.Length)
                  ' Each request is followed by a wait of up to 200 ms for the confirmation.
                  If m_clsHandshakeConfRcvd.WaitOne(Me.FwUpdateResponsePollInterval) Then
                     Exit Do
                  End If
               Loop
               swTimeout.Stop()

               ' If a handshake response not received then give up
               If Not m_clsHandshakeConfRcvd.WaitOne(0) Then
                  Throw New ApplicationException("Failed to receive HANDSHAKE_CONF")
               End If

               ' Now loop around sending each record until done
               Dim abyRecordBytes As Byte()

               For nRecordIdx As Integer = 0 To alstlstbySRECRecord.Count - 1
                  ' Leftover bytes from the previous record's exchange are dropped before the next
                  ' record is written.
                  m_abyFwUpdateResponseData.Clear()
                  abyRecordBytes = alstlstbySRECRecord(nRecordIdx).ToArray
                  m_comZigBee.Write(abyRecordBytes, 0, abyRecordBytes.Length)
                  Log.Instance.Comms("{0}: Sending SREC record {1}", _
                                     Me.GetType, nRecordIdx + 1)

                  ' Wait for ACK or NACK
                  swTimeout.Reset()
                  swTimeout.Start()
                  ' Each record may take up to 30000 ms to be acknowledged, checked every 200 ms.
                  ' A NACK aborts the whole update; no record is resent.
                  Do Until swTimeout.ElapsedMilliseconds >= k_nLongTimeout_ms
                     If m_clsAckRcvd.WaitOne(0) Then
                        Exit Do
                     ElseIf m_clsNackRcvd.WaitOne(0) Then
                        Throw New ApplicationException("NACK received")
                     End If
                     Thread.Sleep(Me.FwUpdateResponsePollInterval)
                  Loop

                  ' Check for timeout
                  swTimeout.Stop()
                  ' The ACK is checked once more after the loop, so one arriving at the very end
                  ' of the wait still counts.
                  If Not m_clsAckRcvd.WaitOne(0) Then
                     Throw New ApplicationException("Timeout waiting on ACK")
                  End If

                  ' Reset for the next event and let user know how the process is going
                  m_clsAckRcvd.Reset()

                  ' The percentage uses the index before this record. For example, 3 records
                  ' report 0, 33 and 67, and the end is marked only by FirmwareUpdateComplete.
                  RaiseEvent FirmwareUpdateProgress(Me, _
                                                    New FirmwareUpdateProgressEventArgs( _
                                                        CInt(CDbl(nRecordIdx) / _
                                                             CDbl(alstlstbySRECRecord.Count) * 100)))
               Next

               ' If all OK send confirmation to the flash core to reset the module
               eCompletionStatus = FirmwareUpdateCompletion.eCOMPLETE

            End If
         End If

      Catch ex As Exception
         Log.Instance.Err(ex, "{0}: Failed to update firmware", Me.GetType)
         eCompletionStatus = FirmwareUpdateCompletion.eFAILED

      End Try
      ' Cleared before the AT commands below so their replies go back through the text line
      ' parser.
      Me.IsExecutingFwUpdate = False

      ' Return back to normal operating mode (unless a timeout prevented
      ' communication to the Zigbit ever occured
      If Me.CommsMode <> Mode.eMODE_ERROR Then

         ' Wait until module finished processing commands
         While Me.SendCommand("", k_nShortTimeout_ms) = SendStatus.eTIMEOUT
            ' The mode is still INITIALISING from UpdateFirmware, which SendCommand accepts.
            ' Unlike ResetModule, this wait has no overall limit; it ends on OK or ERROR.
            Log.Instance.Comms("Waiting...")
            Thread.Sleep(100)
         End While

         ' Turn flow control back on if requested.
         If Me.UseHandshaking Then
            ' Response should then come back in SendCommand
            Me.SendCommand("+IFC=2,2", k_nShortTimeout_ms)
            ' Re-initialise the port to correct settings
            Me.ResetPort(Handshake.RequestToSend)
         End If

         ' Reset the network address after a firmware update as this will be lost
         If Me.IsExtendedAddressValid Then
            ' The saved ExtendedAddress is written back as 16 hex digits.
            Me.SendCommand(String.Format(CultureInfo.InvariantCulture, _
                                         "+GSN={0:X16}", Me.ExtendedAddress), _
                           k_nShortTimeout_ms)
         End If

      End If

      ' Notify whether the firmware update was successful
      RaiseEvent FirmwareUpdateComplete(Me, New FirmwareUpdateCompletionEventArgs(eCompletionStatus))

      ' Return to normal operating mode.  Module should be reset
      If Me.CommsMode <> Mode.eMODE_ERROR Then
         ' Only now does the mode return to READY. ERROR set by a failed reset or port rebuild is
         ' kept.
         Me.CommsMode = Mode.eMODE_READY

      End If

   End Sub

   ''' <summary>
   ''' Disposes the old port, then builds and opens a new one at 38400 baud, 8 data bits, no parity,
   ''' one stop bit, ASCII. Any failure sets ERROR and returns False.
   ''' </summary>
   Private Function ResetPort(ByVal eHandshaking As Handshake) As Boolean
      Dim bSuccess As Boolean

      Try
         ' Clean up existing port if it exists
         DisposeUtility.SafeDispose(m_comZigBee)

         ' Create the new serial port driver with correct settings.  Leave it closed
         ' as  this module will be sending data directly down the port without any
         ' handshaking so the it needs to be clear of other comms during the
         ' process.  For smoothing the data wrte pipe all data out via the stream
         m_comZigBee = New SerialPort
         m_comZigBee.BaudRate = 38400
         m_comZigBee.DataBits = 8
         m_comZigBee.DiscardNull = False
         m_comZigBee.DtrEnable = False
         m_comZigBee.Encoding = System.Text.Encoding.ASCII
         m_comZigBee.Handshake = eHandshaking
         ' ZigBeeDataReceived splits input on CR. The LF that follows is removed by TrimStart on
         ' the next line; for example, "OK\r\n+X\r" yields "OK" and then "+X".
         m_comZigBee.NewLine = Chr(13)
         m_comZigBee.Parity = Parity.None
         m_comZigBee.PortName = Me.PortName
         m_comZigBee.ReadBufferSize = 128
         m_comZigBee.ReadTimeout = 500
         ' DataReceived can fire for any small batch of bytes, so partial lines are normal and are
         ' kept in m_strDataReceived.
         m_comZigBee.ReceivedBytesThreshold = 1
         ' RTS starts low. ResetModule raises it after the reset in non-handshaking mode.
         m_comZigBee.RtsEnable = False
         m_comZigBee.StopBits = StopBits.One

         ' Open the port, set its state and register for notifications
         ' so that this can be used to receive updates
         m_comZigBee.Open()
         ' The handler is attached to each new port instance, after Open succeeds.
         AddHandler m_comZigBee.DataReceived, AddressOf Me.ZigBeeDataReceived
         m_comZigBee.BreakState = False

         ' Return the status of the comms port
         bSuccess = m_comZigBee.IsOpen

      Catch ex As Exception
         Log.Instance.Err(ex, "{0}: Failed to reset port", Me.GetType)
         bSuccess = False

      End Try

      If Not bSuccess Then
         Log.Instance.Err("{0}: Failed to reset port", Me.GetType)
         Me.CommsMode = Mode.eMODE_ERROR
      End If

      Return bSuccess

   End Function
#End Region

   Private Sub ReadAvailablePortData(ByVal abyPortData As List(Of Byte))
      Dim nNumBytesRecd As Integer
      Dim abyBuf As Byte()

      While m_comZigBee.BytesToRead > 0
         ' Bytes to read should decrement if a failed read is attempted, 
         ' but just to make sure hold a local variable holding the number
         ' of bytes left to read
         nNumBytesRecd = m_comZigBee.BytesToRead
         ReDim abyBuf(nNumBytesRecd - 1)

         ' A read from the port stream returns the actual number of bytes
         ' read, but it appears that it returns immediately with fewer results
         ' than requested.  If this were not the case then only one read
         ' would be needed, but in this case must keep reading until data
         ' is exhausted
         While nNumBytesRecd > 0
            ' Read may return fewer bytes than asked for. For example, with 10 reported, a first
            ' read of 6 leads to a second read of 4 at offset 6.
            nNumBytesRecd -= m_comZigBee.Read( _
                              abyBuf, (abyBuf.Length - nNumBytesRecd), nNumBytesRecd)
         End While

         ' Add data to the list
         abyPortData.AddRange(abyBuf)
      End While

   End Sub

   ''' <summary>
   ''' Same draining pattern as the byte version, but decoded through the port's ASCII encoding.
   ''' </summary>
   Private Function ReadAvailablePortData() As String
      Dim strBuilder As New Text.StringBuilder
      Dim nNumBytesRecd As Integer
      Dim achBuf As Char()

      While m_comZigBee.BytesToRead > 0
         ' Bytes to read should decrement if a failed read is attempted, 
         ' but just to make sure hold a local variable holding the number
         ' of bytes left to read
         nNumBytesRecd = m_comZigBee.BytesToRead
         ReDim achBuf(nNumBytesRecd - 1)

         ' A read from the port stream returns the actual number of bytes
         ' read, but it appears that it returns immediately with fewer results
         ' than requested.  If this were not the case then only one read
         ' would be needed, but in this case must keep reading until data
         ' is exhausted
         While nNumBytesRecd > 0
            nNumBytesRecd -= m_comZigBee.Read( _
                              achBuf, (achBuf.Length - nNumBytesRecd), nNumBytesRecd)
         End While

         ' Add data to the list
         strBuilder.Append(achBuf)
      End While

      Return strBuilder.ToString

   End Function

   ''' <summary>
   ''' Runs on the serial receive thread. Only the first of handshake confirmation, ACK or NACK
   ''' found is signalled per call, checked in that order. Exceptions are logged and not passed on.
   ''' </summary>
   Private Sub ProcessFwUpdateResponse()
      Try
         Me.ReadAvailablePortData(m_abyFwUpdateResponseData)
         Log.Instance.Comms("{0}: Data received during fw update = {1}", _
            Me.GetType, BitConverter.ToString(m_abyFwUpdateResponseData.ToArray))
         ' Find out what we got
         If Me.CheckForByteSeq(Me.HandshakeConf) Then
            m_clsHandshakeConfRcvd.Set()

         ElseIf Me.CheckForByteSeq(Me.UpdateAck) Then
            m_clsAckRcvd.Set()

         ElseIf Me.CheckForByteSeq(Me.UpdateNack) Then
            m_clsNackRcvd.Set()

         End If

      Catch ex As Exception
         Log.Instance.Err(ex, "{0}: Error processing firmware update response", _
                          Me.GetType)

      End Try

   End Sub

   ''' <summary>
   ''' Check if the specified byte sequence is present in the byte list, and
   ''' remove the sequence from the list if this is the case
   ''' </summary>
   ''' <param name="abySeq">Byte sequence to be checked for</param>
   ''' <returns>TRUE if the sequence is present</returns>
   '''
   Private Function CheckForByteSeq(ByVal abySeq As ICollection(Of Byte)) As Boolean
      Dim bByteSeqFound As Boolean = False

      ' No point in checking for a byte sequence if it is longer than
      ' the byte array
      If m_abyFwUpdateResponseData.Count >= abySeq.Count Then
         Dim nCandidatePos As Integer
         Dim nSeqIdx As Integer = 0

         ' Scan through the byte list looking for the byte sequence
         For nCandidatePos = 0 To m_abyFwUpdateResponseData.Count - 1
            If abySeq(nSeqIdx) = m_abyFwUpdateResponseData(nCandidatePos) Then
               nSeqIdx += 1
               If nSeqIdx = abySeq.Count Then
                  bByteSeqFound = True
                  Exit For
               End If

            Else
               ' The byte that broke a partial match may start the sequence afresh
               nSeqIdx = If(abySeq(0) = m_abyFwUpdateResponseData(nCandidatePos), 1, 0)

            End If
         Next nCandidatePos

         ' Clear out the seen byte sequence data
         If bByteSeqFound Then
            ' Removes the matched bytes only. For example, a 4-byte sequence ending at index 5
            ' removes indices 2 to 5.
            m_abyFwUpdateResponseData.RemoveRange(nCandidatePos + 1 - abySeq.Count, abySeq.Count)
         End If
      End If

      Return bByteSeqFound

   End Function

   ' GPIO pin driving the module's reset line
   Private Const k_nZigbitResetGpioPin As Integer = 38
   Private Const k_nZigbitResetGpioDir As Integer = 1

   ''' <summary>
   ''' Hardware RESET - delay to allow device time to respond to reset
   ''' </summary>
   ''' <remarks></remarks>
   ''' <returns>OK/fail flag</returns>
   '''
   Private Function DoResetModule() As Boolean
      ' On Windows CE this drives the reset GPIO: writes 1, waits 100 ms, then writes 0. Elsewhere
      ' it does nothing and reports success. Any failure sets ERROR.
      Dim bSuccess As Boolean = False

      ' Ignore this request if not running on actual termninal platform
      If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
         Dim nErr As Integer
         Dim nGPIOAddr As Integer

         ' Open the GPIO port for writing (GENERIC_WRITE, OPEN_EXISTING,
         ' FILE_ATTRIBUTE_NORMAL) and write to the device
         Dim hFile As IntPtr = W32API.CreateFile( _
            "GPI1:", &H40000000, 0, _
            IntPtr.Zero, 3, &H80, IntPtr.Zero)
         ' The error is read straight after CreateFile, before any other call can overwrite it.
         nErr = Marshal.GetLastWin32Error

         ' -1 is INVALID_HANDLE_VALUE.
         If hFile.ToInt32 = -1 Then
            Log.Instance.Err("Error {0:X} opening GPIO driver", nErr)
         Else
            ' Seek (relative to the current position) to the reset pin
            nGPIOAddr = W32API.SetFilePointer(hFile, (&H8000 Or Device.k_nZigbitResetGpioPin), IntPtr.Zero, 1)
            ' The seek result is only logged; the writes go ahead whatever it returns.
            Log.Instance.Comms("GPIO{0} seek returns {1:X}", Device.k_nZigbitResetGpioPin, nGPIOAddr)

            ' Write the device reset bit high; by default the GPIO will be in write mode.
            ' Wait 100ms then write low to enable the ZigBit module to start
            Dim nWriteCount As Integer = 0
            Dim abyOutputData As Byte() = {1}

            If W32API.WriteFile(hFile, abyOutputData, abyOutputData.GetLength(0), _
                                nWriteCount, IntPtr.Zero) Then
               ' The reset line is held high for 100 ms before being released.
               Thread.Sleep(100)
               abyOutputData(0) = 0

               If W32API.WriteFile(hFile, abyOutputData, abyOutputData.GetLength(0), _
                                   nWriteCount, IntPtr.Zero) Then
                  ' Port and pin opened and written with expected results
                  bSuccess = True

               Else
                  nErr = Marshal.GetLastWin32Error
                  Log.Instance.Err("Error {0:X} writing 0 to GPIO", nErr)

               End If
            Else
               nErr = Marshal.GetLastWin32Error
               Log.Instance.Err("Error {0:X} writing 1 to GPIO", nErr)

            End If

            ' The handle is closed whether or not the writes succeeded.
            W32API.CloseHandle(hFile)
         End If

      Else
         ' Do nothing for non-terminal platforms
         bSuccess = True
         Log.Instance.Comms("ResetModule does nothing on platform {0}", _
                            System.Environment.OSVersion.Platform)

      End If

      If Not bSuccess Then
         Log.Instance.Err("Failed to reset Zigbit module")
         Me.CommsMode = Mode.eMODE_ERROR
      End If

      Return bSuccess

   End Function

   ''' <summary>
   ''' Examine the accumulated list of response data, seeking for an output value
   ''' associated with the command made and an OK.  Clear out any received data at
   ''' the end
   ''' </summary>
   ''' <param name="strCommand">AT command message string</param>
   ''' <param name="nResponseTimeout_ms">Time out parameter</param>
   ''' <param name="strRespMarker">Marker to find in embedded return values (or
   ''' null if we are only looking for OK)</param>
   ''' <param name="rstrRespData">Contents of response after marker if one
   ''' is specified</param>
   ''' <returns>TRUE if response with OK received and parsed as expected, FALSE
   ''' if any timeout/parse fails</returns>
   Private Function ProcessResponse(ByVal strCommand As String, _
                                    ByVal nResponseTimeout_ms As Integer, _
                                    ByVal strRespMarker As String, ByRef rstrRespData As String) As Boolean
      ' Runs only after the response event was set, under the response lock. The buffer is cleared
      ' at the end whatever the outcome, so a reply can be examined only once.
      Dim bValidResponse As Boolean = False
      Dim nNumResponses As Integer

      ' If comms and response list have been set up then check for a reponse
      ' from the originating command.  NB If the command was EMPTY then an OK
      ' after a TIMEOUT liekly means that a stray response of some sort came in 
      ' on the port and this could have been checked for here
      ' Lock the response array until all lines have been processed and deleted
      SyncLock m_clsResponseDataLock
         ' Success needs the last buffered line to be exactly OK after trimming; a final ERROR
         ' fails.
         nNumResponses = m_astrResponse.Count

         ' Note that output values may not necessarily be received before the OK
         If nNumResponses > 0 AndAlso m_astrResponse(nNumResponses - 1).Trim = "OK" Then
            If String.IsNullOrEmpty(strRespMarker) Then
               ' If no response marker was specified then anything with an OK
               ' result is valid
               bValidResponse = True

            Else
               ' If we were expecting output value(s) then first of all
               ' need to locate the value embedded in the response, which
               ' may be spread over multiple lines
               Dim bMarkerFound As Boolean = False
               Dim nDataIdx As Integer

               ' The marker is searched only in the lines before the final OK, case-insensitively,
               ' and the first match wins. Later lines are appended without a separator; for
               ' example, "+GMR:ab", "cd", "OK" with marker "+GMR:" gives "abcd".
               For nDataIdx = 0 To nNumResponses - 2
                  If bMarkerFound = False Then
                     ' Find the line with the response in it
                     If m_astrResponse(nDataIdx).StartsWith(strRespMarker, StringComparison.OrdinalIgnoreCase) Then
                        ' Extract the entire value from the returned data, even if
                        ' it is spread over multiple lines
                        rstrRespData = m_astrResponse(nDataIdx).Substring(strRespMarker.Length)
                        Log.Instance.Comms("Returned value = {0}", rstrRespData)

                        bValidResponse = True
                        bMarkerFound = True
                     End If
                  Else
                     ' We have already found the start of the response, so just concatenate
                     ' any lines following it
                     rstrRespData = String.Concat(rstrRespData, m_astrResponse(nDataIdx))
                  End If
               Next

               ' Any OK with no response marker
               If Not bValidResponse Then
                  ' When a marker was expected, an OK without it counts as failure.
                  Me.LogCmdError(strCommand, strRespMarker, nResponseTimeout_ms, _
                                 "Couldn't find response marker for command")
               End If
            End If
         Else
            Me.LogCmdError(strCommand, strRespMarker, nResponseTimeout_ms, _
                           "Invalid/Error response")
         End If

         ' After processing the response, clear out the data
         m_astrResponse.Clear()

      End SyncLock

      Return bValidResponse

   End Function

   ''' <summary>
   ''' Log last AT+ command
   ''' </summary>
   ''' <param name="strCmd">AT+ command string</param>
   ''' <param name="strRespMarker">Response marker (string in response for checking)</param>
   ''' <param name="nTimeout">Command timeout (ms)</param>
   ''' <param name="strErrMsg">Error message</param>
   ''' <param name="clsExc">Optional exception to log</param>
   ''' <remarks>Output is:-
   ''' Error msg
   ''' Command sent
   ''' Response marker
   ''' Timeout used
   ''' Current response buffer contents
   ''' Current fw update response buffer contents</remarks>
   '''
   Private Sub LogCmdError(ByVal strCmd As String, ByVal strRespMarker As String, _
                           ByVal nTimeout As Integer, _
                           ByVal strErrMsg As String, _
                           Optional ByVal clsExc As Exception = Nothing)
      Dim strLogMsg As System.Text.StringBuilder = New System.Text.StringBuilder

      strLogMsg.AppendLine(String.Concat(Me.GetType.ToString(), ": ", strErrMsg))
      ' An empty command is logged as "Command: AT".
      strLogMsg.AppendLine(String.Concat("Command: AT", ATFormat(strCmd)))

      If String.IsNullOrEmpty(strRespMarker) Then
         strRespMarker = "null"
      End If
      strLogMsg.AppendLine(String.Concat("Response Marker:", strRespMarker, _
                                         ", Timeout:", nTimeout.ToString))

      strLogMsg.AppendLine("Command Response Buffer:")
      SyncLock m_clsResponseDataLock
         If m_astrResponse.Count > 0 Then
            For Each strLine As String In m_astrResponse
               strLogMsg.AppendLine(strLine)
            Next
         Else
            strLogMsg.AppendLine("empty")
         End If
      End SyncLock

      strLogMsg.AppendLine("Fw Update Response Buffer:")
      If m_abyFwUpdateResponseData.Count > 0 Then
         strLogMsg.AppendLine(BitConverter.ToString(m_abyFwUpdateResponseData.ToArray))
      Else
         strLogMsg.AppendLine("empty")
      End If

      If clsExc Is Nothing Then
         Log.Instance.Err(strLogMsg.ToString)
      Else
         Log.Instance.Err(clsExc, strLogMsg.ToString)
      End If

   End Sub

   Private Function QueryNetworkID() As Boolean
      Dim bOK As Boolean = False
      Dim strPANID As String = String.Empty

      If Me.QuerySimpleCommand("+WPANID", strPANID) Then
         ' The reply is read as hex. A reply that is not hex makes CLng throw, and
         ' NetworkParamsThread catches and logs it.
         Me.NetworkID = CLng("&H" & strPANID)
         bOK = True
      End If

      Return bOK

   End Function

   Private Function QueryExtendedAddress() As Boolean
      Dim bOK As Boolean = False
      Dim strExtAddr As String = String.Empty

      If Me.QuerySimpleCommand("+GSN", strExtAddr) Then
         Me.ExtendedAddress = CLng("&H" & strExtAddr)
         bOK = True
      End If

      Return bOK

   End Function

   Private Function QueryShortAddress() As Boolean
      Dim bOK As Boolean = False
      Dim strShortAddr As String = String.Empty

      If Me.QuerySimpleCommand("+WSRC", strShortAddr) Then
         ' A reply above FFFF makes CUShort throw. A value above FFF7 is rejected by the
         ' ShortAddress setter and the old value stays.
         Me.ShortAddress = CUShort("&H" & strShortAddr)
         bOK = True
      End If

      Return bOK

   End Function

   Private Function QueryActiveChannel() As Boolean
      Dim bOK As Boolean = False
      Dim strActiveChan As String = String.Empty

      If Me.QuerySimpleCommand("+WCHAN", strActiveChan) Then
         ' The reply is read as hex; for example, "1A" gives channel 26.
         m_nActiveChannel = CInt("&H" & strActiveChan)
         bOK = True
      End If

      Return bOK

   End Function

   Private Function QueryCommsRole() As Boolean
      Dim bOK As Boolean = False
      Dim strRole As String = String.Empty

      If Me.QuerySimpleCommand("+WROLE", strRole) Then
         ' A reply of 0, 1 or 2 maps through RoleID. Anything else gives eROLE_UNASSIGNED.
         Select Case CInt("&H" & strRole)
            Case RoleID.eID_COORDINATOR
               m_eRole = Role.eROLE_COORDINATOR
            Case RoleID.eID_ROUTER
               m_eRole = Role.eROLE_ROUTER
            Case RoleID.eID_END
               m_eRole = Role.eROLE_END
            Case Else
               m_eRole = Role.eROLE_UNASSIGNED
         End Select
         bOK = True
      End If

      Return bOK

   End Function

   Private Function QueryChildren() As Boolean
      Dim bOK As Boolean = False
      Dim strChildNodes As String = String.Empty

      ' AT+WCHILDREN: XXXX,...,XXXX
      If Me.QuerySimpleCommand("+WCHILDREN", strChildNodes) Then
         Dim astrChildAddr As String()
         Dim nNumChildren As Integer

         ' Break the string into its constituent parts, delimited by comma,
         ' discarding empty lines in the list
            astrChildAddr = strChildNodes.Split(","c) _
                 .Where(Function(strLine) strLine.Length > 0) _
                 .ToArray()

         ' For example, "0001,0002" gives two entries. An empty reply gives none, and the list
         ' below is emptied.
         nNumChildren = astrChildAddr.GetLength(0)

         ' Cleared and refilled under one lock so readers never see the old and new lists mixed.
         SyncLock m_anChildNodes
            ' Parse the text data into list of child node addresses
            m_anChildNodes.Clear()
            If nNumChildren > 0 Then
               For nChild As Integer = 0 To (nNumChildren - 1)
                  m_anChildNodes.Add(CUShort("&H" & astrChildAddr(nChild)))
               Next
            End If
         End SyncLock

         bOK = True
      End If

      Return bOK

   End Function

   Private Function QueryParent() As Boolean
      Dim bOK As Boolean = False
      Dim strParentAddr As String = String.Empty

      ' Parent is not always valid, so don't treat as error
      If Me.QuerySimpleCommand("+WPARENT", strParentAddr) Then
         ' On failure the parent is reset to 0 and False is returned.
         Me.m_nParentNode = CUShort("&H" & strParentAddr)
         bOK = True
      Else
         Me.m_nParentNode = 0
      End If

      Return bOK

   End Function

   Private Function QuerySimpleCommand(ByVal strCmd As String, _
                                       ByRef rstrValue As String) As Boolean
      ' For example, "+WCHAN" sends "AT+WCHAN?" and expects a line starting "+WCHAN:".
      Return Me.DoQueryCommand(strCmd & "?", strCmd & ":", rstrValue)
   End Function

   Private Function QueryParamCommand(ByVal strCmd As String, ByVal strParam As String, _
                                      ByRef rstrValue As String) As Boolean
      ' For example, "+WLQI" with "0012" sends "AT+WLQI 0012" and expects "+WLQI:".
      Return Me.DoQueryCommand(String.Format(CultureInfo.InvariantCulture, "{0} {1}", strCmd, strParam), _
                               strCmd & ":", rstrValue)
   End Function

   Private Function QueryRemoteSimpleCommand(ByVal nNodeAddr As Integer, ByVal strCmd As String, _
                                             ByRef rstrValue As String) As Boolean
      ' For example, node 0x12 and "+GMR" send "ATR0012,0,+GMR?", still expecting "+GMR:".
      Return Me.DoQueryCommand(String.Format(CultureInfo.InvariantCulture, "R{0:X4},0,{1}?", nNodeAddr, strCmd), _
                               strCmd & ":", rstrValue)
   End Function

   Private Function DoQueryCommand(ByVal strCommand As String, ByVal strRespMarker As String, _
                                   ByRef rstrValue As String) As Boolean
      ' Every query uses the 30000 ms long timeout. A timeout and an error both give False.
      Dim bOK As Boolean = False

      ' If query returns okay then copy result parts from the response
      ' buffer into the return.  NB These queries should return immediately
      ' and always work
      If Me.SendCommand(strCommand, Me.k_nLongTimeout_ms, strRespMarker, rstrValue) = SendStatus.eOK Then
         bOK = True

      End If

      Return bOK

   End Function

   ''' <summary>
   ''' Make the CR/LF characters of a command visible for logging
   ''' </summary>
   ''' <param name="strInput">Command to format</param>
   ''' <returns>String for printing</returns>
   Private Shared Function ATFormat(ByVal strInput As String) As String

      ' For example, "AT+WSRC=0012\r\n" is logged as "AT+WSRC=0012<CR><LF>".
      Return strInput.Replace(Chr(13), "<CR>").Replace(Chr(10), "<LF>")

   End Function

   ''' <summary>
   ''' Initialise the Zigbit module instance
   ''' </summary>
   ''' <remarks>Initialisation stopping on timeout is the responsibility of the module
   ''' called from within the thread, and execution of the thread is this module too</remarks>
   '''
   Private Sub DoInit(ByVal clsStateInfo As Object)
      Try
         ' Disable flow control simply because it avoids the USB-Serial
         ' converter reporting errors with an inadequately programmed
         ' device driver
         Dim bInitSucceeded As Boolean

         ' The port must be rebuilt before the reset, because ResetModule's readiness check talks
         ' through it. RequestToSend here matches the +IFC=2,2 sent below.
         If Me.UseHandshaking Then
            bInitSucceeded = Me.ResetPort(Handshake.RequestToSend)
         Else
            bInitSucceeded = Me.ResetPort(Handshake.None)
         End If

         If bInitSucceeded Then
            ' ResetModule and DoResetModule set ERROR themselves on their failure paths.
            bInitSucceeded = Me.ResetModule()
         End If

         If bInitSucceeded Then
            ' Commands are sent in list order and stop at the first failure. Placeholders are
            ' filled when each command is sent, so the current property values are used.
            Dim alstInitCmd As List(Of InitCommand) = New List(Of InitCommand)

            ' Determine whether to display responses.  If this option is turned
            ' off then ECHO should also not be turned on, as reponses will be
            ' strearing into the serial input thread with no way  of 
            ' determining if a possible echo getting to SendCommand is valid
            ' Response info is on
            alstInitCmd.Add(New InitCommand("V1"))

            ' Deterine whether to use handshaking.  If using handshaking
            ' make the initialisation messages return more meaningful 
            ' responses, else make the messages mor algorithmic
            If Me.UseHandshaking Then
               ' Enable the HANDSHAKE_CONF response to a HANDSHAKE_REQ
               ' and allow instant response to AT commands (useful for reset
               ' when the ZigBit module is not fully started).  Both on
               ' are the default option if none is specified
               alstInitCmd.Add(New InitCommand("+IFC=2,2"))
            Else
               ' Disable the HANDSHAKE_CONF response so that all serial data
               ' is handled according to AT output processing conventions
               alstInitCmd.Add(New InitCommand("+IFC=0,0"))

            End If

            ' Turn off echo of input commands back to the input stream.  If 
            ' handshaking is used then any commands sent will only be actuioned
            ' once the module is active and everything will come back as expected
            ' If handshaking is not used then firstly any junk in the input
            ' port will be confused with a valid response, and secondly the
            ' lack of response from initialisation before the module is 
            ' ready will see this process time out before any meaningful
            ' data is generated  
            alstInitCmd.Add(New InitCommand("E0"))

            ' Control parameter setting on module restart (should be the case if 
            ' we restart via reset).  Need to set PAN ID, channel mask, Iq, Rssi
            alstInitCmd.Add(New InitCommand("X0"))

            ' Set the frequency sync period between coordinator and other nodes to
            ' maximum value otherwise a child timing out due to lack of data is likely
            ' and the complete network will attempt rejoins, affecting subsequent
            ' child nodes
            alstInitCmd.Add(New InitCommand("+WSYNCPRD=50"))

            ' Define frequency bands to be used when joining PAN
            ' Leave default bits set, but turn on bit 25 (765-787MHz)
            alstInitCmd.Add(New InitCommand("S30=1"))

            ' Automatically set role, channel and PAN ID as needed, relying on
            ' a persistent setting for these codes across a reset - don't do it manually
            alstInitCmd.Add(New InitCommand("+WAUTONET=0"))

            ' Set 1/4 (default) tx transmit power - longest likely link (RX can hear further)
            ' 3 - 3dBm; 2 - 1dBm; 1 - -1dbm; 0 (max - 8dBm) 
            alstInitCmd.Add(New InitCommand("+WTXPWR=3"))

            ' Short address of this node
            alstInitCmd.Add(New InitCommand("+WSRC={0}", Device.InitCommand.Parameter.ePARAM_SHORT_ADDR, Me.k_nShortTimeout_ms))

            ' Network ID 
            alstInitCmd.Add(New InitCommand("+WPANID={0}", Device.InitCommand.Parameter.ePARAM_PAN_ID, Me.k_nShortTimeout_ms))

            ' Set channel mask (set to zigbee channel 11-26)
            alstInitCmd.Add(New InitCommand("+WCHMASK={0}", Device.InitCommand.Parameter.ePARAM_CHAN_MASK, Me.k_nShortTimeout_ms))

            ' Initialisation of module settings is all done...now initialise the device
            ' network role
            alstInitCmd.Add(New InitCommand("+WROLE={0}", Device.InitCommand.Parameter.ePARAM_ROLE, Me.k_nShortTimeout_ms))

            ' Now issue commands in order in turn until the work is complete (or a timeout occurs)
            Dim strCmd As String

            ' Each command uses its own timeout, which is 4000 ms for every entry in this list.
            For Each initCmd As InitCommand In alstInitCmd
               strCmd = MakeCommandString(initCmd.m_strCmd, initCmd.m_eParam)

               Log.Instance.Comms("Sending AT{0}", strCmd)
               bInitSucceeded = (Me.SendCommand(strCmd, initCmd.m_nTimeout) = SendStatus.eOK)
               If bInitSucceeded = False Then
                  Log.Instance.Err("Failure for command '{0}'", strCmd)
                  Exit For
               End If
            Next

            If bInitSucceeded Then
               ' Captured before QueryExtendedAddress, which overwrites ExtendedAddress with the
               ' module's value. This captured value is the one written back.
               Dim nNewAddr As Long = Me.ExtendedAddress
               ' If the 8-byte address has not been overwritten, attempt to query 
               ' the module for a current value.  If not value has been assigned
               ' then create one
               If Me.OverwriteExtendedAddress OrElse _
                  (Me.QueryExtendedAddress AndAlso Not Me.IsExtendedAddressValid) Then
                  Log.Instance.Comms("ExtendedAddress to be set")
                  Me.ExtendedAddress = nNewAddr
                  ' A failed +GSN write is logged but does not fail initialisation.
                  If Me.SendCommand(String.Format(CultureInfo.InvariantCulture, _
                                                  "+GSN={0:X16}", Me.ExtendedAddress), _
                                      Me.k_nShortTimeout_ms) = SendStatus.eOK Then
                     Log.Instance.Comms("ExtAddr now {0:X16}", Me.ExtendedAddress)
                  Else
                     Log.Instance.Err("Error setting ExtAddr")
                  End If
               Else
                  Log.Instance.Info("Keep existing ExtAddr {0:X16}", Me.ExtendedAddress)
               End If
            End If

            ' Reset the link and bring the network up
            If bInitSucceeded Then
               ' Z waits up to 30000 ms and must succeed before +WJOIN is tried.
               bInitSucceeded = (Me.SendCommand("Z", Me.k_nLongTimeout_ms) = SendStatus.eOK)
            End If

            If bInitSucceeded Then
               ' If the module is not reset it will begin to operate in a slightly different mode
               ' after initialisation (i.e. different startup to startup).  Always reset and
               ' start network from scratch.  Response back will be an async except:-
               ' COORDINATOR/ROUTER - network has been restarted (if necessary) and osccesfully joined
               ' END - network join attempt has succeeded
               Log.Instance.Comms("Ready to start network:")
               ' The join waits up to 30000 ms; a failure leaves the mode at ERROR.
               bInitSucceeded = (Me.SendCommand("+WJOIN", Me.k_nLongTimeout_ms) = SendStatus.eOK)

               ' If network has been successfully joined then get the active channel.
               If bInitSucceeded Then
                  ' The active channel is known only after a join. PerformErrorRecovery depends on
                  ' it.
                  bInitSucceeded = Me.QueryActiveChannel()
               End If
            End If
         End If

         ' As above - if init failed then an async response will not occur 
         If bInitSucceeded Then
            ' READY is set only when every step succeeded. ERROR makes SendCommand refuse all
            ' later commands.
            Me.CommsMode = Mode.eMODE_READY
         Else
            ' Go into error mode to prevent query/send function from sending
            Me.CommsMode = Mode.eMODE_ERROR
         End If

      Catch ex As Exception
         Log.Instance.Err(ex, "Unexpected exception '{0}' in ZigBitDevice.DoInit()", _
                          ex.GetType.Name)
         Me.CommsMode = Mode.eMODE_ERROR
      End Try

   End Sub

   ''' <summary>
   ''' Thread - Initiate a recheck of all network params.  Checks are split into
   ''' consecutive command/reponses and occur only if operation is mode is READY and
   ''' not INITIALISING.  This allows subsequent calls to the query command from 
   ''' message handlers to perform a duplicated check without having to consider the state
   ''' they think the comm channel state is occuring
   ''' </summary>
   ''' <param name="clsStateInfo">State information</param>
   ''' 
   Private Sub NetworkParamsThread(ByVal clsStateInfo As Object)
      ' AndAlso stops at the first failed query, so later values keep their old contents. The
      ' non-short-circuit Or always runs both QueryParent and QueryChildren. The event is raised
      ' only when the whole chain succeeds.
      Try
         ' Depending on the role, don't necessarily need to call all the routines.   
         ' Changes to I/O port n/a to a non-active node.  Parent/child
         ' queries only have a valid response at routers and coordinators.
         ' OR is valid because child params may be invalid and then 
         ' parent will give the correct param
         If Me.QueryNetworkID AndAlso _
            Me.QueryActiveChannel AndAlso _
            Me.QueryExtendedAddress AndAlso _
            Me.QueryShortAddress AndAlso _
            Me.QueryCommsRole AndAlso _
            (Me.QueryParent Or Me.QueryChildren) Then
            RaiseEvent NetworkParamsUpdated(Me, New ZigBitEventArgs("Network Params Updated"))
         Else
            Log.Instance.Err("Error querying network params")
         End If

      Catch ex As Exception
         Log.Instance.Err("Unexpected exception " & ex.ToString & " in NetworkParamsThread")

      End Try

   End Sub

   ''' <summary>
   ''' Quit the thread and schedule it for shutdown
   ''' </summary>
   ''' <param name="clsStateInfo"></param>
   ''' 
   Private Sub ShutdownThread(ByVal clsStateInfo As Object)
      ' The command lock is held for the whole shutdown. SendCommand takes the same lock again on
      ' this thread, which Monitor allows, and SHUTDOWN mode is accepted for +WLEAVE.
      SyncLock m_clsCommandLock
         Try
            If m_comZigBee IsNot Nothing Then
               ' Leave network
               If Me.SendCommand("+WLEAVE", Me.k_nLongTimeout_ms) = SendStatus.eOK Then
                  Log.Instance.Comms("Successfully left network")
               End If

               ' Close the serial line accessing the zigbee modules
               If m_comZigBee.IsOpen Then
                  m_comZigBee.DiscardInBuffer()
                  m_comZigBee.DiscardOutBuffer()
                  m_comZigBee.Close()
               End If

               ' The next DoInit creates a fresh port through ResetPort.
               m_comZigBee = Nothing
            End If

            SyncLock m_anChildNodes
               ' Network has disappeared so should lose the references to
               m_anChildNodes.Clear()
            End SyncLock

         Catch ex As Exception
            Log.Instance.Err(ex, "Unexpected '{0}' in ShutdownThread()", ex.GetType.Name)

         Finally
            ' The mode ends UNINITIALISED even if leaving the network or closing the port failed,
            ' so Initialise and the locked setters work again.
            Me.CommsMode = Mode.eMODE_UNINITIALISED
         End Try
      End SyncLock

   End Sub

   ''' <summary>
   ''' Thread - Query the signal strength of a specific remote node
   ''' </summary>
   Private Sub SignalQualityThread(ByVal clsStateInfo As Object)
      Try
         Dim nNodeAddr As Integer
         Dim strNodeAddr As String
         Dim strSignalQualityValue As String
         Dim strSignalStrengthValue As String
         Dim nSignalQuality As Integer
         Dim nSignalStrength As Integer

         ' The address is sent as four hex digits. Both +WLQI and +WRSSI must succeed, and their
         ' replies are parsed as decimal with CInt; a non-numeric reply throws and is logged.
         nNodeAddr = CInt(clsStateInfo)
         strSignalQualityValue = String.Empty
         strSignalStrengthValue = String.Empty
         strNodeAddr = String.Format(CultureInfo.InvariantCulture, "{0:X4}", nNodeAddr)

         ' Notify subscribers
         If Me.QueryParamCommand("+WLQI", strNodeAddr, strSignalQualityValue) AndAlso _
            Me.QueryParamCommand("+WRSSI", strNodeAddr, strSignalStrengthValue) Then
            nSignalQuality = CInt(strSignalQualityValue)
            nSignalStrength = CInt(strSignalStrengthValue)
            RaiseEvent SignalQualityMeasured( _
               Me, New SignalQualityEventArgs(nNodeAddr, nSignalQuality, nSignalStrength))
         End If

      Catch ex As Exception
         Log.Instance.Err("Unexpected exception " & ex.ToString & " in SignalQualityThread")

      End Try

   End Sub

   ''' <summary>
   ''' Get the version of ZigBit firmware, and pass the result through to the 
   ''' message handler to display in TT box
   ''' </summary>
   Private Sub VersionThread(ByVal clsStateInfo As Object)
      Try
         Dim strVersionData As String

         strVersionData = String.Empty

         If Me.QuerySimpleCommand("+GMR", strVersionData) Then
            ' Zigbit firmware version AT+GMR: PC_TC0304 BitCloud vxxx; SerialNet vzzz
            ' Split the string into BitCloud and SerialNet versions
            Dim clsVerMatch As Match

            ' For example, "X BitCloud vA; SerialNet vB" gives "vA" and "vB". Any other layout is
            ' logged and no event is raised.
            clsVerMatch = Regex.Match(strVersionData, "BitCloud (v.+); SerialNet (v.+)")
            If clsVerMatch.Success Then
               Dim strBitCloudVersion As String
               Dim strSerialNetVersion As String

               strBitCloudVersion = clsVerMatch.Groups(1).Value
               strSerialNetVersion = clsVerMatch.Groups(2).Value

               RaiseEvent VersionChecked( _
                  Me, New VersionEventArgs(strBitCloudVersion, strSerialNetVersion))

            Else
               Log.Instance.Err("Response '{0}' badly formatted", strVersionData)
            End If
         Else
            Log.Instance.Err("Error getting firmware version")
         End If

      Catch ex As Exception
         Log.Instance.Err("Unexpected exception " & ex.ToString & " in VersionThread")

      End Try

   End Sub

   ''' <summary>
   ''' The AT command strings need to be modified for module initialisation as 
   ''' parameters for (say) channel mask, PANID etc will depend upon the operating environment
   ''' </summary>
   ''' <param name="strCmd">Command to be used</param>
   ''' <param name="eParam">Parameter to be embbded in the string</param>
   ''' <returns>Formatted command string</returns>
   '''
   Private Function MakeCommandString(ByVal strCmd As String, _
                                      ByVal eParam As InitCommand.Parameter) As String
      ' Widths are fixed here. The channel mask uses 8 hex digits, the extended address and PAN ID
      ' 16, and the short address 4; for example, short address 0x12 makes "+WSRC=0012".
      Dim strValue As String

      Select Case eParam
         Case InitCommand.Parameter.ePARAM_CHAN_MASK
            strValue = Me.ChannelMask.ToString("X8", CultureInfo.InvariantCulture)
         Case InitCommand.Parameter.ePARAM_MAC_ADDR
            strValue = Me.ExtendedAddress.ToString("X16", CultureInfo.InvariantCulture)
         Case InitCommand.Parameter.ePARAM_PAN_ID
            strValue = Me.NetworkID.ToString("X16", CultureInfo.InvariantCulture)
         Case InitCommand.Parameter.ePARAM_SHORT_ADDR
            strValue = Me.ShortAddress.ToString("X4", CultureInfo.InvariantCulture)
         Case InitCommand.Parameter.ePARAM_TX_PWR
            strValue = "0"
         Case InitCommand.Parameter.ePARAM_ROLE
            ' The role goes out as its RoleID value in hex. An unassigned role produces "???",
            ' which the module is left to reject.
            Select Case Me.CommsRole
               Case Role.eROLE_COORDINATOR
                  strValue = CInt(RoleID.eID_COORDINATOR).ToString("X")
               Case Role.eROLE_ROUTER
                  strValue = CInt(RoleID.eID_ROUTER).ToString("X")
               Case Role.eROLE_END
                  strValue = CInt(RoleID.eID_END).ToString("X")
               Case Else
                  strValue = "???"
            End Select
         Case Else
            strValue = String.Empty
      End Select

      ' ePARAM_NONE gives an empty value, which leaves commands without a placeholder unchanged.
      Return String.Format(CultureInfo.InvariantCulture, strCmd, strValue)

   End Function

#End Region

#Region " Serial Data Received (handle response, filter and process interrupts) "

   ''' <summary>
   ''' Main serial data receive thread.  Handles firmware update response as a special case;
   ''' and command execute response the general case.  
   ''' </summary>
   ''' <param name="objSender">Sender</param>
   ''' <param name="clsArgs">Event specific parameters</param>
   ''' <remarks>If there is no expected response (sensor sends a status register value once
   ''' per second and that is the only input) then the command execution wait times out and
   ''' the event arguments hold the data received (as an output value expects to be followed
   ''' by an OK; otherwise it is invalid).  In scenarios such as coordinator doing subnet
   ''' enumeration the received output values will not occur until the child node has received
   ''' a request for data and will have to be separated from the OK by the objSender receive.
   ''' Because of the variable response time on a subnet (console communication to analogue
   ''' card may take several seconds) to prevent interleaving responses to enumeration 
   ''' commands sent by different children there can be no way that an unexpected response
   ''' command can be identified (a response to a command with zero length data is just OK)
   ''' </remarks>
   '''
   Private Sub ZigBeeDataReceived(ByVal objSender As Object, _
                                  ByVal clsArgs As SerialDataReceivedEventArgs)
      ' Runs on the serial port's event thread. While a firmware update runs, bytes go to the byte
      ' matcher. Otherwise text is split on CR, empty lines are dropped, and an incomplete last
      ' line waits for the next event.
      Dim astrParsedData As List(Of String)

      ' Analyse the type of data we are receiving.  Don't act on expected reponses to
      ' AT commands anything other than receive (e.g. pin status changes)
      ' No attempt is made to extract parts of other messages.  Malformed messages
      ' probably have commas eaten or are mangled with other traffic, in either case
      ' it is probably better to drop them and hope for the best
      If clsArgs.EventType = SerialData.Chars Then
         ' Expected command result or incoming pin change.  If doing a
         ' firmware update the response will always be acted upon immediately
         ' (since it is not sent by an AT cmd) as the comm channel is already 
         ' flushed
         If Me.IsExecutingFwUpdate Then
            Me.ProcessFwUpdateResponse()

         Else
            ' Never an expectation of changes in thread state, so can lock on mode
            ' as required for processing now
            ' Data can just continue to build up in the port buffer - once full
            ' it will fiil up the associated read buffer and block all further port writing,
            ' but subsequent commands will still not be executed until the incoming
            ' command is processed.
            ' If data does block then a TX FULL condition messes up the port; if the 
            ' CPU keeps up when a new command is sent via the port then the DMA buffers
            ' will be renewed properly and traffic will be freed up
            ' Build a list of data lines that match an event message (notification only)
            ' or arrive in the context of a message (e.g. analogue or digital voltage)
            astrParsedData = New List(Of String)

            ' Command will be sent down the serial comm port from the UI thread context
            ' Response will come from the handler for that serial port, ie. the thread context
            ' here.  Processing in this function can be regarded as a shared access zone
            ' as the codes can be run simultaneously but never in a way that yields a conflict 
            ' of resource.  The worst case scenario is that command processing is interrupted
            ' by the processing of a pin status change event whilst a command has been issued
            ' and a response is expected.  The command should timeout whilst the response is
            ' processed and a response should come at the end of the status message.
            ' Lock access to the incoming data and split it off a line at a time as required
            ' NB If incoming/outgoing transmission from the serial port begins to back up because
            ' this thread has too much processing to do then execution will block here because
            ' it cannot take the rcv lock.  The resulting block period is ~70-100ms
            SyncLock m_clsDataReceivedLock
               ' For example, "+WCHAN:0F\rOK\r\n+W" yields the lines "+WCHAN:0F" and "OK", and
               ' "\n+W" stays buffered.
               m_strDataReceived = String.Concat(m_strDataReceived, Me.ReadAvailablePortData)
               Dim nNewLineIdx As Integer = m_strDataReceived.IndexOf(m_comZigBee.NewLine)

               While nNewLineIdx > -1
                  Dim strLine As String = m_strDataReceived.Substring(0, nNewLineIdx).TrimStart

                  If Not String.IsNullOrEmpty(strLine) Then
                     ' Log non-empty lines
                     Log.Instance.Comms("Rx: {0}", ATFormat(strLine))
                     astrParsedData.Add(strLine)
                  End If

                  ' Remove the line we have just processed from the input data
                  m_strDataReceived = m_strDataReceived.Remove(0, nNewLineIdx + 1)
                  ' Only complete lines leave the buffer. Text after the last CR is kept for the
                  ' next event.
                  nNewLineIdx = m_strDataReceived.IndexOf(m_comZigBee.NewLine)
               End While
            End SyncLock

            ' Now have data to process - parse event messages, expected reponse data
            ' and data messages
            If astrParsedData.Count > 0 Then
               ' First of all process the event messages - may centre on non-comms
               ' status (battery) or comms mode status (coordinator leaving). 
               Me.ParseReceivedData(astrParsedData)

               ' Events and DATA lines are taken out first, so one arriving in the middle of a
               ' reply never enters the response buffer.
               If astrParsedData.Count > 0 Then
                  ' Now check if the response is expected and find out what to do about this
                  If Me.CommsMode = Mode.eMODE_AWAITING_RESPONSE Then
                     ' Lines are collected as a reply only while a command waits; otherwise they
                     ' fall through to the discard log.
                     Me.ParseResponseData(astrParsedData)
                  End If

                  ' Any data remaining is an unknown message - may be data we choose not to process
                  ' Log this as info for testing but don't take further action 
                  If astrParsedData.Count > 0 Then
                     Dim strDiscardedData As String = String.Empty

                     For Each strLine As String In astrParsedData
                        strDiscardedData = String.Concat(strDiscardedData, strLine, Environment.NewLine)
                     Next
                     Log.Instance.Comms("Discarded data: {0}", strDiscardedData)

                  End If
               End If
            End If
         End If
      End If

   End Sub

   ''' <summary>
   ''' Lines of received data are in list.  Lines conforming to message processing
   ''' expectations either get passed through to the message processor.  Lines that are
   ''' from command responses are dealt with locally.  Other lines are passed back to 
   ''' the caller in the list - these are lines that do not conform to the expectations
   ''' and are discarded.
   ''' </summary>
   ''' <param name="astrDataReceived">Lines of data that have come back from the serial port</param>
   ''' <remarks>Really important to clear out the cmd execute buffer - even if this causes
   ''' a response OK if there is no associated command message.  The command validity check
   ''' will ensure that the validity of the response cannot allow to be mistaken for the
   ''' response to a later command.  If it is not done then a stray message e.g. _CONN would
   ''' become the response to a status request (AT+WCONN)
   ''' This function cannot lock the received buffer because that could lead to deadlock
   ''' in the processing loop (e.g. a status command waiting for an OK, so token X is left)
   ''' Since the command response lines should be empty in this condition the only result
   ''' will be to call the incorrect processing loop for the message that has no echo (AT,OK)
   ''' </remarks>
   Private Sub ParseResponseData(ByVal astrDataReceived As List(Of String))
      ' Lines up to and including the first OK or ERROR go into the response buffer and the event
      ' is set. Lines after it stay in the list and are logged as discarded. Without OK or ERROR,
      ' every line is buffered and the wait continues.
      Dim nLineIdx As Integer

      ' Checking for the response is done when a command is sent - parameter checking
      ' is also done here to establish validity.  If an empty response is received 
      ' e.g. for LISTEN AT+WROLE (with no param keyword or data) it is interpreted
      ' as OK so that the element can be cleared out
      SyncLock m_clsResponseDataLock
         ' For example, "+WCHAN:0F", "OK", "junk" buffers the first two and leaves "junk".
         For nLineIdx = 0 To astrDataReceived.Count - 1
            ' Trimmed so that "OK " with trailing spaces still ends the reply.
            Dim strDataLine As String = astrDataReceived(nLineIdx).Trim

            m_astrResponse.Add(strDataLine)
            ' NB Errors are also dropped through and discarded.  This just clears the buffer.
            ' Other parts of the code are responsible for recognising that a command that expected
            ' data did not return a result (and so common denominator/error processing can
            ' be done for missing response
            If strDataLine = "OK" OrElse strDataLine = "ERROR" Then
               Log.Instance.Info("Response Result '{0}'" & vbCrLf & "{1} Response Data Lines", _
                                 ATFormat(strDataLine), _
                                 m_astrResponse.Count - 1)
               ' The response marker has now been seen or the command is a set type -
               ' either way there is an answer
               ' Note that on timeout this event has to be manually reset and turning it on and off
               ' held in SendCommand
               m_clsResponseReceived.Set()
               Exit For
            End If
         Next
      End SyncLock

      ' Remove response data from received data
      If nLineIdx >= astrDataReceived.Count Then
         'If nested for ends with last index then throw away all the data
         astrDataReceived.Clear()
      Else
         'If OK not seen then throw away everything before
         'and up to the one where it appeared
         astrDataReceived.RemoveRange(0, nLineIdx + 1)
      End If

   End Sub

   ''' <summary>
   ''' Parse the received data.  Return any data that is not recognised (which may simply
   ''' mean that it is unsubscribed to by the received registry e.g. a sensor sending a
   ''' status word on its serial comms port, when all we are interested in is the Vbat and
   ''' Vbu values
   ''' </summary>
   ''' <param name="astrDataReceived">List of data lines</param>
   ''' <remarks></remarks>
   '''
   Private Sub ParseReceivedData(ByVal astrDataReceived As List(Of String))
      ' Each line is tried as an EVENT message first and then as a DATA message. Unmatched lines
      ' are handed back in their original order by refilling the caller's list in place.
      Dim astrDiscardedData As New List(Of String)
      Dim eDataType As Device.MessageMatch

      ' Parse each data line in turn
      For Each strDataLine As String In astrDataReceived

         ' Try to find a matching event data type.  Parse messages that match this
         ' and if unmatched send to parse routine that checks for signal data
         ' from remote nodes
            eDataType = Me.ParseEventMessage(strDataLine)

            ' A line that matches as an event is never tried as data.
            If eDataType = MessageMatch.eNO_MATCH Then
               eDataType = Me.ParseDataMessage(strDataLine)
            End If

         ' Handle the result, dealing with it if it matches a known message
         ' format and preserving it if it does not
         Select Case eDataType
            Case MessageMatch.eMATCH
               ' Handled OK

            Case MessageMatch.eNO_MATCH
               ' Not event message - return it to the caller
               astrDiscardedData.Add(strDataLine)

            Case Else
               Log.Instance.Err("Invalid message match option {0}", eDataType)
         End Select
      Next

      ' All non-event lines of data are returned as discarded
      astrDataReceived.Clear()
      ' The caller's list object is reused, so the caller sees only the unmatched lines.
      astrDataReceived.AddRange(astrDiscardedData)

   End Sub

   ''' <summary>
   ''' Look for event strings i.e. unsolicited strings sent from the module
   ''' </summary>
   ''' <remarks>This is called with a queue of (new) data in the conext of the message queue
   ''' processing loop - include a minimum time for the least time critical</remarks>
   ''' <returns>Data was matched OK</returns>
   ''' <param name="strDataLine">Data line to check</param>
   ''' 
   Private Function ParseEventMessage(ByVal strDataLine As String) As Device.MessageMatch
      Dim clsEventMatch As Match
      Dim bSuccessfullyMatchedMessage As MessageMatch = MessageMatch.eMATCH
      ' The match is not anchored, so "EVENT:" can appear anywhere in the line. Any EVENT line is
      ' consumed, even one whose name is not handled below.
      clsEventMatch = Regex.Match(strDataLine, "EVENT:((\w+)( \w+)?)")

      If clsEventMatch.Success Then
         Dim strEventName As String
         Dim strEventDesc As String

         ' Store the event name so it can be re-used outside the context of a match
         strEventName = clsEventMatch.Groups(2).ToString
         strEventDesc = clsEventMatch.Groups(1).ToString

         ' Trigger additional processing if specific events arrive.  
         Select Case strEventName
            Case "LOST"
               ' Shutdown runs here on the serial event thread, including its wait of up to 20000
               ' ms.
               Log.Instance.Info("LOST event seen")

               ' Shut down the module, and (if it's an end device) subsequent 
               ' reopening will start things off again
               Me.Shutdown()

            Case "CHILD_JOINED", "CHILD_LOST"
               Dim clsChildAddrMatch As Match

               ' The address must be exactly 16 hex digits after a word and a space, as in
               ' "CHILD_LOST 00000000000012AB". Otherwise the event is ignored without logging.
               clsChildAddrMatch = Regex.Match(strEventDesc, "(\w+ )([a-fA-F0-9]{16})")
               If clsChildAddrMatch.Success Then
                  Me.HandleChildNotification(strEventName, strEventDesc, clsChildAddrMatch.Groups(2).ToString)
               End If
         End Select
      Else
         bSuccessfullyMatchedMessage = MessageMatch.eNO_MATCH
      End If

      Return bSuccessfullyMatchedMessage

   End Function

   ''' <summary>
   ''' Handle child node association/disassociation event
   ''' </summary>
   ''' <param name="strEventName">Type of event to process</param>
   ''' <param name="strEventDesc">Additional parameters for association/disassociation.
   ''' The serial number asssigned by the firmware update is also displayed</param>
   ''' <param name="strChildExtAddr">Child address for lookup in table</param>
   '''
   Private Sub HandleChildNotification(ByVal strEventName As String, _
                                       ByVal strEventDesc As String, _
                                       ByVal strChildExtAddr As String)
      ' The last four hex digits become the short address; for example, "...12AB" gives 0x12AB
      ' (4779). A repeated join raises no event, but CHILD_LOST raises one even when the address
      ' was not in the list.
      Dim nChildAddr As Integer
      Dim strChildShortAddr As String
      Dim bNodeUpdated As Boolean

      Log.Instance.Comms("{0} event seen for {1}", strEventName, strChildExtAddr)
      Try
         'Now extract the short address from the longer format
         strChildShortAddr = strChildExtAddr.Substring(strChildExtAddr.Length - 4)
         nChildAddr = CUShort("&H" & strChildShortAddr)
         bNodeUpdated = True

         SyncLock m_anChildNodes
            If strEventName = "CHILD_JOINED" Then
               If m_anChildNodes.Contains(nChildAddr) Then
                  ' No changes - set the update flag back to false
                  bNodeUpdated = False
               Else
                  ' Bring in sufficient data for this link
                  m_anChildNodes.Add(nChildAddr)
               End If
            Else
               m_anChildNodes.Remove(nChildAddr)

            End If
         End SyncLock

         ' If anything changed, update the display
         If bNodeUpdated Then

            ' Raised on the serial event thread.
            RaiseEvent NetworkParamsUpdated( _
                  Me, New ZigBitEventArgs( _
                     String.Format(CultureInfo.InvariantCulture, "Network Params Updated {0}", strEventDesc)))


         End If

      Catch ex As Exception
         Log.Instance.Err(ex, "Error processing address {0} for event {1}", strChildExtAddr, strEventName)
      End Try

   End Sub

   ''' <summary>
   ''' For example, "DATA 0012,0,5:HELLO" gives source 0x12 and data "HELLO". The header match is 14
   ''' characters, so the line needs at least 19. The address must be uppercase hex and the length
   ''' decimal.
   ''' </summary>
   Private Function ParseDataMessage(ByVal strDataLine As String) As MessageMatch
      Dim clsDataMatch As Match = Regex.Match(strDataLine, "DATA ([0-9A-F]+),([01]+),([0-9]+):")
      Dim eMatchResult As MessageMatch

      If clsDataMatch.Success Then
         Dim nSrcAddr As Integer
         Dim nDataLen As Integer
         Dim nMsgLen As Integer

         nSrcAddr = CUShort("&H" & clsDataMatch.Groups(1).Value)
         nDataLen = CInt(clsDataMatch.Groups(3).Value)
         nMsgLen = clsDataMatch.Length + nDataLen

         ' If actual packet size is less than identified in the data message then
         ' data is incomplete (it is possible for a byte to come in as e.g. "C" and then
         ' be windowed as the number of characters when further bytes arrive e.g. "0C"
         ' in which case the matched data message is wrong).  Only raise the event if there 
         ' is enough data stored in the port for processing to go ahead
         If clsDataMatch.Index + nMsgLen <= strDataLine.Length Then
            Dim strData As String

            Log.Instance.Info("Data from {0:X4} - len {1}", nSrcAddr, nDataLen)
            ' Index plus Length skips any text before "DATA" as well as the header. Characters
            ' beyond the stated length are ignored.
            strData = strDataLine.Substring(clsDataMatch.Index + clsDataMatch.Length, nDataLen)
            RaiseEvent DataReceived(Me, New DataEventArgs(nSrcAddr, strData))

            eMatchResult = MessageMatch.eMATCH
         End If
      Else
         eMatchResult = MessageMatch.eNO_MATCH
      End If

      Return eMatchResult

   End Function

   ''' <summary>
   ''' Rejects null, empty and anything over 84 characters. Length is counted in characters, which
   ''' the ASCII port encoding sends as one byte each.
   ''' </summary>
   Private Function IsOkToSendText(ByVal strText As String) As Boolean
      Dim bOk As Boolean

      If String.IsNullOrEmpty(strText) Then
         Log.Instance.Err("Trying to send empty data string")
         bOk = False

      ElseIf strText.Length > Device.MaxDataPacketSize Then
         Log.Instance.Err("Trying to send over-long data string {0}", strText)
         bOk = False

      Else
         bOk = True
      End If

      Return bOk

   End Function

#End Region

#End Region

End Class
End Namespace
