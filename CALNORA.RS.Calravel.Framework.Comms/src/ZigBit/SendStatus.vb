' Result codes for a ZigBit send; eOK is implicitly zero, so it is the default value.
Namespace ZigBit
  Public Enum SendStatus
    eOK
    eERROR
    eTIMEOUT
  End Enum
End Namespace
