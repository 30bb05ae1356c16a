''' <summary>
''' Marked serializable so a whole configuration can be stored and reloaded. Every setting is a
''' public field with a default, so a new instance is already a complete default configuration.
''' </summary>
<Serializable>
Public Class Ies4438Config
    Public Enum ConfigMethods
        UseLampInternal = 1 ' Currently in lamp - apply old
        CheckAndWarn = 2    ' New from file, check if different from lamp and must first ASK before overwriting
        SendAndApply = 3    ' new from file or software, send without checking
    End Enum

    Public Enum SyncModes
        FollowEdge = 1 ' (1)=FollowEdge, (2)=PLL, (16)=Continuous, 17= "Cont-Ena"
        SmartPll = 2
        Cont = 16
        ContEna = 17
    End Enum

    Public ConfigurationName As String = "Default"

    Public Model As String = "4438"
    ''' <summary>
    ''' By default the settings the lamp already holds are used and these values are not sent.
    ''' </summary>
    Public ConfigurationMethod As ConfigMethods = ConfigMethods.UseLampInternal
    Public CmdSetupLight As String = "CLMP01"
    Public CmdFullLight As String = "SLMP03"
    Public SyncMode As SyncModes = SyncModes.FollowEdge
    Public MainPeriod As UShort = 1000 ' Period of main cycle
    Public PulseDelay As UShort = 0
    Public PulseWidth As UShort = 350
    Public NumPulses As Byte = 1
    Public MultipulsePeriod As UShort = 1000
    Public PowerLevel As Byte = 20 '0 - 99
    Public LampOnTimeLimit As Byte = 0 ' 0 = unlimited; n = n minutes after which unit will shut down automatically for protection
    Public SpecialFunctionSettings As Byte = 0
    Public Comments As String = ""
End Class
