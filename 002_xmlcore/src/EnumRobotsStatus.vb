''' <summary>
''' Values start at 1, so an unset value of 0 matches no named state.
''' </summary>
Public Enum EnumRobotsStatus
  Process = 1
  [NoFollow] = 2
  [NoIndex] = 3
  [NoFollowNoIndex] = 4
End Enum
