''' <summary>
''' Light mode codes with explicit, non-contiguous values.
''' </summary>
Public Enum eLightMode
    FollowEdge = 1
    SmartPll = 2
    Cont = 16
    ContEna = 17
End Enum
