Imports System.Reflection

Public Class ConfigTests
    <Fact>
    Public Sub Ies4438SendAndApplyWritesTheBlockToTheLamp()
        Using R As New Rig()
            Dim Lamp = R.Lamp("4438")
            Lamp.ConfigFromXml = ToXml(New Ies4438Config With {.ConfigurationMethod = Ies4438Config.ConfigMethods.SendAndApply,
                                                               .PulseWidth = 500, .PowerLevel = 30})
            Assert.Equal("12" & "0001" & "03E8" & "03E8" & "0000" & "01F4" & "01" & "1E" & "00" & "00" & "0000" & "0000" & "00",
                         Rig.StandInLamp("4438").Config)
            Assert.False(Lamp.Status.IsConfigurationFailed)
            ' A write that gets no answer flags the configuration as failed.
            Dim Unserved As New IES4438(New IniParams With {.Model = "4438", .Serial = "0909"}) With {.ComInterface = R.Tcp}
            Unserved.ConfigFromXml = ToXml(New Ies4438Config With {.ConfigurationMethod = Ies4438Config.ConfigMethods.SendAndApply})
            Assert.True(Unserved.Status.IsConfigurationFailed)
        End Using
    End Sub

    <Fact>
    Public Sub Ies4432CheckAndWarnFlagsAnotherPulseWidthAndSendAndApplySendsIt()
        Using R As New Rig()
            Dim Lamp = R.Lamp("4432")
            Lamp.ConfigFromXml = ToXml(New Ies4432Config With {.ConfigurationMethod = Ies4432Config.ConfigMethods.CheckAndWarn, .PulseWidth = 250})
            Assert.False(Lamp.Status.IsConfigurationFailed)
            Lamp.ConfigFromXml = ToXml(New Ies4432Config With {.ConfigurationMethod = Ies4432Config.ConfigMethods.CheckAndWarn, .PulseWidth = 300})
            Assert.True(Lamp.Status.IsConfigurationFailed)
            Lamp.ConfigFromXml = ToXml(New Ies4432Config With {.ConfigurationMethod = Ies4432Config.ConfigMethods.SendAndApply, .PulseWidth = 300})
            Assert.Equal(300, Rig.StandInLamp("4432").PulseWidth)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigOfAnotherModelIsRefused()
        ' No interface is set, and the serialized Model says 4412 while the lamp is a 4432.
        Dim lamp As IesDevice = New Ies4432(New IniParams With {.Model = "4432", .Serial = "0404"})
        lamp.ConfigFromXml = ToXml(New Ies4432Config With {.Model = "4412"})
        Assert.True(lamp.Status.IsConfigurationFailed)
    End Sub

    <Fact>
    Public Sub WriteToFileIsReadBackThroughConfigFromXml()
        Dim Dir = Rig.TempDir()
        ' WriteToFile is given a name without an extension, and the file is read back with ".xml"
        ' added to it.
        Call New Ies4412Config With {.CmdFullLight = "LAMP02"}.WriteToFile(IO.Path.Combine(Dir, "c4412"))
        Call New Ies4416Config With {.CmdFullLight = "LAMP04"}.WriteToFile(IO.Path.Combine(Dir, "c4416"))
        Dim L4412 As New Ies4412(New IniParams With {.Model = "4412", .Serial = "0202"})
        Dim L4416 As New Ies4416(New IniParams With {.Model = "4416", .Serial = "0303"})
        L4412.ConfigFromXml = IO.File.ReadAllText(IO.Path.Combine(Dir, "c4412.xml"))
        L4416.ConfigFromXml = IO.File.ReadAllText(IO.Path.Combine(Dir, "c4416.xml"))
        Assert.Equal({"LAMP02", "LAMP04"}, {L4412.Configuration.CmdFullLight, L4416.Configuration.CmdFullLight})
        Assert.False(L4412.Status.IsConfigurationFailed OrElse L4416.Status.IsConfigurationFailed)
    End Sub

    <Fact>
    Public Sub Ies4438ConfigTabReadsTheBlockAndStoresItPersistently()
        Using R As New Rig()
            Dim Lamp = DirectCast(R.Lamp("4438"), IES4438)
            Dim StandInLamp = Rig.StandInLamp("4438")
            StandInLamp.Config = "12" & "0002" & "07D0" & "03E8" & "0000" & "0190" & "02" & "14" & "05" & "00" & "0000" & "0000" & "00"
            Rig.Click(Lamp, "Button25")
            Assert.True(Rig.Find(Of RadioButton)(Lamp, "RadioButton2").Checked)
            Assert.Equal({"2000", "400", "2", "5"}, {"TextBox21", "TextBox24", "TextBox25", "TextBox27"}.Select(Function(N) Rig.Find(Of TextBox)(Lamp, N).Text))
            Rig.Find(Of TextBox)(Lamp, "TextBox24").Text = "600"
            Rig.Find(Of CheckBox)(Lamp, "CheckBox14").Checked = True
            Rig.Click(Lamp, "Button28")
            ' Width 600 is 0258, written at offset 18 of the block: two version digits, then four
            ' fields of four digits each.
            Assert.Equal("0258", StandInLamp.Config.Substring(18, 4))
            Assert.Contains("#0101STCF", Rig.StandInLog.ToString())
            ' A short answer is reported and leaves the tab and the configuration as they were.
            StandInLamp.Config = "1200"
            Rig.ClickClosingMessageBoxes(Lamp, "Button25")
            Assert.Equal("2000", Rig.Find(Of TextBox)(Lamp, "TextBox21").Text)
            ' So is an empty entry, and nothing is written.
            Rig.Find(Of TextBox)(Lamp, "TextBox21").Text = "1000"
            Rig.Find(Of TextBox)(Lamp, "TextBox25").Text = ""
            Rig.ClickClosingMessageBoxes(Lamp, "Button28")
            Assert.Equal(2000US, Lamp.Configuration.MainPeriod)
            Assert.Equal("1200", StandInLamp.Config)
        End Using
    End Sub

    <Theory>
    <InlineData("4412")>
    <InlineData("4416")>
    Public Sub ReadConfigFillsTheBlockAndFlagsAShortOrErrorAnswer(Model As String)
        Using R As New Rig()
            Dim Lamp As IesLamp = Nothing
            Dim Block = Function()
                            ' DeviceConfig is a private field, reached by reflection; its two
                            ' members are compared as integers.
                            Dim B = Lamp.GetType().GetField("DeviceConfig", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Lamp)
                            Return {CInt(B.SyncPulseWidth0), CInt(B.SpecialFunctionSettings)}
                        End Function
            ' The same read is checked over both interfaces, with a fresh lamp from Rig for each.
            For Each Ci As clComInterface In {R.Tcp, R.Udp}
                Lamp = R.Lamp(Model, Ci)
                ' The block keeps its 54-digit length: the first width field carries 0123 (291),
                ' and the last byte of the eleven setup bytes carries 07.
                Rig.StandInLamp(Model).Config = "1B" & "010132" & "0000" & "0123" & "0000" & "00FA" & "0000" & "00FA" & New String("0"c, 20) & "07"
                CObj(Lamp).ReadConfig()
                Assert.Equal({&H123, 7}, Block())
                Assert.False(Lamp.HasCommunicationError)
            Next
            ' An error or short answer flags the error and leaves the block as it was.
            For Each Answer In {"ERR", "1B0101"}
                Rig.StandInLamp(Model).Config = Answer
                CObj(Lamp).ReadConfig()
                Assert.True(Lamp.HasCommunicationError)
                Assert.Equal({&H123, 7}, Block())
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Serializes with the runtime type, so each model's config class produces its own XML root, as
    ''' ConfigFromXml expects.
    ''' </summary>
    Private Shared Function ToXml(Config As Object) As String
        Dim w As New IO.StringWriter()
        Dim s As New Xml.Serialization.XmlSerializer(Config.GetType())
        s.Serialize(w, Config)
        Return w.ToString()
    End Function
End Class
