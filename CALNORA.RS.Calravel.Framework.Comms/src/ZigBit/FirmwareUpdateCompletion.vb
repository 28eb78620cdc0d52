Namespace ZigBit
  ''' <summary>
  ''' Records the completion status returned when the firmware file has been
  ''' transmitted to the radio.
  ''' </summary>
  Public Enum FirmwareUpdateCompletion
    ''' <summary>
    ''' A value left at its default of zero reads as unknown, not failed.
    ''' </summary>
    eUNKNOWN = 0
    eFAILED
    eCOMPLETE
  End Enum
End Namespace
