''' <summary>
''' Requested light states; Idle, being zero, is the default value.
''' </summary>
Public Enum eLightRequest
    Idle = 0
    LightOff = 1
    LowLight = 2
    FullLight = 3

End Enum
