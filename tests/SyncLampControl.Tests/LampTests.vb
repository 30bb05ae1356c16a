Public Class LampTests
    Public Shared ReadOnly Property Models As IEnumerable(Of Object()) =
        {"4438", "4412", "4416", "4432"}.Select(Function(Model) New Object() {Model})

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub IdentifyAnswersWithTheModel(Model As String)
        Using R As New Rig()
            Dim Lamp = R.Lamp(Model)
            ' The flag is set first, so the test shows that a successful Identify clears it.
            Lamp.HasCommunicationError = True
            Dim ans As String = "", errs As String = ""
            Lamp.Identify(ans, errs)
            Assert.Equal("", errs)
            Assert.StartsWith("IES" & Model & " 0000", ans)
            Assert.False(Lamp.HasCommunicationError)
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub SetLightThenUpdateStatusShowsTheLevelAndTemperature(Model As String)
        Using R As New Rig()
            Dim Lamp = R.Lamp(Model)
            Rig.StandInLamp(Model).Temperature = 41
            Lamp.SetLight(eLightRequest.FullLight)
            ' Full light reaches Level 3 on every model; the status answer then carries the
            ' temperature of 41.
            Rig.PumpUntil(Function() Rig.StandInLamp(Model).Level = 3)
            Lamp.UpdateStatus()
            Rig.PumpUntil(Function() Lamp.Status.Temperature = 41)
            Assert.Equal(eLightLevel.Full, Lamp.Status.LightLevel)
            Assert.False(Lamp.Status.IsOutDated)
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub BroadcastCmdOfEachModelSwitchesEveryLamp(Model As String)
        Using R As New Rig()
            Dim Lamp = R.Lamp(Model)
            R.Tcp.BoadcastCmd(Lamp.BroadcastCmd(eLightRequest.LowLight))
            Rig.PumpUntil(Function() Rig.StandIn.Lamps.Values.All(Function(L) L.Level = 1))
            R.Tcp.BoadcastCmd(Lamp.BroadcastCmd(eLightRequest.LightOff))
            Rig.PumpUntil(Function() Rig.StandIn.Lamps.Values.All(Function(L) L.Level = 0))
        End Using
    End Sub

    ''' <summary>
    ''' Rows: light values 0, 9, 10 and 20 give Off, Low, Med and Full, and status bits 80, 40 and
    ''' 20 give over-temperature, temperature warning and hardware fail.
    ''' </summary>
    <Theory>
    <InlineData(0, &H80, eLightLevel.Off, True, False, False)>
    <InlineData(9, &H40, eLightLevel.Low, False, True, False)>
    <InlineData(10, &H20, eLightLevel.Med, False, False, True)>
    <InlineData(20, 0, eLightLevel.Full, False, False, False)>
    Public Sub Ies4438StatusReadsTheLightThresholdsAndStatusBits(LightValue As Integer, Bits As Integer, Level As eLightLevel,
                                                                 Over As Boolean, Warning As Boolean, Fail As Boolean)
        Using R As New Rig()
            Dim Lamp = R.Lamp("4438")
            Dim StandInLamp = Rig.StandInLamp("4438")
            ' With power level 3 in its config block, the stand-in reports its level as the light value.
            StandInLamp.Config = StandInLamp.Config.Substring(0, 24) & "03" & StandInLamp.Config.Substring(26)
            StandInLamp.Level = LightValue
            StandInLamp.StatusBits = Bits
            Lamp.UpdateStatus()
            Rig.PumpUntil(Function() Not Lamp.Status.IsOutDated)
            Dim S = Lamp.Status
            Assert.Equal({Level, Over, Warning, Fail}, {S.LightLevel, S.IsOverTemperature, S.IsTemperatureWarning, S.IsHardwareFail})
        End Using
    End Sub

    <Fact>
    Public Sub Ies4416ToleratesTwoFailedStatusPollsAndFlagsTheThird()
        Using R As New Rig()
            Dim Lamp = R.Lamp("4416")
            ' The same lock that Answer takes, so the removal cannot race a command; 0303 then
            ' gets no answer.
            SyncLock Rig.StandIn.Lamps
                Rig.StandIn.Lamps.Remove("0303")
            End SyncLock
            Try
                For Failure = 1 To 3
                    Dim Failures = Failure
                    Lamp.UpdateStatus()
                    ' Each failed poll must log one more "tolerated" message; only the third sets
                    ' HasCommunicationError.
                    Rig.PumpUntil(Function() R.Logged.Where(Function(M) M.Contains("tolerated")).Count = Failures)
                    Assert.Equal(Failures = 3, Lamp.HasCommunicationError)
                Next
            Finally
                R.Lamp("4416")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Ies4432TellsFullFromMedByTheLevelOfCmdFullLight()
        Using R As New Rig()
            Dim Lamp = R.Lamp("4432")
            DirectCast(Lamp, Ies4432).Configuration.CmdFullLight = "CLMP02"
            Lamp.SetLight(eLightRequest.FullLight)
            Rig.PumpUntil(Function() Rig.StandInLamp("4432").Level = 2)
            Lamp.UpdateStatus()
            Rig.PumpUntil(Function() Not Lamp.Status.IsOutDated)
            Assert.Equal(eLightLevel.Full, Lamp.Status.LightLevel)
            Rig.StandInLamp("4432").Level = 3
            Lamp.UpdateStatus()
            Rig.PumpUntil(Function() Lamp.Status.LightLevel = eLightLevel.Med)
        End Using
    End Sub

    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub LightCommandsAreDroppedUntilTheCommunicationErrorIsCleared(Model As String)
        Using R As New Rig()
            Dim Lamp = R.Lamp(Model)
            Lamp.HasCommunicationError = True
            Lamp.SetLight(eLightRequest.FullLight)
            Rig.Pump(400)
            Assert.Equal(0, Rig.StandInLamp(Model).Level)
            Lamp.HasCommunicationError = False
            Lamp.SetLight(eLightRequest.FullLight)
            Rig.PumpUntil(Function() Rig.StandInLamp(Model).Level = 3)
        End Using
    End Sub

    <Theory>
    <InlineData("4412", "0000")>
    <InlineData("4438", "ZZ2300")>
    Public Sub AShortOrNonHexStatusAnswerFlagsTheError(Model As String, Answer As String)
        Using Fake As New FakeUdpLamp("127.0.0.3", Function(Cmd) Answer)
            Using R As New Rig()
                Dim Udp = R.Open(New clComInterfaceUdp(), "127.0.0.3")
                Dim Lamp = R.Lamp(Model, Udp)
                Lamp.UpdateStatus()
                Rig.PumpUntil(Function() Lamp.HasCommunicationError)
                Udp.Close("")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Ies4432GetLampBatteryReadsAPluggedModuleAndNothingForAnUnpluggedOne()
        Using R As New Rig()
            Dim Lamp = DirectCast(R.Lamp("4432"), Ies4432)
            ' GBST answers the module, its charge and 36 zeros, so BatInfo(1) is the charge of 30,
            ' low enough for the battery warning.
            Rig.StandInLamp("4432").Batteries(1) = 30
            Dim BatInfo As Byte() = Nothing
            Lamp.GetLampBattery(1, BatInfo)
            Assert.Equal(30, BatInfo(1))
            Assert.Equal(30, Lamp.Status.Battery)
            Assert.True(Lamp.Status.IsBatteryWarning)
            Lamp.GetLampBattery(2, BatInfo)
            Assert.Null(BatInfo)
            Assert.False(Lamp.HasCommunicationError)
        End Using
    End Sub

    <Fact>
    Public Sub Ies4438SimulationModeWorksWithNoInterface()
        ' No ComInterface is set, yet Identify answers and SetLight changes Status at once, with
        ' no pumping.
        Dim Lamp As IesLamp = New IES4438(New IniParams With {.Model = "4438", .Serial = "AA01"}) With {.Selected = True}
        Dim ans As String = "", errs As String = ""
        Lamp.Identify(ans, errs)
        Assert.Equal("4438AA01AA000000", ans)
        Lamp.SetLight(eLightRequest.LowLight)
        Assert.Equal(eLightLevel.Low, Lamp.Status.LightLevel)
        Assert.False(Lamp.Status.IsOutDated)
    End Sub
End Class
