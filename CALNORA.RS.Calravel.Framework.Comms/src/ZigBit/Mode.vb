Namespace ZigBit
  ''' <summary>
  ''' Unnumbered members take 1 to 5 in declared order, so inserting or reordering members shifts
  ''' their numbers.
  ''' </summary>
  Public Enum Mode
    eMODE_UNINITIALISED = 0         'The ZigBitDevice record has not yet been initialised
    eMODE_INITIALISING              'In the process of initialising with the radio
    eMODE_READY                     'Ready to send / receive commands
    eMODE_AWAITING_RESPONSE         'A command has been sent, awaiting a response (reply or timeout)
    eMODE_ERROR                     'A reply from the radio indicated an error state
    eMODE_SHUTDOWN                  'The radio / event loop etc are being closed up ready to terminate application
  End Enum
End Namespace
