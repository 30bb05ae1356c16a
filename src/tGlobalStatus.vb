''' <summary>
''' Boolean system status flags; as a Structure it is copied on assignment, so changing a copy
''' leaves the original unchanged.
''' </summary>
Public Structure tGlobalStatus
    Public IsOkStatusPolling As Boolean
    Public IsBatteryWarning As Boolean
    Public IsFunctionWarning As Boolean
    Public IsTemperatureWarning As Boolean
    Public IsLightLevelWarning As Boolean
    Public IsSystemReady As Boolean
    Public IsLightLevelSetup As Boolean
    Public IsLightLevelFull As Boolean
    Public IsLightOn As Boolean
End Structure
