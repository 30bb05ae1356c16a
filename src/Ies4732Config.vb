''' <summary>
''' Holds one device's settings as public fields with defaults, and is marked serializable so a
''' whole instance can be stored and read back.
''' </summary>
<Serializable()>
Public Class Ies4732Config
    Public ConfigurationName As String = "Default"
    Public Model As String = "4732"
    Public Enum ConfigMethods
        UseDeviceInternal = 1
        CheckAndWarn = 2
        SendAndApply = 3
    End Enum
    Public ConfigurationMethod As ConfigMethods = ConfigMethods.UseDeviceInternal
    Public SetupPeriod As UInt16 = 10000
    Public Enum SyncModes
        FollowEdge = 1
        SmartPll = 2
        Internal = 4
    End Enum
    Public SyncMode As SyncModes = SyncModes.Internal
    Public MainPeriod As UInt16 = 1000
    Public MultipulsePeriod As UInt16 = 1000
    Public PulseDelay As UInt16 = 0
    Public PulseWidth As UInt16 = 350
    ''' <summary>
    ''' Byte limits the pulse count to 0 through 255, while the UInt16 timing fields above cap at
    ''' 65535.
    ''' </summary>
    Public NumPulses As Byte = 1
    Public SpecialFunctionSettings As Byte = 0
    Public Comments As String = ""
End Class
