''' <summary>
''' Communications status values, numbered implicitly from zero, so eNOT_INITIALISED is the default
''' value.
''' </summary>
Public Enum CommsStatus
  eNOT_INITIALISED
  eNOT_READY
  eREADY
  eERROR
End Enum
