Namespace ZigBit
  ''' <summary>
  ''' The roles a ZigBit device may take
  ''' </summary>
  Public Enum Role
    ''' <summary>
    ''' A Role left at its default of zero reads as coordinator, not unassigned.
    ''' </summary>
    eROLE_UNASSIGNED = -1
    eROLE_COORDINATOR = 0
    eROLE_ROUTER = 1
    eROLE_END = 2
  End Enum
End Namespace
