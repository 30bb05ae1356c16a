Public Delegate Sub ComJobCallbackDelegate(ComJob As IesComJob)
''' <summary>
''' Kept as enum members so they work as constants. Callers convert them with CInt.
''' </summary>
Public Enum GlobalConst
    DefaultAnswerTimeout = 1000
    DefaultAnswerTimeoutUdp = 300
End Enum
