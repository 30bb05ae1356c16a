''' <summary>
''' Saved and loaded with XmlSerializer, which needs the public fields and the parameterless
''' constructor below.
''' </summary>
<Serializable()>
Public Class Ies4432Config
    Public Model As String
    Public Enum ConfigMethods
        UseLampInternal = 1
        CheckAndWarn = 2
        SendAndApply = 3
    End Enum
    Public ConfigurationMethod As ConfigMethods
    Public CmdSetupLight As String
    Public CmdFullLight As String
    Public PulseWidth As UShort

    Public Sub New()
        ' ConfigFromXml rejects any file whose Model is not "4432", so this value must stay.
        Model = "4432"
        ConfigurationMethod = ConfigMethods.UseLampInternal
        CmdSetupLight = "CLMP01"
        CmdFullLight = "CLMP03"
        PulseWidth = 250
    End Sub
End Class
