Public Class ConfigTests
    <Fact>
    Public Sub ConfigOfAnotherModelIsRefused()
        Dim lamp As IesDevice = New Ies4432(New IniParams With {.Model = "4432", .Serial = "0404"})
        lamp.ConfigFromXml = ToXml(New Ies4432Config With {.Model = "4412"})
        Assert.True(lamp.Status.IsConfigurationFailed)
    End Sub

    Private Shared Function ToXml(Config As Object) As String
        Dim w As New IO.StringWriter()
        Dim s As New Xml.Serialization.XmlSerializer(Config.GetType())
        s.Serialize(w, Config)
        Return w.ToString()
    End Function
End Class
