''' <summary>
''' Ies 4412 lamp class definition
''' </summary>
''' <remarks></remarks>
Public Class Ies4412
    Implements IesDevice
    Implements IesLamp

    ''' <summary>
    ''' Communication channel used both for direct synchronous exchanges (RemoteCmd) and for queued
    ''' jobs (ComJobs, PriorityComJobs). It must be assigned before any command method runs.
    ''' </summary>
    Private mComInterface As clComInterface
    Private mGlobalIndex As Integer
    Private mGroupIndex As Integer
    ''' <summary>
    ''' Identify, the completion callback, ReadConfig and SetBasicParams set this on a failed or
    ''' malformed exchange. While it is True, SetLight, GetBasicParams and SetBasicParams return
    ''' without sending anything.
    ''' </summary>
    Private mHasCommunicationError As Boolean = False

    Private mDisplayGridLocation As Point
    ''' <summary>
    ''' Gates SetLight and UpdateStatus, and decides whether Status reports its snapshot as current.
    ''' </summary>
    Private mSelected As Boolean = False

    Private mIniParams As IniParams
    ''' <summary>
    ''' ConfigFromXml replaces this only after a successful parse with model "4412". It supplies the
    ''' light command strings for SetLight and BroadcastCmd.
    ''' </summary>
    Public Configuration As New Ies4412Config

    WriteOnly Property LogFunction As mLog Implements IesDevice.Log
        Set(value As mLog)
            ' The completion callback logs through this delegate at level 2 on each failure it
            ' handles.
            Log = value
        End Set
    End Property

    Public Property ComInterface As clComInterface Implements IesDevice.ComInterface
        Get
            Return Me.mComInterface
        End Get
        Set(ByVal Value As clComInterface)
            Me.mComInterface = Value
        End Set
    End Property

    Public Property GlobalIndex As Integer Implements IesDevice.GlobalIndex
        Get
            Return Me.mGlobalIndex
        End Get
        Set(ByVal Value As Integer)
            Me.mGlobalIndex = Value
        End Set
    End Property

    Public Property GroupIndex As Integer Implements IesDevice.GroupIndex
        Get
            Return Me.mGroupIndex
        End Get
        Set(ByVal Value As Integer)
            Me.mGroupIndex = Value
        End Set
    End Property

    Public Property HasCommunicationError As Boolean Implements IesDevice.HasCommunicationError
        Get
            Return Me.mHasCommunicationError
        End Get
        Set(ByVal Value As Boolean)
            ' The command methods write the field directly and so skip the counter reset below;
            ' only this setter clears GstsErrorCounter together with the flag.
            Me.mHasCommunicationError = Value
            If Value = False Then
                GstsErrorCounter = 0 'Normalerweise bei Reset der Kommunikation
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the outdated flag into mStatus on every read before returning it. Only selected lamps
    ''' are polled by UpdateStatus, so an unselected lamp's snapshot is reported as outdated.
    ''' </summary>
    Public ReadOnly Property Status As tStatus Implements IesDevice.Status
        Get
            'By default an old status is regarded as out dated
            mStatus.IsOutDated = True
            'If device is selected, the status is regarded as current:
            If mSelected = True Then
                mStatus.IsOutDated = False
            End If
            Return mStatus
        End Get
    End Property

    Public ReadOnly Property IniParams As IniParams
        Get
            Return mIniParams
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IesDevice.Name
        Get
            ' Name, Serial and Model come straight from the INI parameters given to the
            ' constructor; Serial is also the address prefix of each serial-addressed command.
            Return mIniParams.Name
        End Get
    End Property

    Public ReadOnly Property Serial As String Implements IesDevice.Serial
        Get
            Return mIniParams.Serial
        End Get
    End Property

    Public ReadOnly Property Model As String Implements IesDevice.Model
        Get
            Return mIniParams.Model
        End Get
    End Property

    Public Property DisplayGridLocation As Point Implements IesDevice.DisplayGridLocation
        Get
            Return mDisplayGridLocation
        End Get
        Set(value As Point)
            mDisplayGridLocation = value
        End Set
    End Property

    Public Property Selected As Boolean Implements IesDevice.Selected
        Get
            Return mSelected
        End Get
        Set(value As Boolean)
            mSelected = value
        End Set
    End Property

    Private Log As mLog
    Private GstsErrorCounter As Integer = 0
    Private mStatus As tStatus
    Private ComJob As IesComJob
    Private SimulatedLightLevel As Integer = 0

    ''' <summary>
    ''' The INI parameters fix identity and grid position. Status starts with the current time,
    ''' battery at 100 and no corrupted-answer flag; other status fields keep their defaults.
    ''' </summary>
    Public Sub New(P As IniParams)
        mIniParams = P
        mDisplayGridLocation = P.LampGridColRow
        mStatus.TimeStamp = Now
        mStatus.Battery = 100
        mStatus.IsAnswerCorrupted = False
    End Sub

    ''' <summary>
    ''' Sets the device configuration from a XML text
    ''' </summary>
    ''' <remarks></remarks>
    WriteOnly Property ConfigFromXml As String Implements IesDevice.ConfigFromXml
        Set(value As String)
            ' Deserializing into a temporary means a parse failure or a wrong model leaves the
            ' current Configuration untouched.
            Dim SR As IO.StringReader = New IO.StringReader(value)
            Dim DataDummy As Ies4412Config
            Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(Ies4412Config)) 'XML Daten werden in X412 Strukturtyp geschrieben
            Try
                DataDummy = xs.Deserialize(SR) 'Daten aus XML Datei lesen
            Catch ex As Exception
                mStatus.IsConfigurationFailed = True
                Exit Property
            End Try
            ' For example, XML with Model "4413" sets IsConfigurationFailed and keeps the old
            ' Configuration, while "4412" is accepted.
            If DataDummy.Model <> "4412" Then
                mStatus.IsConfigurationFailed = True
                Exit Property 'Einlesen fehlgeschlagen
            Else 'Einlesen erfolgreich
                Configuration = DataDummy
                ' CheckAndWarn and SendAndApply both clear the failure flag. With UseLampInternal
                ' the new configuration is still stored, but the flag keeps its previous value.
                If DataDummy.ConfigurationMethod = Ies4412Config.ConfigMethods.CheckAndWarn Then
                    mStatus.IsConfigurationFailed = False
                ElseIf DataDummy.ConfigurationMethod = Ies4412Config.ConfigMethods.SendAndApply Then
                    mStatus.IsConfigurationFailed = False
                Else 'Config Method = Ies4412Config.ConfigMethods.UseLampInternal
                    Exit Property
                End If
            End If
        End Set
    End Property

    Sub Identify(ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        ' Shorthand that passes a timeout of 500 to the full overload.
        Identify(500, ans, errs)
    End Sub

    Sub Identify(Timeout As Integer, ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        ans = ""
        ' Synchronous IDFY exchange addressed by serial. Answer and error text come back through
        ' the ByRef arguments, so the caller sees them as well.
        ComInterface.RemoteCmd("#" & Serial & "IDFY" & vbLf, ans, errs, Timeout)
        If errs <> "" Then
            mHasCommunicationError = True
        Else
            ' A valid reply has at least 8 characters and starts with "IES4412". For example,
            ' "IES4412 V1" passes, but "IES4412" alone has only 7 characters and is flagged as an
            ' error.
            If ans.Length >= 8 Then
                If ans.Substring(0, 7) = "IES4412" Then
                    mHasCommunicationError = False
                Else
                    mHasCommunicationError = True
                End If
            Else
                mHasCommunicationError = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears temporary status function bits
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearFunctionBits() Implements IesDevice.ClearFunctionBits
        ' Resets only these warning and corruption flags; temperature, level, timestamp and
        ' battery stay. The next status read sets IsTemperatureWarning again when it applies.
        mStatus.IsTemperatureWarning = False
        mStatus.IsBatteryWarning = False
        mStatus.IsSyncWarning = False
        mStatus.IsAnswerCorrupted = False
    End Sub

    ''' <summary>
    ''' Uses address 0000 in place of a serial to reach all lamps. Light off reuses the first four
    ''' characters of CmdFullLight plus "00": with the default "LAMP03" the result is "#0000LAMP00"
    ''' and a line feed. An unlisted level keeps "LAMP00".
    ''' </summary>
    Function BroadcastCmd(Level As eLightRequest) As String Implements IesLamp.BroadcastCmd
        Dim Cmd As String = "LAMP00"
        Select Case Level
            Case eLightRequest.LightOff
                Cmd = Configuration.CmdFullLight.Substring(0, 4) & "00"
            Case eLightRequest.LowLight
                Cmd = Configuration.CmdSetupLight 'Übergabe aus configFile
            Case eLightRequest.FullLight
                Cmd = Configuration.CmdFullLight 'Übergabe aus configFile
        End Select
        Return "#" & "0000" & Cmd & vbLf
    End Function

    ''' <summary>
    ''' Sets the lamp light in three levels (0-2)
    ''' </summary>
    ''' <param name="Level">Required lamp level</param>
    ''' <remarks></remarks>'Level:0-2
    Sub SetLight(Level As eLightRequest) Implements IesLamp.SetLight

        Dim sCmd As String = "LAMP00" 'Cmd = 00 -> Lamp off
        ' Unselected lamps and lamps with a pending communication error are skipped silently; no
        ' job is queued and the status level stays unchanged.
        If mSelected = False Then Exit Sub
        If mHasCommunicationError Then Exit Sub
        '$<Selektierte Lampen Lichtlevel setzen
        Select Case Level
            Case eLightRequest.LightOff
                ' The off command takes its prefix from the configured full-light command, so
                ' "LAMP03" gives "LAMP00".
                sCmd = Configuration.CmdFullLight.Substring(0, 4) & "00" 'String " LAMP00"
                SimulatedLightLevel = 0
            Case eLightRequest.LowLight
                SimulatedLightLevel = 1
                sCmd = Configuration.CmdSetupLight 'Übergabe aus configFile
            Case eLightRequest.FullLight
                ' SimulatedLightLevel records the requested level locally as 0, 1 or 3 and is cast
                ' to eLightLevel at the end; the lamp's reply does not confirm it.
                SimulatedLightLevel = 3
                sCmd = Configuration.CmdFullLight 'Übergabe aus configFile
            Case Else
                SimulatedLightLevel = 0
                sCmd = "LAMP00" 'Cmd = 00 -> Lamp off
        End Select
        ' Each call builds a fresh job object. The ComJob field keeps only the most recent one,
        ' while the queue holds the earlier ones.
        ComJob = New IesComJob
        ComJob.Answer = ""
        ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeoutUdp)
        ComJob.UdpRetries = 2
        ComJob.ProcessTag = 0
        ComJob.ErrStr = ""
        ComJob.CompletionCallback = AddressOf CmdCompletionCallback
        ComJob.Cmd = "#" & Serial & sCmd & vbLf
        ComJob.Status = eComJobStatus.SendCmd 'Start ComJob
        ComJob.ProcessTag = 88
        ' Light commands go to the priority queue and status polls to the normal one. The job runs
        ' asynchronously and reports back through CmdCompletionCallback.
        ComInterface.PriorityComJobs.Enqueue(ComJob)
        ' The level is written to status as soon as the job is queued, before the job completes
        ' and whether or not it later fails.
        mStatus.LightLevel = CType(SimulatedLightLevel, eLightLevel)

    End Sub

    Sub UpdateStatus() Implements IesDevice.UpdateStatus
        ' Polls only selected lamps and, unlike SetLight, still polls while the
        ' communication-error flag is set.
        If mSelected Then '$<Get Device Status ... 
            ComJob = New IesComJob
            ComJob.Answer = ""
            ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeoutUdp)
            ' Status polls get one retry; light commands get two.
            ComJob.UdpRetries = 1
            ComJob.ProcessTag = 0
            ComJob.ErrStr = ""
            ComJob.CompletionCallback = AddressOf CmdCompletionCallback
            ComJob.Cmd = "#" & Serial & "GSTS" & vbLf
            ComJob.Status = eComJobStatus.SendCmd 'Start ComJob
            ' Tag 100 selects the status-parsing branch in CmdCompletionCallback.
            ComJob.ProcessTag = 100 'GSTS
            ComInterface.ComJobs.Enqueue(ComJob)
        End If
    End Sub

    ''' <summary>
    ''' The communication layer calls this when a queued job finishes. Error text marks the lamp
    ''' faulty and is logged; otherwise the ProcessTag selects the parsing, and the results go into
    ''' mStatus. On most paths the job's tag is cleared and its status set to Idle afterwards.
    ''' </summary>
    Private Sub CmdCompletionCallback(ComJob As IesComJob)
        Try
            If ComJob.ErrStr <> "" Then
                Log.Invoke(2, "Cmd <" & ComJob.Cmd & "> failed: " & ComJob.ErrStr)
                ' Clearing ErrStr after logging keeps a stale error off the job object.
                ComJob.ErrStr = ""
                mHasCommunicationError = True 'CmdCallback
                ComJob.Status = eComJobStatus.Idle
            Else
                Select Case ComJob.ProcessTag
                    Case 100 'GSTS
                        ' GSTS answer as read here: characters 0 to 3 are four hex digits of
                        ' status bits, and characters 4 and 5 are two hex digits of temperature; 8
                        ' characters is the minimum accepted.
                        If ComJob.Answer.Length < 8 Then
                            Log.Invoke(2, "Answer from <" & ComJob.Cmd & "> too short: " & ComJob.Answer)
                            mHasCommunicationError = True 'CmdCallback
                            Exit Sub
                        End If
                        ' UInt16.Parse throws on non-hex text, which lands in the Catch below and
                        ' flags a communication error.
                        Dim StatusBits As UShort = UInt16.Parse(ComJob.Answer.Substring(0, 4), Globalization.NumberStyles.AllowHexSpecifier)

                        Dim TemperatureValue As Byte
                        ' For example, "3C" gives 60, which is above 50, so the temperature
                        ' warning is set, while "32" gives 50 and clears it. Non-hex temperature
                        ' text flags an error without throwing.
                        If Byte.TryParse(ComJob.Answer.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, TemperatureValue) Then
                            mStatus.Temperature = TemperatureValue 'CmdCallback
                            If mStatus.Temperature > 50 Then
                                mStatus.IsTemperatureWarning = True
                            Else
                                mStatus.IsTemperatureWarning = False
                            End If
                        Else
                            mHasCommunicationError = True 'CmdCallback
                        End If
                        ' The timestamp comes from the job, even when temperature parsing failed.
                        mStatus.TimeStamp = ComJob.TimeStamp 'Set time stamp to time of procuring the status

                        ' The counter is cleared only when no error is pending; the flag itself is
                        ' not reset here. Within this class, only a good Identify reply or the
                        ' HasCommunicationError setter clears it.
                        If mHasCommunicationError = False Then
                            GstsErrorCounter = 0
                        End If

                End Select
                ' Tags other than 100, such as SetLight's 88, need no parsing and reach this reset
                ' directly.
                ComJob.ProcessTag = 0 'CmdCallback
                ComJob.Status = eComJobStatus.Idle
            End If
        Catch ex As Exception
            ' A parse exception, such as a status answer that is not hex, flags the error like a
            ' failed job.
            Log.Invoke(2, "Exception in Lamp-CmdCallback: " & ex.Message & vbCrLf)
            mHasCommunicationError = True
            ComJob.Status = eComJobStatus.Idle
        End Try
    End Sub

    ''' <summary>
    ''' Reads the device config data (based on the x412 systems config read function).
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetBasicParams()
        ' Skips the read while an error is pending; otherwise it does the same as ReadConfig.
        If mHasCommunicationError Then Exit Sub

        ReadConfig()

    End Sub

    ''' <summary>
    ''' Writes the device config data (based on the x412 systems config data).
    ''' Byte 0x08 (command) is fixed by config data length, in this case 0x1B = 27(dec).
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetBasicParams()
        Dim ans As String = ""
        Dim errs As String = ""
        Dim Cmd As String

        If mHasCommunicationError Then Exit Sub

        ' Reads the lamp's block into DeviceConfig first; the write below sends DeviceConfig's
        ' fields back.
        ReadConfig()

        ' The payload is hex text: the length byte 1B, then the fields in the same order and
        ' widths that ReadConfig parses, two hex digits per Byte and four per UInt16. For example,
        ' a SyncDelay0 of 500 becomes "01F4", and the fields total 52 characters.
        Cmd = (&H1B).ToString("X02")
        With DeviceConfig
            Cmd &= .SyncEdge.ToString("X02")
            Cmd &= .SyncMode.ToString("X02")
            Cmd &= .SyncFrequency.ToString("X02")
            Cmd &= .SyncDelay0.ToString("X04")
            Cmd &= .SyncPulseWidth0.ToString("X04")
            Cmd &= .SyncDelay1.ToString("X04")
            Cmd &= .SyncPulseWidth1.ToString("X04")
            Cmd &= .SyncDelay2.ToString("X04")
            Cmd &= .SyncPulseWidth2.ToString("X04")
            Cmd &= .SetupMode.ToString("X02")
            Cmd &= .SetupOnDuration.ToString("X02")
            Cmd &= .SetupPower.ToString("X02")
            Cmd &= .StartMode.ToString("X02")
            Cmd &= .StartPower.ToString("X02")
            Cmd &= .LampOnTimeLimit.ToString("X02")
            Cmd &= .LampOnTrailingDuration.ToString("X02")
            Cmd &= .ReadyMode.ToString("X02")
            Cmd &= .SearchDelay.ToString("X02")
            Cmd &= .DevicePowerOffTrailingDuration.ToString("X02")
            Cmd &= .SpecialFunctionSettings.ToString("X02")
        End With

        ' Only an exact "OK" answer counts as success. Any other text, including an empty answer,
        ' flags an error.
        ComInterface.RemoteCmd("#" & Serial & "WRCF" & Cmd & vbLf, ans, errs)
        If errs <> "" OrElse ans <> "OK" Then
            mHasCommunicationError = True
        End If

    End Sub

    ''' <summary>
    ''' Sends RDCF synchronously and decodes the hex answer into DeviceConfig. A failed exchange, a
    ''' wrong length byte, or a short or non-hex block sets the error flag instead.
    ''' </summary>
    Public Sub ReadConfig()
        Dim ans As String = ""
        Dim errs As String = ""

        ComInterface.RemoteCmd("#" & Serial & "RDCF" & vbLf, ans, errs)
        ' An answer that does not start with two hex chars, such as "ERR" or an empty one, flags
        ' an error like a failed read.
        If errs <> "" OrElse ans.Length < 2 OrElse Not ans.Substring(0, 2).All(AddressOf Uri.IsHexDigit) Then
            mHasCommunicationError = True
        Else
            ' The leading length byte must equal 1B. Any other value flags an error and shows a
            ' modal message box.
            Dim Datalen As Byte = Byte.Parse(ans.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
            If Datalen <> &H1B Then
                mHasCommunicationError = True
                MsgBox("Controller config data block is incompatible with this software revision.")
            ElseIf ans.Length < 54 OrElse Not ans.Substring(0, 54).All(AddressOf Uri.IsHexDigit) Then
                ' A short or non-hex block flags an error and leaves DeviceConfig as it was.
                mHasCommunicationError = True
            Else
                ' Offsets count from after the two-character length byte, and each field starts at
                ' Ofs plus the widths before it. For example, SyncDelay0 occupies characters 8 to
                ' 11, and the last field ends at 2 + 50 + 2 = 54, which matches the length check.
                Dim Ofs As Byte = 2
                With DeviceConfig
                    .SyncEdge = Byte.Parse(ans.Substring(Ofs + 0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncMode = Byte.Parse(ans.Substring(Ofs + 2, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncFrequency = Byte.Parse(ans.Substring(Ofs + 4, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncDelay0 = UInt16.Parse(ans.Substring(Ofs + 6, 4), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncPulseWidth0 = UInt16.Parse(ans.Substring(Ofs + 10, 4), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncDelay1 = UInt16.Parse(ans.Substring(Ofs + 14, 4), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncPulseWidth1 = UInt16.Parse(ans.Substring(Ofs + 18, 4), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncDelay2 = UInt16.Parse(ans.Substring(Ofs + 22, 4), Globalization.NumberStyles.AllowHexSpecifier)
                    .SyncPulseWidth2 = UInt16.Parse(ans.Substring(Ofs + 26, 4), Globalization.NumberStyles.AllowHexSpecifier)
                    .SetupMode = Byte.Parse(ans.Substring(Ofs + 30, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .SetupOnDuration = Byte.Parse(ans.Substring(Ofs + 32, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .SetupPower = Byte.Parse(ans.Substring(Ofs + 34, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .StartMode = Byte.Parse(ans.Substring(Ofs + 36, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .StartPower = Byte.Parse(ans.Substring(Ofs + 38, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .LampOnTimeLimit = Byte.Parse(ans.Substring(Ofs + 40, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .LampOnTrailingDuration = Byte.Parse(ans.Substring(Ofs + 42, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .ReadyMode = Byte.Parse(ans.Substring(Ofs + 44, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .SearchDelay = Byte.Parse(ans.Substring(Ofs + 46, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .DevicePowerOffTrailingDuration = Byte.Parse(ans.Substring(Ofs + 48, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    .SpecialFunctionSettings = Byte.Parse(ans.Substring(Ofs + 50, 2), Globalization.NumberStyles.AllowHexSpecifier)
                End With

            End If

        End If
    End Sub

    ''' <summary>
    ''' Holds the last block decoded by ReadConfig and encoded by SetBasicParams; Ies4412Config does
    ''' not feed it.
    ''' </summary>
    Private DeviceConfig As tConfig4412

    ''' <summary>
    ''' Field order and widths mirror the RDCF/WRCF block: 14 Byte fields of two hex digits each and
    ''' six UInt16 fields of four, 52 characters in all.
    ''' </summary>
    Structure tConfig4412
        Dim SyncEdge As Byte
        Dim SyncMode As Byte
        Dim SyncFrequency As Byte
        Dim SyncDelay0 As UInt16
        Dim SyncPulseWidth0 As UInt16
        Dim SyncDelay1 As UInt16
        Dim SyncPulseWidth1 As UInt16
        Dim SyncDelay2 As UInt16
        Dim SyncPulseWidth2 As UInt16
        Dim SetupMode As Byte
        Dim SetupOnDuration As Byte
        Dim SetupPower As Byte
        Dim StartMode As Byte
        Dim StartPower As Byte
        Dim LampOnTimeLimit As Byte
        Dim LampOnTrailingDuration As Byte
        Dim ReadyMode As Byte
        Dim SearchDelay As Byte
        Dim DevicePowerOffTrailingDuration As Byte
        Dim SpecialFunctionSettings As Byte
    End Structure


End Class

''' <summary>
''' XML-serializable settings read by ConfigFromXml. The lamp class reads Model, ConfigurationMethod
''' and the two command strings from it.
''' </summary>
<Serializable>
Public Class Ies4412Config

    'ContainerProperties
    Public ConfigurationName As String
    Public Model As String
    ''' <summary>
    ''' Numbering starts at 1, so a field left at 0 matches none of the three members; New sets
    ''' UseLampInternal explicitly.
    ''' </summary>
    Public Enum ConfigMethods
        UseLampInternal = 1
        CheckAndWarn = 2
        SendAndApply = 3
    End Enum
    Public ConfigurationMethod As ConfigMethods

    'Lamp Properties
    Public CmdSetupLight As String
    Public CmdFullLight As String

    ''' <summary>
    ''' f = Frequency / Follow Edge / smart PLL / continuous
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum SyncModes
        ''' <summary>
        ''' ContEna has both the FollowEdge bit and the Cont bit set, since &amp;H11 = &amp;H10 Or
        ''' &amp;H1.
        ''' </summary>
        FollowEdge = &H1
        SmartPll = &H2
        Cont = &H10
        ContEna = &H11
    End Enum

    ''' <summary>
    ''' Sync Freq = 10...50 Maximum pulse width OFF, ON
    ''' </summary>
    ''' <remarks></remarks>
    Public SyncMode As SyncModes
    'Pulse width ON = 100...200 Maximum pulse width ON in uSec
    Public PulseWidth As UShort 'Defines ON time in cont. mode
    'LampOnTimeLimit = 0...30 Maximum lamp operating time in minutes
    Public LampOnTimeLimit As Byte
    '0 = normal mode / 1 = Freeze at current level
    Public SpecialFunctionSettings As Byte

    Public Comments As String

    ''' <summary>
    ''' With the default model "4412", a serialized default passes ConfigFromXml's model check. The
    ''' commands LAMP01 and LAMP03 serve setup light and full light.
    ''' </summary>
    Public Sub New()
        Model = "4412"
        ConfigurationName = "Default"
        ConfigurationMethod = ConfigMethods.UseLampInternal
        CmdSetupLight = "LAMP01"
        CmdFullLight = "LAMP03"
        SyncMode = SyncModes.FollowEdge
        PulseWidth = 250
        LampOnTimeLimit = 0
        SpecialFunctionSettings = 0
        Comments = ""
    End Sub

    Public Sub WriteToFile(Filename As String)
        ' Appends ".xml" to the given name, so "Lamp1" writes "Lamp1.xml".
        Dim Writer As New IO.StreamWriter(Filename & ".xml")
        Dim x As New Xml.Serialization.XmlSerializer(GetType(Ies4412Config)) 'XML Daten werden in X412 Strukturtyp geschrieben
        x.Serialize(Writer, Me)
        Writer.Close()
    End Sub

End Class
