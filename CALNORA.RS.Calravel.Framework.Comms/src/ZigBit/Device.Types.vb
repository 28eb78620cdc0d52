Namespace ZigBit
Partial Public Class Device

#Region " Type definitions "

#Region " Node Role "

   ''' <summary>
   ''' The members take the values 0, 1 and 2 in this order. MakeCommandString sends them as the
   ''' +WROLE value, and QueryCommsRole maps the module's reply back through them, so reordering
   ''' them changes what is sent and how replies are read.
   ''' </summary>
   Private Enum RoleID
      eID_COORDINATOR
      eID_ROUTER
      eID_END

   End Enum

#End Region

#Region " Init Command "

   ''' <summary>
   ''' Store an initialisation command and any processing to be done on the
   ''' response.  Includes a parameter identifier, where said parameter is
   ''' embedded within the command text.
   ''' </summary>
   ''' 
   Private Structure InitCommand

      ''' <summary>
      ''' Selects which Device value MakeCommandString formats into the {0} placeholder of m_strCmd.
      ''' ePARAM_NONE gives an empty string, so a command without a placeholder goes out unchanged.
      ''' </summary>
      Public Enum Parameter
         ePARAM_NONE
         ePARAM_MAC_ADDR
         ePARAM_SHORT_ADDR
         ePARAM_CHAN_MASK
         ePARAM_TX_PWR
         ePARAM_PAN_ID
         ePARAM_ROLE

      End Enum

      ''' <summary>
      ''' Used as a format string by MakeCommandString, so any literal brace in a command would be
      ''' read as a placeholder.
      ''' </summary>
      Public m_strCmd As String
      Public m_nTimeout As Integer
      Public m_eParam As Parameter

      ''' <summary>
      ''' Store command string
      ''' </summary>
      ''' <param name="strCmd">Command string</param>
      ''' <remarks>Timeout specified using default</remarks>
      '''
      Public Sub New(ByVal strCmd As String)
         Me.m_strCmd = strCmd
         Me.m_eParam = Parameter.ePARAM_NONE
         ' Plain commands get the short 4000 ms timeout.
         Me.m_nTimeout = Device.k_nShortTimeout_ms
      End Sub

      ''' <summary>
      ''' Store a command string and a parameter where its value has to be
      ''' embedded within the string
      ''' </summary>
      ''' <param name="strCmd">Command string</param>
      ''' <param name="eParam">Parameter to be inserted</param>
      ''' <param name="nTimeout">Response timeout (ms)</param>
      '''
      Public Sub New(ByVal strCmd As String, ByVal eParam As Parameter, _
                     ByVal nTimeout As Integer)
         Me.m_strCmd = strCmd
         Me.m_eParam = eParam
         Me.m_nTimeout = nTimeout
      End Sub
   End Structure

#End Region

#Region " Message Match "

   ''' <summary>
   ''' Result of attempted message type match
   ''' </summary>
   '''
   Private Enum MessageMatch
      ''' <summary>
      ''' eMATCH is listed first, so it is the zero value that an unassigned MessageMatch holds.
      ''' </summary>
      eMATCH
      eNO_MATCH
   End Enum

#End Region

#End Region

End Class
End Namespace
