' Drives two models of network lamp, each addressed by a command of the form "#" + serial +
' keyword + line feed. Light and status requests are queued as IesComJob objects, and
' CmdCompletionCallback parses their hex answers into the cached tStatus. Identify, ReadConfig,
' GetLampBattery and the XML configuration setters call RemoteCmd directly and wait for the
' answer. The communication-error flag is shared state: several senders return early while it is
' set, and Identify or the HasCommunicationError setter can clear it. Status reads as outdated
' until a status answer has been parsed since the last SetLight on a selected device.
' Ies4416Config holds the XML-serialized settings that ConfigFromXml loads.
Option Strict Off
Option Explicit On

''' <summary>
''' Model 4416 lamp. It keeps the last parsed status, the XML configuration used to build light
''' commands, and a field-by-field copy of the controller's hex config block in DeviceConfig.
''' </summary>
Public Class Ies4416
    Implements IesLamp


    ''' <summary>
    ''' structure according to memory config of micro
    ''' </summary>
    ''' <remarks></remarks>
    Structure tConfig4416
        ''' <summary>
        ''' Field order matches the order of the hex block after its version byte in ReadConfig and
        ''' SetBasicParams. Each Byte takes two hex characters and each UShort takes four.
        ''' </summary>
        Dim SyncEdge As Byte
        Dim SyncMode As Byte
        Dim SyncFrequency As Byte
        Dim SyncDelay0 As UShort
        Dim SyncPulseWidth0 As UShort
        Dim SyncDelay1 As UShort
        Dim SyncPulseWidth1 As UShort
        Dim SyncDelay2 As UShort
        Dim SyncPulseWidth2 As UShort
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

