''' <summary>
''' Levels ordered from Off to Full; Unknown is 255, outside that range.
''' </summary>
Public Enum eLightLevel
    Off = 0
    Low = 1
    Med = 2
    Full = 3
    Unknown = &HFF
End Enum
