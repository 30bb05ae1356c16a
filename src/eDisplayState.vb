''' <summary>
''' Display state codes; the values are explicit and not contiguous, so compare against the named
''' members.
''' </summary>
Public Enum eDisplayState
    Outdated = 0
    HasError = 2048

    LightOff = 256
    LightLow = 272
    LightFull = 304
    WarnLevel1 = 1
    WarnLevel2 = 2
    WarnLevel3 = 3

End Enum

''' <summary>
''' Single-bit values, so several can be combined with Or and tested with And.
''' </summary>
Public Enum eStatusBits
    AnswerCorrupted = 1
    TemperatureWarning = 2
    OverTemperature = 4
    BatteryWarning = 8
    HardwareFail = 16
    SyncWarning = 32
    ConfigurationFailed = 64
End Enum
