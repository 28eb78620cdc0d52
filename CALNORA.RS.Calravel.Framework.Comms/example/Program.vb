Imports System.Threading
Imports CALNORA.RS.Calravel.Framework.Comms.ZigBit
Imports Stubs.ZigBit

''' <summary>
''' Example of the Comms library: starts the ZigBit module stand-in with one head on its network,
''' initialises the Device as coordinator on the stand-in's port, queries the module's version and
''' sends the head a text, which the head answers.
''' Usage: CALNORA.RS.Calravel.Framework.Comms.Example.exe
''' </summary>
Module Program

   Private Const k_nPanId As Long = &H1234

   ''' <summary>
   ''' A head that prints what it receives and answers it.
   ''' </summary>
   Private Class EchoHead
      Inherits ChildNode

      Public Overrides ReadOnly Property MacAddress As Long
         Get
            Return &H4845414400000012L
         End Get
      End Property

      Public Overrides ReadOnly Property PanId As Long
         Get
            Return k_nPanId
         End Get
      End Property

      Public Overrides Sub Receive(ByVal clsModule As ZigBitModule, ByVal strText As String)
         Console.WriteLine("Head {0:X4} received '{1}'", ShortAddress, strText)
         clsModule.SendFromChild(Me, "ECHO " & strText)
      End Sub
   End Class

   Sub Main()
      Using clsModule As New ZigBitModule, clsDevice As New Device
         Dim clsDone As New ManualResetEvent(False)

         clsModule.Start()
         clsModule.AddChild(New EchoHead)
         Console.WriteLine("ZigBit module stand-in on {0}", clsModule.PortName)

         AddHandler clsDevice.VersionChecked, Sub(s, e) Console.WriteLine("BitCloud {0}, SerialNet {1}", e.BitCloudVersion, e.SerialNetVersion)
         AddHandler clsDevice.DataReceived, Sub(s, e)
                                               Console.WriteLine("{0}: '{1}'", e.EventName, e.Data)
                                               clsDone.Set()
                                            End Sub

         clsDevice.PortName = clsModule.PortName
         clsDevice.CommsRole = Role.eROLE_COORDINATOR
         clsDevice.NetworkID = k_nPanId
         clsDevice.Initialise()
         While clsDevice.CommsMode <> Mode.eMODE_READY OrElse clsDevice.NumChildren = 0
            If clsDevice.CommsMode = Mode.eMODE_ERROR Then
               Console.WriteLine("Initialisation failed")
               Return
            End If
            Thread.Sleep(50)
         End While
         Console.WriteLine("{0}: channel {1}, head at {2:X4}", clsDevice.CommsMode, clsDevice.ActiveChannel, clsDevice(0))

         clsDevice.QueryVersion()
         Console.WriteLine("SendText: {0}", clsDevice.SendText(clsDevice(0), "HELLO"))
         clsDone.WaitOne(5000)

         clsDevice.Shutdown()
         While clsDevice.CommsMode <> Mode.eMODE_UNINITIALISED
            Thread.Sleep(50)
         End While
         Console.WriteLine(clsDevice.CommsMode.ToString)
      End Using
   End Sub

End Module