#Region "properties and fields"

    Private mComInterface As clComInterface
    Private mGlobalIndex As Integer
    Private mGroupIndex As Integer
    Private mHasCommunicationError As Boolean = False
    Private mDisplayGridLocation As System.Drawing.Point
    Private mSelected As Boolean = False
    Private mIniParams As IniParams
    ''' <summary>
    ''' ConfigFromXml replaces this object as a whole. CmdFullLight and CmdSetupLight supply the
    ''' light commands, and CmdFullLight needs at least four characters because the off command is
    ''' built from its first four.
    ''' </summary>
    Public Configuration As New Ies4416Config

    Private Log As mLog
    ''' <summary>
    ''' Must be assigned before any queued job completes, because CmdCompletionCallback calls Log on
    ''' every error and exception path without checking it.
    ''' </summary>
    Public WriteOnly Property LogTarget As mLog Implements IesDevice.Log
        Set(ByVal value As mLog)
            Log = value
        End Set
    End Property
    Public Property ComInterface() As clComInterface Implements IesDevice.ComInterface
        Get
            Return mComInterface
        End Get
        Set(ByVal value As clComInterface)
            mComInterface = value
        End Set
    End Property

    Public Property GlobalIndex() As Integer Implements IesDevice.GlobalIndex
        Get
            Return mGlobalIndex
        End Get
        Set(ByVal value As Integer)
            mGlobalIndex = value
        End Set
    End Property

    Public Property GroupIndex() As Integer Implements IesDevice.GroupIndex
        Get
            Return mGroupIndex
        End Get
        Set(ByVal value As Integer)
            mGroupIndex = value
        End Set
    End Property

    Public Property HasCommunicationError() As Boolean Implements IesDevice.HasCommunicationError
        Get
            Return mHasCommunicationError
        End Get
        Set(ByVal value As Boolean)
            mHasCommunicationError = value
            ' Clearing the flag also restarts the tolerance count for failed status polls, so a
            ' cleared device again gets two tolerated GSTS failures before it is flagged.
            If value = False Then
                GstsErrorCounter = 0
            End If
        End Set
    End Property

    Private mStatus As tStatus
    Public ReadOnly Property Status() As tStatus Implements IesDevice.Status
        Get
            ' The result is fresh only when the lamp is selected and a status answer was parsed
            ' after the last SetLight call, which resets IsStatusRefreshed. In every other case
            ' IsOutDated is true.
            mStatus.IsOutDated = True
            If mSelected Then
                If IsStatusRefreshed Then mStatus.IsOutDated = False
            End If
            Return mStatus
        End Get
    End Property

    Public ReadOnly Property IniParams() As IniParams
        Get
            Return mIniParams
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IesDevice.Name
        Get
            Return mIniParams.Name
        End Get
    End Property

    Public ReadOnly Property Serial() As String Implements IesDevice.Serial
        Get
            Return mIniParams.Serial
        End Get
    End Property

    Public ReadOnly Property Model() As String Implements IesDevice.Model
        Get
            Return mIniParams.Model
        End Get
    End Property

    Public Property DisplayGridLocation() As Point Implements IesDevice.DisplayGridLocation
        Get
            Return mDisplayGridLocation
        End Get
        Set(value As Point)
            mDisplayGridLocation = value
        End Set
    End Property

    Public Property Selected() As Boolean Implements IesDevice.Selected
        Get
            Return mSelected
        End Get
        Set(ByVal value As Boolean)
            mSelected = value
        End Set
    End Property

    Public WriteOnly Property ConfigFromXml As String Implements IesDevice.ConfigFromXml
        Set(value As String)
            ' A parse failure or a wrong Model sets IsConfigurationFailed and keeps the previous
            ' Configuration. Elements missing from the XML keep the defaults that the
            ' Ies4416Config constructor sets.
            Dim Reader As New IO.StringReader(value)
            Dim Deserializer As New Xml.Serialization.XmlSerializer(GetType(Ies4416Config))
            Dim ConfigDummy As Ies4416Config
            Try
                ConfigDummy = DirectCast(Deserializer.Deserialize(Reader), Ies4416Config)
            Catch Ex As Exception
                mStatus.IsConfigurationFailed = True
                Exit Property
            End Try

            If ConfigDummy.Model <> "4416" Then
                mStatus.IsConfigurationFailed = True
                Exit Property
            End If

            ' The new configuration is installed before the method is checked. UseLampInternal
            ' therefore also takes effect, but it leaves IsConfigurationFailed as it was, while
            ' CheckAndWarn and SendAndApply clear it without sending anything to the lamp.
            Configuration = ConfigDummy
            If ConfigDummy.ConfigurationMethod = Ies4416Config.ConfigMethods.CheckAndWarn Then
                '...nothing to do
                mStatus.IsConfigurationFailed = False
            ElseIf ConfigDummy.ConfigurationMethod = Ies4416Config.ConfigMethods.SendAndApply Then
                mStatus.IsConfigurationFailed = False
            Else
                '...well, what else is possible???
            End If
        End Set
    End Property

#End Region

#Region "public methods to compliant with IesDevice interface"

    ''' <summary>
    ''' P must not be Nothing, because its grid position is read here and Name, Serial and Model
    ''' read it later. The status timestamp starts at construction time until the first status
    ''' answer replaces it.
    ''' </summary>
    Public Sub New(ByVal P As IniParams)
        mIniParams = P
        mDisplayGridLocation = P.LampGridColRow
        mStatus.TimeStamp = Now
        mStatus.IsAnswerCorrupted = False
    End Sub

    Public Sub Identify(ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        ' Uses a fixed timeout of 500, passed through unchanged to RemoteCmd.
        Identify(500, ans, errs)
    End Sub

    Public Sub Identify(ByVal Timeout As Integer, ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        ans = ""
        ' Any transport error marks the device as failed, whatever ans holds.
        ComInterface.RemoteCmd("#" & Serial & "IDFY" + vbLf, ans, errs, Timeout)
        If errs <> "" Then
            mHasCommunicationError = True
            Return
        End If
        ' The length check comes first so that Substring cannot throw. "IES4416" alone is seven
        ' characters and fails, while "IES4416" followed by one more character passes.
        If ans.Length >= 8 Then
            If ans.Substring(0, 7) = "IES4416" Then
                mHasCommunicationError = False
                Return
            End If
        End If
        mHasCommunicationError = True
    End Sub

    Public Sub ClearFunctionBits() Implements IesDevice.ClearFunctionBits
        mStatus.IsTemperatureWarning = False
        mStatus.IsBatteryWarning = False
        mStatus.IsSyncWarning = False
        mStatus.IsAnswerCorrupted = False
    End Sub

    ''' <summary>
    ''' Builds a command for address 0000 instead of this lamp's serial. With the default
    ''' CmdFullLight "LAMP03", FullLight gives "#0000LAMP03" plus line feed, and LightOff gives
    ''' "#0000LAMP00". Any other level keeps the preset "LAMP00".
    ''' </summary>
    Private Function BroadcastCmd(ByVal Level As eLightRequest) As String Implements IesLamp.BroadcastCmd
        Dim Cmd As String = "LAMP00"
        Select Case Level
            Case eLightRequest.LightOff
                Cmd = Configuration.CmdFullLight.Substring(0, 4) & "00"
            Case eLightRequest.LowLight
                Cmd = Configuration.CmdSetupLight
            Case eLightRequest.FullLight
                Cmd = Configuration.CmdFullLight
        End Select
        Return "#0000" & Cmd & vbLf
    End Function

    Private SimulatedLightLevel As Integer = 0
    Dim ComJob As IesComJob

    Private Sub SetLight(ByVal Level As eLightRequest) Implements IesLamp.SetLight
        Dim Cmd As String = "LAMP00"

        ' Clears IsStatusRefreshed before the early exits, so even an ignored request makes Status
        ' report outdated until the next parsed status answer.
        IsStatusRefreshed = False
        If mSelected = False Then Exit Sub
        If mHasCommunicationError Then Exit Sub
        Select Case Level
            Case eLightRequest.LightOff
                Cmd = Configuration.CmdFullLight.Substring(0, 4) & "00"
                ' The recorded levels are 0 for off, 1 for low and 3 for full. They are written to
                ' mStatus.LightLevel when the job is queued, not when the lamp answers, because
                ' this model's status answer carries no lamp state.
                SimulatedLightLevel = 0
            Case eLightRequest.LowLight
                SimulatedLightLevel = 1
                Cmd = Configuration.CmdSetupLight
            Case eLightRequest.FullLight
                SimulatedLightLevel = 3
                Cmd = Configuration.CmdFullLight
            Case Else
                SimulatedLightLevel = 0
                Cmd = "LAMP00"
        End Select
        ComJob = New IesComJob
        ComJob.Answer = ""
        ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeoutUdp)
        ' Light commands get two UDP retries. Status polls get one.
        ComJob.UdpRetries = 2
        ComJob.ProcessTag = 0
        ComJob.ErrStr = ""
        ComJob.CompletionCallback = AddressOf CmdCompletionCallback
        ComJob.Cmd = "#" & Serial & Cmd + vbLf
        ComJob.Status = eComJobStatus.SendCmd
        ' CmdCompletionCallback parses answers only for tag 100. A job tagged 88 goes through the
        ' error handling, or is simply returned to Idle.
        ComJob.ProcessTag = 88
        ' Light commands go to PriorityComJobs, while status polls go to the ordinary ComJobs
        ' queue.
        ComInterface.PriorityComJobs.Enqueue(ComJob)
        mStatus.LightLevel = SimulatedLightLevel
    End Sub


    ''' <summary>
    ''' Queues a GSTS poll only for a selected lamp and does not check the communication-error flag.
    ''' The answer is handled later by CmdCompletionCallback under tag 100.
    ''' </summary>
    Private Sub UpdateStatus() Implements IesDevice.UpdateStatus
        If mSelected Then
            ComJob = New IesComJob
            ComJob.Answer = ""
            ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeoutUdp)
            ComJob.UdpRetries = 1 ' give faster response...
            ComJob.ProcessTag = 0
            ComJob.ErrStr = ""
            ComJob.CompletionCallback = AddressOf CmdCompletionCallback
            ComJob.Cmd = "#" & Serial & "GSTS" + vbLf
            ComJob.Status = eComJobStatus.SendCmd
            ComJob.ProcessTag = 100
            ComInterface.ComJobs.Enqueue(ComJob)
        End If
    End Sub

    ''' <summary>
    ''' Counts consecutive failed GSTS polls. It is reset by a clean status answer or by setting
    ''' HasCommunicationError to False.
    ''' </summary>
    Dim GstsErrorCounter As Integer = 0
    Dim IsStatusRefreshed As Boolean = False
    ''' <summary>
    ''' Handles every job this lamp queues. On success it parses a tag 100 status answer, and it
    ''' returns each handled job to Idle so the queue owner can see it finished.
    ''' </summary>
    Private Sub CmdCompletionCallback(ByVal ComJob As IesComJob)
        Try
            If ComJob.ErrStr <> "" Then
                ' A failed status poll is tolerated twice. Starting from 0, the first and second
                ' failures only log at level 1. The third failure makes the count 3, which is
                ' greater than 2, so the error is logged at level 2 and the device is flagged.
                If ComJob.Cmd.EndsWith("GSTS" & vbLf) Then
                    GstsErrorCounter += 1
                    Log.Invoke(1, "Cmd <" & ComJob.Cmd & "> fail tolerated: " & ComJob.ErrStr)
                    If GstsErrorCounter > 2 Then
                        Log.Invoke(2, "Cmd <" & ComJob.Cmd & "> failed: " & ComJob.ErrStr)
                        ComJob.ErrStr = ""
                        mHasCommunicationError = True
                        ComJob.Status = eComJobStatus.Idle
                    End If
                Else
                    ' Any failed command other than a status poll, such as a light command, flags
                    ' the device at once.
                    Log.Invoke(2, "Cmd <" & ComJob.Cmd & "> failed: " & ComJob.ErrStr)
                    ComJob.ErrStr = ""
                    mHasCommunicationError = True
                    ComJob.Status = eComJobStatus.Idle
                End If
            Else
                Select Case ComJob.ProcessTag
                    Case 100
                        ' second nibble = vollkommen unbrauchbar!
                        ' warum ist third nibble GAR NICHT kodiert?!

                        ' bsp GSTS Len=8: 00500300 --> nach 4000 cycles: 00000300  (commanded OFF, but never flip back...) 
                        '                 88400400 --> then drop: FULL-LED still drives 1000 ... LESS power when OFF (->long debug!)
                        If ComJob.Answer.Length < 8 Then
                            ' The status fields sit at offsets 4 and 6, so an answer must be at
                            ' least eight characters long.
                            Log.Invoke(2, "Answer from <" & ComJob.Cmd & "> too short: " & ComJob.Answer)
                            mHasCommunicationError = True
                            Exit Sub
                        End If
                        ' A non-hex prefix throws here. The outer Catch logs it and flags the
                        ' error, and no status field is updated.
                        Dim FatStatus As UShort = UShort.Parse(ComJob.Answer.Substring(0, 4), System.Globalization.NumberStyles.AllowHexSpecifier)

                        Dim ByteValue As Byte
                        ' Characters 4 and 5 hold the temperature in hex. "33" is 51 and sets the
                        ' warning, while "32" is 50 and does not. For "00500300", temperature is 3
                        ' and battery is 0, so only the battery warning is raised.
                        If Byte.TryParse(ComJob.Answer.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, ByteValue) Then
                            mStatus.Temperature = ByteValue
                            If mStatus.Temperature > 50 Then ' ">" because 50 would be too much, not the exact maximum!
                                mStatus.IsTemperatureWarning = True
                            Else
                                mStatus.IsTemperatureWarning = False
                            End If
                        Else
                            mHasCommunicationError = True
                        End If

                        ' Characters 6 and 7 hold the battery value in hex. Values below 35 (below
                        ' "23") raise the battery warning.
                        If Byte.TryParse(ComJob.Answer.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, ByteValue) Then
                            mStatus.Battery = ByteValue
                            If mStatus.Battery < 35 Then
                                mStatus.IsBatteryWarning = True
                            Else
                                mStatus.IsBatteryWarning = False
                            End If
                        Else
                            mHasCommunicationError = True
                        End If

                        ' The timestamp and the refreshed flag are set even if one of the fields
                        ' above failed to parse. In that case the failed field keeps its old value
                        ' and the device carries the error flag.
                        mStatus.TimeStamp = ComJob.TimeStamp
                        ' The tolerance count restarts only when this answer left the device
                        ' without a communication error.
                        If mHasCommunicationError = False Then GstsErrorCounter = 0
                        IsStatusRefreshed = True
                End Select
                ComJob.ProcessTag = 0
                ComJob.Status = eComJobStatus.Idle
            End If
        Catch ex As Exception
            ' Any exception, including a non-hex status prefix, flags the device and releases the
            ' job.
            Log.Invoke(2, "Exception in Lamp-CmdCallback: " & ex.Message & vbCrLf)
            mHasCommunicationError = True
            ComJob.Status = eComJobStatus.Idle
        End Try
    End Sub

    ''' <summary>
    ''' Reads the controller block into DeviceConfig, unless the device is already flagged.
    ''' </summary>
    Private Sub GetBasicParams()
        If mHasCommunicationError Then Exit Sub
        ReadConfig()
    End Sub

    ''' <summary>
    ''' Reads the controller block first, then writes the DeviceConfig values back with WRCF. The
    ''' written block therefore has the same layout and field order that ReadConfig expects.
    ''' </summary>
    Private Sub SetBasicParams()
        Dim Result As String = ""
        Dim ErrMsg As String = ""

        If mHasCommunicationError Then Exit Sub
        ReadConfig()
        Dim Out As String = ""
        With DeviceConfig
            ' 0x1B is 27, the only block version that ReadConfig accepts.
            Out = (&H1B).ToString("X02") 'Version Number
            Out &= .SyncEdge.ToString("X02")
            Out &= .SyncMode.ToString("X02")
            Out &= .SyncFrequency.ToString("X02")
            ' UShort fields are padded to four hex characters, and byte fields to two. The block
            ' is therefore 2 + 3×2 + 6×4 + 11×2 = 54 characters long.
            Out &= .SyncDelay0.ToString("X04")
            Out &= .SyncPulseWidth0.ToString("X04")
            Out &= .SyncDelay1.ToString("X04")
            Out &= .SyncPulseWidth1.ToString("X04")
            Out &= .SyncDelay2.ToString("X04")
            Out &= .SyncPulseWidth2.ToString("X04")
            Out &= .SetupMode.ToString("X02")
            Out &= .SetupOnDuration.ToString("X02")
            Out &= .SetupPower.ToString("X02")
            Out &= .StartMode.ToString("X02")
            Out &= .StartPower.ToString("X02")
            Out &= .LampOnTimeLimit.ToString("X02")
            Out &= .LampOnTrailingDuration.ToString("X02")
            Out &= .ReadyMode.ToString("X02")
            Out &= .SearchDelay.ToString("X02")
            Out &= .DevicePowerOffTrailingDuration.ToString("X02")
            Out &= .SpecialFunctionSettings.ToString("X02")
        End With
        ComInterface.RemoteCmd("#" & Serial & "WRCF" & Out + vbLf, Result, ErrMsg)
        ' Only an answer of exactly "OK" with no transport error counts as written.
        If ErrMsg <> "" OrElse Result <> "OK" Then mHasCommunicationError = True
    End Sub
    ''' <summary>
    ''' Filled only by ReadConfig. A failed read, a short or non-hex block or a rejected version
    ''' leaves every field as it was.
    ''' </summary>
    Dim DeviceConfig As tConfig4416

    ''' <summary>
    ''' Fetches the config block with RDCF and parses it into DeviceConfig. The version is checked
    ''' first so that an incompatible block is rejected with a message box before its length is
    ''' checked.
    ''' </summary>
    Public Sub ReadConfig()
        Dim Result As String = ""
        Dim ErrMsg As String = ""
        ComInterface.RemoteCmd("#" & Serial & "RDCF" & vbLf, Result, ErrMsg)
        ' An answer that does not start with two hex characters, such as "ERR", counts as a
        ' failed read.
        If ErrMsg <> "" OrElse Result.Length < 2 OrElse Not Result.Substring(0, 2).All(AddressOf Uri.IsHexDigit) Then
            mHasCommunicationError = True
            Exit Sub
        End If
        Dim Version As Byte = Byte.Parse(Result.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
        ' 27 is the version that SetBasicParams writes as "1B".
        If Version <> 27 Then
            mHasCommunicationError = True
            MsgBox("Controller config data block is incompatible with this software revision.")
            Exit Sub
        End If
        ' 54 characters cover the two-character version plus the 52 characters of fields. Checking
        ' that all of them are hex keeps the Parse calls below from throwing.
        If Result.Length < 54 OrElse Not Result.Substring(0, 54).All(AddressOf Uri.IsHexDigit) Then
            mHasCommunicationError = True
            Exit Sub
        End If
        ' Fields start after the two-character version. The last field begins at 2 + 50 = 52 and
        ' ends at character 54.
        Dim Offset As Byte = 2
        With DeviceConfig
            .SyncEdge = Byte.Parse(Result.Substring(Offset + 0, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncMode = Byte.Parse(Result.Substring(Offset + 2, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncFrequency = Byte.Parse(Result.Substring(Offset + 4, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncDelay0 = UShort.Parse(Result.Substring(Offset + 6, 4), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncPulseWidth0 = UShort.Parse(Result.Substring(Offset + 10, 4), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncDelay1 = UShort.Parse(Result.Substring(Offset + 14, 4), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncPulseWidth1 = UShort.Parse(Result.Substring(Offset + 18, 4), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncDelay2 = UShort.Parse(Result.Substring(Offset + 22, 4), Globalization.NumberStyles.AllowHexSpecifier)
            .SyncPulseWidth2 = UShort.Parse(Result.Substring(Offset + 26, 4), Globalization.NumberStyles.AllowHexSpecifier)
            .SetupMode = Byte.Parse(Result.Substring(Offset + 30, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .SetupOnDuration = Byte.Parse(Result.Substring(Offset + 32, 2), Globalization.NumberStyles.AllowHexSpecifier) ' *0.1s
            .SetupPower = Byte.Parse(Result.Substring(Offset + 34, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .StartMode = Byte.Parse(Result.Substring(Offset + 36, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .StartPower = Byte.Parse(Result.Substring(Offset + 38, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .LampOnTimeLimit = Byte.Parse(Result.Substring(Offset + 40, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .LampOnTrailingDuration = Byte.Parse(Result.Substring(Offset + 42, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .ReadyMode = Byte.Parse(Result.Substring(Offset + 44, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .SearchDelay = Byte.Parse(Result.Substring(Offset + 46, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .DevicePowerOffTrailingDuration = Byte.Parse(Result.Substring(Offset + 48, 2), Globalization.NumberStyles.AllowHexSpecifier)
            .SpecialFunctionSettings = Byte.Parse(Result.Substring(Offset + 50, 2), Globalization.NumberStyles.AllowHexSpecifier)
        End With
    End Sub

#End Region


End Class

''' <summary>
''' XML-serializable settings for a 4416 lamp. Ies4416.ConfigFromXml rejects any instance whose
''' Model is not "4416".
''' </summary>
<Serializable()>
Public Class Ies4416Config
    Public ConfigurationName As String
    Public Model As String
    ''' <summary>
    ''' ConfigFromXml clears IsConfigurationFailed for CheckAndWarn and SendAndApply.
    ''' UseLampInternal leaves the flag unchanged.
    ''' </summary>
    Enum ConfigMethods
        UseLampInternal = 1
        CheckAndWarn = 2
        SendAndApply = 3
    End Enum
    Public ConfigurationMethod As ConfigMethods
    Public CmdSetupLight As String
    Public CmdFullLight As String
    Enum SyncModes
        FollowEdge = 1
        SmartPll = 2
        Cont = 16
        ContEna = 17
    End Enum
    Public SyncMode As SyncModes

    Public MainPeriod As UShort
    Public PulseDelay As UShort
    Public PulseWidth As UShort
    Public NumPulses As Byte ' 1 ... 0xFF (how many pulses within a sync period)
    Public MultipulsePeriod As UShort
    Public PowerLevel As Byte
    Public LampOnTimeLimit As Byte
    Public SpecialFunctionSettings As Byte
    Public Comments As String

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor and runs it before filling in the
    ''' elements present in the XML. These values are therefore the defaults for anything the XML
    ''' leaves out.
    ''' </summary>
    Public Sub New()
        Model = "4416"
        ConfigurationName = "Default"
        ConfigurationMethod = ConfigMethods.UseLampInternal
        CmdSetupLight = "LAMP01"
        CmdFullLight = "LAMP03"
        SyncMode = SyncModes.FollowEdge
        MainPeriod = 1000
        MultipulsePeriod = 1000
        PulseDelay = 0
        PulseWidth = 250
        NumPulses = 1
        PowerLevel = 20
        LampOnTimeLimit = 0
        SpecialFunctionSettings = 0
        Comments = ""
    End Sub
    Public Sub WriteToFile(ByVal Filename As String)
        ' ".xml" is always appended, so "lamp1" is written to "lamp1.xml". An existing file of
        ' that name is overwritten.
        Dim SW As New IO.StreamWriter(Filename & ".xml")
        Dim Serializer As New Xml.Serialization.XmlSerializer(GetType(Ies4416Config))
        Serializer.Serialize(SW, Me)
        SW.Close()
    End Sub
End Class


''' <summary>
''' Model 4432 lamp. Its status answer reports temperature, lamp state and battery, so the light
''' level comes from the device. ConfigFromXml also checks or sets the pulse width on the lamp
''' itself.
''' </summary>
Public Class Ies4432
    Implements IesLamp

#Region "properties and fields"

    Private mComInterface As clComInterface
    Private mGlobalIndex As Integer
    Private mGroupIndex As Integer
    Private mHasCommunicationError As Boolean = False
    Private mDisplayGridLocation As Point
    Private mSelected As Boolean = False
    Public Configuration As New Ies4432Config
    Private mIniParams As IniParams
    Private ComJob As IesComJob


    Private Log As mLog
    Public WriteOnly Property LogTarget As mLog Implements IesDevice.Log
        Set(ByVal value As mLog)
            Log = value

        End Set
    End Property

    Public Property ComInterface() As clComInterface Implements IesDevice.ComInterface
        Get
            Return mComInterface
        End Get
        Set(ByVal value As clComInterface)
            mComInterface = value
        End Set
    End Property

    Public Property GlobalIndex() As Integer Implements IesDevice.GlobalIndex
        Get
            Return mGlobalIndex
        End Get
        Set(ByVal value As Integer)
            mGlobalIndex = value
        End Set
    End Property

    Public Property GroupIndex() As Integer Implements IesDevice.GroupIndex
        Get
            Return mGroupIndex
        End Get
        Set(ByVal value As Integer)
            mGroupIndex = value
        End Set
    End Property

    Public Property HasCommunicationError() As Boolean Implements IesDevice.HasCommunicationError
        Get
            Return mHasCommunicationError
        End Get
        Set(ByVal value As Boolean)
            ' Unlike the 4416 class, there is no failure counter to reset here: every failed job
            ' flags the device at once.
            mHasCommunicationError = value
        End Set
    End Property

    Private mStatus As tStatus
    Public ReadOnly Property Status() As tStatus Implements IesDevice.Status
        Get
            mStatus.IsOutDated = True
            If mSelected Then
                If IsStatusRefreshed Then mStatus.IsOutDated = False
            End If
            Return mStatus
        End Get
    End Property

    Public ReadOnly Property IniParams() As IniParams
        Get
            Return mIniParams
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IesDevice.Name
        Get
            Return mIniParams.Name
        End Get
    End Property

    Public ReadOnly Property Serial() As String Implements IesDevice.Serial
        Get
            Return mIniParams.Serial
        End Get
    End Property

    Public ReadOnly Property Model() As String Implements IesDevice.Model
        Get
            Return mIniParams.Model
        End Get
    End Property

    Public Property DisplayGridLocation() As Point Implements IesDevice.DisplayGridLocation
        Get
            Return mDisplayGridLocation
        End Get
        Set(value As Point)
            mDisplayGridLocation = value
        End Set
    End Property

    Public Property Selected() As Boolean Implements IesDevice.Selected
        Get
            Return mSelected
        End Get
        Set(ByVal value As Boolean)
            mSelected = value
        End Set
    End Property

    ''' <summary>
    ''' The numeric suffix of CmdFullLight, recorded whenever a full-light command is built. The
    ''' status parser uses it to tell Full from Med for lamp states 2 and 3.
    ''' </summary>
    Private FullLightLevel As Integer

    Public WriteOnly Property ConfigFromXml As String Implements IesDevice.ConfigFromXml
        Set(value As String)
            Dim Reader As New IO.StringReader(value)
            Dim Deserializer As New Xml.Serialization.XmlSerializer(GetType(Ies4432Config))
            Dim ConfigDummy As Ies4432Config
            Dim Result As String
            Dim ErrMsg As String
            Try
                ConfigDummy = DirectCast(Deserializer.Deserialize(Reader), Ies4432Config)
            Catch Ex As Exception
                mStatus.IsConfigurationFailed = True
                Exit Property
            End Try

            ' A parse failure or a Model other than "4432" marks the configuration as failed and
            ' keeps the old one.
            If ConfigDummy.Model <> "4432" Then
                mStatus.IsConfigurationFailed = True
                Exit Property
            End If
            ' A flagged device does not get the new configuration installed, because that step
            ' happens only after this check.
            If mHasCommunicationError Then Exit Property
            Configuration = ConfigDummy
            ErrMsg = ""
            Result = ""
            If ConfigDummy.ConfigurationMethod = Ies4432Config.ConfigMethods.CheckAndWarn Then
                ' For CheckAndWarn, the configured PulseWidth is compared with the value read back
                ' from GPWD. Nothing is written to the lamp.
                ComInterface.RemoteCmd("#" & Serial & "GPWD" + vbLf, Result, ErrMsg) '#0170GPWD0200
                If ErrMsg <> "" Then
                    mHasCommunicationError = True
                Else
                    Dim RemoteValue As Integer
                    ' The first four hex characters are the remote pulse width; a shorter answer,
                    ' such as "ERR", flags the error. A match does not clear an earlier
                    ' IsConfigurationFailed.
                    If Result.Length >= 4 AndAlso Integer.TryParse(Result.Substring(0, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, RemoteValue) Then
                        If Configuration.PulseWidth <> RemoteValue Then
                            mStatus.IsConfigurationFailed = True
                        End If
                    Else
                        mHasCommunicationError = True
                    End If
                End If
            ElseIf ConfigDummy.ConfigurationMethod = Ies4432Config.ConfigMethods.SendAndApply Then
                ' SendAndApply writes PulseWidth as four hex digits, so 250 is sent as "SPWD00FA".
                ' Only the transport error is checked; the answer text is not.
                ComInterface.RemoteCmd("#" & Serial & "SPWD" & Configuration.PulseWidth.ToString("X4") + vbLf, Result, ErrMsg)
                If ErrMsg <> "" Then mHasCommunicationError = True
            Else
                '...well, what else is possible???
            End If
        End Set
    End Property


#End Region

#Region "public methods to compliant with IesDevice interface"


    ''' <summary>
    ''' P must not be Nothing, because its grid position is read here and Name, Serial and Model
    ''' read it later.
    ''' </summary>
    Public Sub New(ByVal P As IniParams)
        mIniParams = P
        mDisplayGridLocation = P.LampGridColRow
        mStatus.TimeStamp = Now
        mStatus.IsAnswerCorrupted = False
    End Sub

    Public Sub Identify(ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        Identify(500, ans, errs)
    End Sub

    Public Sub Identify(ByVal Timeout As Integer, ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        ans = ""
        ComInterface.RemoteCmd("#" & Serial & "IDFY" + vbLf, ans, errs, Timeout)
        If errs <> "" Then
            mHasCommunicationError = True
            Return
        End If
        ' The check is the same as for the 4416, but against "IES4432": at least eight characters,
        ' with the first seven matching.
        If ans.Length >= 8 Then
            If ans.Substring(0, 7) = "IES4432" Then
                mHasCommunicationError = False
                Return
            End If
        End If
        mHasCommunicationError = True
    End Sub

    Public Sub ClearFunctionBits() Implements IesDevice.ClearFunctionBits
        mStatus.IsTemperatureWarning = False
        mStatus.IsBatteryWarning = False
        mStatus.IsSyncWarning = False
        mStatus.IsAnswerCorrupted = False
    End Sub

    ''' <summary>
    ''' Same layout as the 4416 broadcast, with "CLMP00" as the preset. FullLight also records
    ''' FullLightLevel. A command such as "CLMP03" gives 3, and a non-numeric suffix throws.
    ''' </summary>
    Private Function BroadcastCmd(ByVal Level As eLightRequest) As String Implements IesLamp.BroadcastCmd
        Dim Cmd As String = "CLMP00"
        Select Case Level
            Case eLightRequest.LightOff
                Cmd = Configuration.CmdFullLight.Substring(0, 4) & "00"
            Case eLightRequest.LowLight
                Cmd = Configuration.CmdSetupLight
            Case eLightRequest.FullLight
                Cmd = Configuration.CmdFullLight
                FullLightLevel = Integer.Parse(Cmd.Substring(4))
        End Select
        Return "#0000" & Cmd & vbLf
    End Function

    Private Sub SetLight(ByVal Level As eLightRequest) Implements IesLamp.SetLight
        Dim Cmd As String = "CLMP00"
        IsStatusRefreshed = False
        ' The refreshed flag is cleared first, and a flagged device sends nothing. For any
        ' selection state, a FullLight request still updates FullLightLevel.
        If mHasCommunicationError Then Exit Sub
        Select Case Level
            Case eLightRequest.LightOff
                Cmd = Configuration.CmdFullLight.Substring(0, 4) & "00"
            Case eLightRequest.LowLight
                Cmd = Configuration.CmdSetupLight
            Case eLightRequest.FullLight
                Cmd = Configuration.CmdFullLight
                FullLightLevel = Integer.Parse(Cmd.Substring(4))
            Case Else
                'N.B. defaults to LightOff here !
                Cmd = "CLMP00"
        End Select

        ' Only a selected lamp gets a job. No light level is recorded locally, because the next
        ' status answer reports it.
        If mSelected Then
            ComJob = New IesComJob
            ComJob.Answer = ""
            ' Both job types here use DefaultAnswerTimeout and leave UdpRetries at whatever
            ' IesComJob starts with.
            ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeout)
            ComJob.ProcessTag = 0 'KEEP this4 All NON-Status commands!
            ComJob.ErrStr = ""
            ComJob.CompletionCallback = AddressOf CmdCompletionCallback
            ComJob.Cmd = "#" & Serial & Cmd + vbLf
            ComJob.Status = eComJobStatus.SendCmd
            ComJob.ProcessTag = 88
            ComInterface.PriorityComJobs.Enqueue(ComJob)
        End If

    End Sub

    ''' <summary>
    ''' Queues a GSTS poll for a selected lamp. CmdCompletionCallback parses the answer under tag
    ''' 100.
    ''' </summary>
    Private Sub UpdateStatus() Implements IesDevice.UpdateStatus
        If mSelected Then
            ComJob = New IesComJob
            ComJob.Answer = ""
            ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeout)
            ComJob.ErrStr = ""
            ComJob.CompletionCallback = AddressOf CmdCompletionCallback
            ComJob.Cmd = "#" & Serial & "GSTS" + vbLf
            ComJob.Status = eComJobStatus.SendCmd
            ComJob.ProcessTag = 100
            ComInterface.ComJobs.Enqueue(ComJob)
        End If
    End Sub

    Dim IsStatusRefreshed As Boolean = False
    ''' <summary>
    ''' Any job error flags the device immediately. Successful answers are parsed for tag 100, the
    ''' status poll, and tag 104, the battery block. Unlike the 4416 handler, the Catch only logs.
    ''' </summary>
    Private Sub CmdCompletionCallback(ByVal ComJob As IesComJob)
        Try
            If ComJob.ErrStr <> "" Then
                Log.Invoke(2, "Cmd <" & ComJob.Cmd & "> failed: " & ComJob.ErrStr)
                ComJob.ErrStr = ""
                mHasCommunicationError = True
                ComJob.Status = eComJobStatus.Idle
            Else
                Select Case ComJob.ProcessTag
                    Case 100
                        ' The first four hex characters are the temperature: "0033" is 51 and
                        ' raises the warning, while "0032" is 50 and does not. A non-hex value
                        ' sets the temperature to 0 and flags the device.
                        Dim TemperatureValue As Integer
                        ' second nibble = vollkommen unbrauchbar!
                        If Integer.TryParse(ComJob.Answer.Substring(0, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, TemperatureValue) Then
                            mStatus.Temperature = TemperatureValue
                            If mStatus.Temperature > 50 Then ' ">" because 50 would be too much, not the exact maximum!
                                mStatus.IsTemperatureWarning = True
                            Else
                                mStatus.IsTemperatureWarning = False
                            End If
                        Else
                            mStatus.Temperature = 0
                            mHasCommunicationError = True
                        End If

                        ' warum ist third nibble GAR NICHT kodiert?!
                        Dim lampstate As Integer
                        ' Characters 6 and 7 give the lamp state. If they do not parse, the
                        ' previous LightLevel is kept.
                        If Integer.TryParse(ComJob.Answer.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, lampstate) Then
                            Select Case lampstate
                                Case 0
                                    mStatus.LightLevel = eLightLevel.Off
                                Case 1
                                    mStatus.LightLevel = eLightLevel.Low
                                Case 2, 3
                                    ' State 2 or 3 counts as Full only when it equals the last
                                    ' commanded full level. With FullLightLevel 3, state 2 reads
                                    ' as Med and state 3 reads as Full.
                                    If lampstate = FullLightLevel Then
                                        mStatus.LightLevel = eLightLevel.Full
                                    Else
                                        mStatus.LightLevel = eLightLevel.Med
                                    End If
                                Case Else
                                    mStatus.LightLevel = eLightLevel.Unknown
                            End Select
                        End If

                        ' The battery value in characters 8 and 9 is optional. The battery warning
                        ' is not re-evaluated here; only the tag 104 path and GetLampBattery set
                        ' it.
                        If ComJob.Answer.Length >= 10 Then
                            Dim batlow As Integer
                            If Integer.TryParse(ComJob.Answer.Substring(8, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, batlow) Then
                                mStatus.Battery = batlow
                            End If
                        End If
                        mStatus.TimeStamp = ComJob.TimeStamp
                        IsStatusRefreshed = True

                    Case 104
                        Dim BatInfo As Byte()
                        Dim Response As Integer = 0
                        ' An answer starting with "ERR" leaves the status unchanged.
                        If ComJob.Answer.StartsWith("ERR") Then ' answer for unplugged!
                            BatInfo = Nothing
                        ElseIf ComJob.Answer.Length >= 40 Then
                            ' Forty hex characters give 20 bytes. Byte 1 is kept as the battery
                            ' level, and the other bytes are discarded when the handler returns.
                            BatInfo = New Byte(19) {}
                            For x As Integer = 0 To 19
                                If Byte.TryParse(ComJob.Answer.Substring(2 * x, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, Response) Then
                                    BatInfo(x) = Response
                                Else
                                    BatInfo = Nothing
                                    mHasCommunicationError = True
                                    Exit Sub
                                End If
                            Next
                            mStatus.Battery = BatInfo(1)
                            If mStatus.Battery < 35 Then
                                mStatus.IsBatteryWarning = True
                            Else
                                mStatus.IsBatteryWarning = False
                            End If
                        Else
                            BatInfo = Nothing
                        End If

                End Select
                ComJob.ProcessTag = 0
                ComJob.Status = eComJobStatus.Idle
            End If
        Catch ex As Exception
            Log.Invoke(2, "Exception in Lamp-CmdCallback: " & ex.Message & vbCrLf)
        End Try
    End Sub


    ''' <summary>
    ''' Sends GBST with the module index as two decimal digits, so module 3 gives "GBST03". It fills
    ''' BatInfo with 20 bytes from an answer of at least 40 hex characters. Nothing is sent while
    ''' the device is flagged or unselected.
    ''' </summary>
    Public Sub GetLampBattery(ByVal BatModuleIndex As Integer, ByRef BatInfo As Byte())
        Dim Result As String = ""
        Dim ErrMsg As String = ""
        Dim Response As Integer
        Dim BModIndex As String = BatModuleIndex.ToString("D02")

        If mHasCommunicationError Then Exit Sub
        If mSelected Then
            ' The battery level is zeroed before the request and keeps that value if the answer is
            ' short, "ERR" or partly non-hex.
            mStatus.Battery = 0
            ComInterface.RemoteCmd("#" & Serial & "GBST" & BModIndex + vbLf, Result, ErrMsg)
            If ErrMsg <> "" Then
                mHasCommunicationError = True
                Exit Sub
            End If
            ' A completed exchange clears an earlier communication error, even if the answer that
            ' follows is unusable.
            mHasCommunicationError = False
            If Result.StartsWith("ERR") Then ' answer for unplugged!
                BatInfo = Nothing
                Exit Sub
            End If
            ' Answers shorter than 4 characters flag the device. Answers of 4 to 39 characters
            ' return Nothing without flagging it.
            If Result.Length < 4 Then
                'To short (incomplete) answer from modul, no data to get
                mHasCommunicationError = True
                Exit Sub
            ElseIf Result.Length >= 40 Then
                BatInfo = New Byte(19) {}
                For x As Integer = 0 To 19
                    If Byte.TryParse(Result.Substring(2 * x, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, Response) Then
                        BatInfo(x) = Response
                    Else
                        BatInfo = Nothing
                        mHasCommunicationError = True
                        Exit Sub
                    End If
                Next
                ' Byte 1 of the block is the battery level. Values below 35 raise the battery
                ' warning, as on the tag 104 path.
                mStatus.Battery = BatInfo(1)
                If mStatus.Battery < 35 Then
                    mStatus.IsBatteryWarning = True
                Else
                    mStatus.IsBatteryWarning = False
                End If
            Else
                BatInfo = Nothing
            End If
        End If
    End Sub

#End Region


End Class
