''' <summary>
''' Device that also sets light levels and returns broadcast command strings.
''' </summary>
Public Interface IesLamp
    Inherits IesDevice
    Sub SetLight(Level As eLightRequest)
    Function BroadcastCmd(Level As eLightRequest) As String

End Interface
