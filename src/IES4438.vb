''' <summary>
''' Drives one lamp over a command interface and shows its state and configuration in its own
''' controls. Each per-lamp command is text made of "#", the lamp serial, a four-letter code and
''' optional hex data, ended by a line feed. Some commands go through blocking RemoteCmd calls.
''' Light changes and status polls are queued as IesComJob objects, and their answers come back
''' through CmdCompletionCallback. That callback, Identify and the config routines share mStatus,
''' mHasCommunicationError and IsStatusRefreshed, which together decide whether Status reports fresh
''' data. The configuration travels as a 40-character hex record that ReadConfig reads and that
''' WriteConfig or SetParams write with the same field layout.
''' </summary>
Public Class IES4438
    Implements IesDevice
    Implements IesLamp

    ''' <summary>
    ''' Every blocking RemoteCmd and every queued job of this lamp is sent through this interface.
    ''' </summary>
    Dim mComInterface As clComInterface
    Dim mGlobalIndex As Integer
    Dim mGroupIndex As Integer

    ''' <summary>
    ''' Any failed or malformed exchange sets this flag. While it is True, SetLight and
    ''' GetBasicParams send nothing. A valid Identify answer or the HasCommunicationError setter
    ''' clears it.
    ''' </summary>
    Dim mHasCommunicationError As Boolean = False
    Dim mDisplayGridLocation As Point
    Dim mSelected As Boolean = False
    ''' <summary>
    ''' ConfigFromXml replaces this object as a whole, while ReadConfig and GetConfigFromGui fill it
    ''' field by field. WriteConfig, SetLight and BroadcastCmd read their command text from it.
    ''' </summary>
    Public Configuration As New Ies4438Config

    ''' <summary>
    ''' Holds the most recent queued job; each SetLight or UpdateStatus call points it at a new
    ''' object.
    ''' </summary>
    Private ComJob As IesComJob
    Private Log As mLog
    Private mIniParams As IniParams
    Private mStatus As tStatus
    ''' <summary>
    ''' Set in New when the serial starts with "AA".
    ''' </summary>
    Private IsSimulationMode As Boolean = False
    ''' <summary>
    ''' SetLight sets this to False, and it stays False until a status answer has been parsed.
    ''' </summary>
    Private IsStatusRefreshed As Boolean = False


#Region "Implement Interface"

    WriteOnly Property LogTarget As mLog Implements IesDevice.Log
        Set(value As mLog)
            Log = value
        End Set
    End Property

    Property ComInterface() As clComInterface Implements IesDevice.ComInterface
        Get
            Return mComInterface
        End Get
        Set(value As clComInterface)
            mComInterface = value
        End Set
    End Property

    Property GlobalIndex() As Integer Implements IesDevice.GlobalIndex
        Get
            Return mGlobalIndex
        End Get
        Set(ByVal Value As Integer)
            mGlobalIndex = Value
        End Set
    End Property

    Property GroupIndex() As Integer Implements IesDevice.GroupIndex
        Get
            Return mGroupIndex
        End Get
        Set(ByVal Value As Integer)
            mGroupIndex = Value
        End Set
    End Property

    Public Property HasCommunicationError As Boolean Implements IesDevice.HasCommunicationError
        Get
            Return mHasCommunicationError
        End Get
        Set(ByVal Value As Boolean)
            mHasCommunicationError = Value
            ' Clearing the error also clears IsAnswerCorrupted, so a recovered lamp stops
            ' reporting a corrupted answer.
            If Value = False Then
                mStatus.IsAnswerCorrupted = False
            End If
        End Set
    End Property

    Public ReadOnly Property Status As tStatus Implements IesDevice.Status
        Get
            mStatus.IsOutDated = True     'By default, old information is thrown out..
            ' Example: a selected lamp that has been polled since its last SetLight reports
            ' IsOutDated False. Deselecting it, or sending a new light command, makes it True
            ' again until the next status answer is parsed.
            If (mSelected = True) AndAlso (IsStatusRefreshed = True) Then mStatus.IsOutDated = False
            Return mStatus
        End Get
    End Property

    Public ReadOnly Property IniParams As IniParams
        Get
            Return mIniParams
        End Get
    End Property

    Public ReadOnly Property DeviceName As String Implements IesDevice.Name
        Get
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

    Property DisplayGridLocation As Point Implements IesDevice.DisplayGridLocation
        Get
            Return mDisplayGridLocation
        End Get
        Set(ByVal Value As Point)
            mDisplayGridLocation = Value
        End Set
    End Property

    Property Selected As Boolean Implements IesDevice.Selected
        Get
            Return mSelected
        End Get
        Set(ByVal Value As Boolean)
            mSelected = Value
        End Set
    End Property

    Public WriteOnly Property ConfigFromXml As String Implements IesDevice.ConfigFromXml
        Set(ByVal xmlString As String)
            Dim NewConfiguration As Ies4438Config
            Dim sr As New System.IO.StringReader(xmlString)
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(Ies4438Config))

            ' If the string fails to deserialize, or the config names another model,
            ' IsConfigurationFailed is set and the current Configuration is kept.
            Try
                NewConfiguration = ser.Deserialize(sr)
            Catch ex As Exception
                mStatus.IsConfigurationFailed = True
                Exit Property
            End Try
            If NewConfiguration.Model <> "4438" Then
                mStatus.IsConfigurationFailed = True
                Exit Property
            End If

            ' From here on the new configuration is kept, even if sending it below fails.
            Configuration = NewConfiguration
            ' CheckAndWarn only accepts the values locally and sends nothing to the lamp. Any
            ' other method leaves IsConfigurationFailed as it was.
            If NewConfiguration.ConfigurationMethod = Ies4438Config.ConfigMethods.CheckAndWarn Then
                mStatus.IsConfigurationFailed = False
            ElseIf NewConfiguration.ConfigurationMethod = Ies4438Config.ConfigMethods.SendAndApply Then
                Dim dummy As String = ""
                ' A write that fails or times out leaves its error text in dummy and flags the
                ' configuration as failed.
                SetParams(Configuration, dummy)
                mStatus.IsConfigurationFailed = (dummy <> "")
            Else

            End If
        End Set
    End Property
#End Region



    ''' <summary>
    ''' InitializeComponent runs first, so the form controls exist before the lamp state is set. The
    ''' status starts with Battery at 100 and the creation time as its time stamp.
    ''' </summary>
    Public Sub New(ByVal P As IniParams)
        Me.InitializeComponent()
        mIniParams = P
        mDisplayGridLocation = P.LampGridColRow

        mStatus.TimeStamp = Now()
        mStatus.Battery = 100
        mStatus.IsAnswerCorrupted = False
        If mIniParams.Serial.StartsWith("AA") Then IsSimulationMode = True

    End Sub


    Public Sub Identify(ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        ' Passes a timeout value of 500 to the full overload.
        Identify(500, ans, errs)
    End Sub

    Public Sub Identify(ByVal Timeout As Integer, ByRef ans As String, ByRef errs As String) Implements IesDevice.Identify
        ans = ""
        ' In simulation mode the answer is built locally, and neither errs nor the error flag is
        ' touched.
        If IsSimulationMode Then
            ans = mIniParams.Model & mIniParams.Serial & "AA000000"
        Else
            ComInterface.RemoteCmd("#" & mIniParams.Serial & "IDFY" & vbLf, ans, errs, Timeout)
            ' The answer must start with "IES4438", and characters 8 to 11 must be a four-digit
            ' hex word; character 7 is not checked. Example: an answer "IES4438x01A3" gives
            ' HardwareFeatureBits = &H01A3 = 419.
            If errs <> "" Then
                ' A transport error sets the flag and leaves HardwareFeatureBits unchanged.
                mHasCommunicationError = True
            Else
                'FW-Version wird nicht in Frage gestellt:
                If ans.Length >= 12 AndAlso ans.Substring(0, 7) = "IES4438" Then
                    mHasCommunicationError = False
                    ' A feature word that is not hex only marks the answer corrupted; the
                    ' connection still counts as good.
                    If UInt16.TryParse(ans.Substring(8, 4), Globalization.NumberStyles.AllowHexSpecifier, New Globalization.CultureInfo("en-US"), HardwareFeatureBits) = False Then _
                        mStatus.IsAnswerCorrupted = True
                Else
                    ' An answer that is too short, or that comes from another model, counts as a
                    ' communication error.
                    mHasCommunicationError = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the warning flags and the corrupted-answer flag are reset. IsOverTemperature,
    ''' IsHardwareFail and the light level stay until the next status answer overwrites them.
    ''' </summary>
    Public Sub ClearFunctionBits() Implements IesDevice.ClearFunctionBits
        mStatus.IsTemperatureWarning = False
        mStatus.IsBatteryWarning = False
        mStatus.IsSyncWarning = False
        mStatus.IsAnswerCorrupted = False
    End Sub



#Region "Implement Lamp Interface"
    ''' <summary>
    ''' Builds a light command without sending it, addressed to "0000" instead of a serial. The off
    ''' command takes the first four characters of CmdFullLight and adds "00"; for example, a
    ''' CmdFullLight of "CLMP20" gives "#0000CLMP00" and a line feed. Any other level keeps the
    ''' "CLMP00" default.
    ''' </summary>
    Public Function BroadcastCmd(ByVal Level As eLightRequest) As String Implements IesLamp.BroadcastCmd
        Dim cmd As String = "CLMP00"
        Select Case Level
            Case eLightRequest.LightOff
                cmd = Configuration.CmdFullLight.Substring(0, 4) & "00"
            Case eLightRequest.LowLight
                cmd = Configuration.CmdSetupLight
            Case eLightRequest.FullLight
                cmd = Configuration.CmdFullLight
        End Select

        Return "#0000" & cmd & vbLf

    End Function


    Public Sub SetLight(ByVal Level As eLightRequest) Implements IesLamp.SetLight
        ' Status reports outdated data from here until a status poll sent after this command has
        ' been parsed.
        IsStatusRefreshed = False

        If IsSimulationMode Then
            ' In simulation the level comes straight from the request, shifted down by one, and
            ' the status counts as refreshed at once.
            mStatus.LightLevel = CInt(Level) - 1
            IsStatusRefreshed = True
        Else
            If mHasCommunicationError = True Then Exit Sub

            Dim cmd As String
            Select Case Level
                Case eLightRequest.LightOff
                    cmd = Configuration.CmdFullLight.Substring(0, 4) & "00"
                Case eLightRequest.LowLight
                    cmd = Configuration.CmdSetupLight
                Case eLightRequest.FullLight
                    cmd = Configuration.CmdFullLight
                Case Else
                    cmd = "CLMP00"
            End Select
            ' Only a selected lamp sends. The job goes to PriorityComJobs rather than the ComJobs
            ' queue that status polls use, and it carries tag &H58, which CmdCompletionCallback
            ' only resets.
            If mSelected Then
                ComJob = New IesComJob
                ComJob.Answer = ""
                ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeout)
                ComJob.ProcessTag = 0
                ComJob.ErrStr = ""
                ComJob.CompletionCallback = AddressOf CmdCompletionCallback
                ComJob.Cmd = "#" & Me.Serial & cmd & vbLf
                ComJob.Status = eComJobStatus.SendCmd
                ComJob.ProcessTag = &H58
                ComInterface.PriorityComJobs.Enqueue(ComJob)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues a GSTS poll for a selected lamp that is not simulated. Its answer is parsed in
    ''' CmdCompletionCallback under tag &amp;H64, and that parsing is what sets IsStatusRefreshed.
    ''' </summary>
    Public Sub UpdateStatus() Implements IesDevice.UpdateStatus
        If IsSimulationMode = False Then
            If mSelected Then
                ComJob = New IesComJob
                ComJob.Answer = ""
                ComJob.TimeOut = CInt(GlobalConst.DefaultAnswerTimeout)
                ComJob.ProcessTag = 0
                ComJob.ErrStr = ""
                ComJob.CompletionCallback = AddressOf CmdCompletionCallback
                ComJob.Cmd = "#" & Me.Serial & "GSTS" & vbLf
                ComJob.Status = eComJobStatus.SendCmd
                ComJob.ProcessTag = &H64
                ComInterface.ComJobs.Enqueue(ComJob)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs for each finished job. On error it logs, clears ErrStr, flags the lamp and idles the
    ''' job, but leaves ProcessTag as it is. Otherwise the tag picks the parser: only &amp;H64
    ''' (status) is parsed, and any other tag is just reset to 0.
    ''' </summary>
    Private Sub CmdCompletionCallback(ByVal ComJob As IesComJob)
        Try
            If ComJob.ErrStr <> "" Then
                Log(2, "Cmd <" & ComJob.Cmd & "> failed: " & ComJob.ErrStr)
                ComJob.ErrStr = ""
                mHasCommunicationError = True
                ComJob.Status = eComJobStatus.Idle    'error
            Else
                Select Case ComJob.ProcessTag
                    Case &H64
                        Dim temp As Integer
                        Dim LL As Integer
                        ' The status answer holds three two-digit hex fields: light level at 0-1,
                        ' temperature at 2-3 and a status byte at 4-5. Example: "1A" = 26 gives
                        ' Full, "0C" = 12 gives Med, "05" gives Low and "00" gives Off.
                        If Integer.TryParse(ComJob.Answer.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, LL) Then
                            If LL >= 20 Then
                                mStatus.LightLevel = eLightLevel.Full
                            ElseIf LL >= 10 Then
                                mStatus.LightLevel = eLightLevel.Med
                            ElseIf LL > 0 Then
                                mStatus.LightLevel = eLightLevel.Low
                            Else
                                mStatus.LightLevel = eLightLevel.Off
                            End If
                        Else
                            ' When one field fails to parse, a communication error is flagged, but
                            ' parsing carries on with the next field.
                            mHasCommunicationError = True
                        End If

                        ' Temperature is the raw hex value; for example, "2D" gives 45.
                        If Integer.TryParse(ComJob.Answer.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, temp) Then
                            mStatus.Temperature = temp
                        Else
                            mHasCommunicationError = True
                        End If

                        Dim NewLampStatus As Byte
                        If Byte.TryParse(ComJob.Answer.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, NewLampStatus) Then
                            LampStatus = NewLampStatus
                            ' Bits &H80, &H40 and &H20 become over-temperature, temperature
                            ' warning and hardware fail; other bits are kept only in LampStatus.
                            ' Example: "A0" sets over-temperature and hardware fail and clears the
                            ' warning.
                            If (LampStatus And &H80) > 0 Then
                                mStatus.IsOverTemperature = True
                            Else
                                mStatus.IsOverTemperature = False
                            End If
                            If (LampStatus And &H40) > 0 Then
                                mStatus.IsTemperatureWarning = True
                            Else
                                mStatus.IsTemperatureWarning = False
                            End If
                            If (LampStatus And &H20) > 0 Then
                                mStatus.IsHardwareFail = True
                            Else
                                mStatus.IsHardwareFail = False
                            End If
                        Else
                            mHasCommunicationError = True
                        End If

                        ' The time stamp and the refreshed flag are set even when a field failed
                        ' to parse.
                        mStatus.TimeStamp = ComJob.TimeStamp
                        IsStatusRefreshed = True

                End Select
                ComJob.ProcessTag = 0 'processed, so forget it
                ComJob.Status = eComJobStatus.Idle    'success
            End If
        Catch ex As Exception
            ' An exception, such as an answer shorter than six characters failing in Substring, is
            ' logged, and the job keeps its current status and tag.
            Log(2, "Exception in Lamp-CmdCallback: " & ex.Message & vbNewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Status byte from the last parsed GSTS answer.
    ''' </summary>
    Private LampStatus As Byte
    ''' <summary>
    ''' Filled from the Identify answer and stays 0 until a hex word arrives there.
    ''' </summary>
    Public HardwareFeatureBits As UInt16 = 0 'Shall not be encrypted! (Explosion protection)

    ''' <summary>
    ''' Reserved1, Reserved2 and Chcksum hold the values from the last ReadConfig. WriteConfig and
    ''' SetParams write the reserved words back unchanged, and they are 0 before any read.
    ''' </summary>
    Private Reserved1 As UInt16
    Private Reserved2 As UInt16
    Private Chcksum As Byte
#End Region

#Region "Lamp Communication"
    ''' <summary>
    ''' Reads the config from the lamp unless the lamp is simulated or already flagged, and flags
    ''' the lamp if the read fails.
    ''' </summary>
    Private Sub GetBasicParams()    'Application requests basic lamp parameters

        Dim errs As String = ""

        If IsSimulationMode Then
        Else
            If mHasCommunicationError = True Then Exit Sub
            ReadConfig(errs)

            If errs <> "" Then
                mHasCommunicationError = True

            Else

            End If

        End If

    End Sub

    Private Sub SetBasicParams(ByVal P As Integer)    'Application requests basic lamp parameters
        Dim errs As String = ""

        If IsSimulationMode Then
        Else
            If mHasCommunicationError = True Then Exit Sub
            If errs <> "" Then
                mHasCommunicationError = True
            Else
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the same record as WriteConfig, but from the given Cfg, using a local zero as
    ''' checksum so the Chcksum field is left untouched. The widths add up to 40 hex characters: 2
    ''' for the version, five words of 4, four bytes of 2, two reserved words of 4 and 2 for the
    ''' checksum. Example: a MainPeriod of 1000 appears as "03E8".
    ''' </summary>
    Private Sub SetParams(Cfg As Ies4438Config, ByRef errs As String)
        '#[SN]WRCF1234000000000000000000000000000000000000f4
        Dim ans As String = ""
        Dim line As String

        line = "12" 'CFG Version
        line = line & CInt(Cfg.SyncMode).ToString("X04")
        line = line & Cfg.MainPeriod.ToString("X04")
        line = line & Cfg.MultipulsePeriod.ToString("X04")
        line = line & Cfg.PulseDelay.ToString("X04")
        line = line & Cfg.PulseWidth.ToString("X04")
        line = line & Cfg.NumPulses.ToString("X02")
        line = line & Cfg.PowerLevel.ToString("X02")
        line = line & Cfg.LampOnTimeLimit.ToString("X02")
        line = line & Cfg.SpecialFunctionSettings.ToString("X02")
        line = line & Reserved1.ToString("X04")
        line = line & Reserved2.ToString("X04")
        Dim ChcksumDummy As Integer = 0
        line = line & ChcksumDummy.ToString("X02")
        ' No timeout is passed here, unlike in Identify, and any error text is left in errs for
        ' the caller.
        ComInterface.RemoteCmd("#" & mIniParams.Serial & "WRCF" & line & vbLf, ans, errs)
    End Sub
#End Region

#Region "GUI Status Stuff"

    ''' <summary>
    ''' The command buttons send their own text, for example "CLMP03", to this lamp.
    ''' </summary>
    Private Sub CmdButton_Click(sender As Object, e As EventArgs) Handles Button1.Click, Button2.Click, Button3.Click,
            Button4.Click, Button5.Click, Button6.Click, Button7.Click, Button8.Click, Button9.Click, Button10.Click,
            Button12.Click, Button13.Click, Button14.Click
        ' DirectCast needs the sender to be a Button, which holds for every event this handler
        ' lists.
        SendFromGui(DirectCast(sender, Button).Text)
    End Sub

    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        ' The same off command that SetLight builds.
        SendFromGui(Configuration.CmdFullLight.Substring(0, 4) & "00")
    End Sub

    Private Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click
        Dim ans As String = SendFromGui("GSTS")
        ' Nothing means the command failed, and its error text is already shown in TextBox3.
        If ans Is Nothing Then Exit Sub
        ' Parsed by the same callback as the status polls of UpdateStatus.
        CmdCompletionCallback(New IesComJob With {.Cmd = "#" & Me.Serial & "GSTS" & vbLf, .Answer = ans,
                                                  .ErrStr = "", .ProcessTag = &H64, .TimeStamp = Now})
        Label1.Text = mStatus.LightLevel.ToString
        Label2.Text = mStatus.Temperature.ToString
        ' An error in mStatus outranks a warning when the state label is chosen.
        Label3.Text = If(mStatus.IsAnyError, "Error", If(mStatus.IsAnyWarning, "Warning", "OK"))
    End Sub

    ''' <summary>
    ''' Adds the answer, or errs when the command failed, as a line to TextBox3. Returns Nothing on
    ''' failure.
    ''' </summary>
    Private Function SendFromGui(Cmd As String) As String
        Dim ans As String = ""
        Dim errs As String = ""
        ' Blocking call addressed by the lamp serial.
        ComInterface.RemoteCmd("#" & Me.Serial & Cmd & vbLf, ans, errs)
        TextBox3.AppendText(If(errs = "", ans, errs) & vbCrLf)
        Return If(errs = "", ans, Nothing)
    End Function

#End Region

#Region "GUI Config Stuff"

    Private Sub Button25_Click(sender As Object, e As EventArgs) Handles Button25.Click
        'Lese die Konfiguration ein und zeige diese im GUI an
        Dim errs As String = ""
        ' A failed read or a malformed answer is shown, and the GUI is not updated.
        ReadConfig(errs)
        If errs <> "" Then
            MsgBox("Error: " & errs, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ShowConfigInGui()
    End Sub


    Public Sub ReadConfig(ByRef errs As String)
        'Lese die Konfiguration ein und führe sie in das Configuration-Objekt
        Dim ans As String = ""
        ComInterface.RemoteCmd("#" & mIniParams.Serial & "RDCF" & vbLf, ans, errs)
        ' The answer is read at fixed offsets, skipping the two version characters, so it must
        ' hold at least 40 hex characters. A failed read, or a shorter or non-hex answer, is
        ' reported in errs and leaves Configuration as it was.
        If errs = "" AndAlso (ans.Length < 40 OrElse Not ans.Substring(0, 40).All(AddressOf Uri.IsHexDigit)) Then
            errs = "CFGER Config answer is short or not hex: " & ans
        End If
        If errs <> "" Then Exit Sub
        ' The offsets follow the record layout that WriteConfig uses; for example, "03E8" at
        ' offsets 6 to 9 gives a MainPeriod of 1000.
        Configuration.SyncMode = UShort.Parse(ans.Substring(2, 4), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.MainPeriod = UShort.Parse(ans.Substring(6, 4), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.MultipulsePeriod = UShort.Parse(ans.Substring(10, 4), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.PulseDelay = UShort.Parse(ans.Substring(14, 4), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.PulseWidth = UShort.Parse(ans.Substring(18, 4), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.NumPulses = Byte.Parse(ans.Substring(22, 2), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.PowerLevel = Byte.Parse(ans.Substring(24, 2), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.LampOnTimeLimit = Byte.Parse(ans.Substring(26, 2), Globalization.NumberStyles.AllowHexSpecifier)
        Configuration.SpecialFunctionSettings = Byte.Parse(ans.Substring(28, 2), Globalization.NumberStyles.AllowHexSpecifier)
        Reserved1 = UShort.Parse(ans.Substring(30, 4), Globalization.NumberStyles.AllowHexSpecifier)
        Reserved2 = UShort.Parse(ans.Substring(34, 4), Globalization.NumberStyles.AllowHexSpecifier)
        Chcksum = Byte.Parse(ans.Substring(38, 2), Globalization.NumberStyles.AllowHexSpecifier)
    End Sub


    ''' <summary>
    ''' The sync mode is checked before any text box is filled. An unknown mode therefore throws
    ''' with every radio button cleared and the boxes still showing their earlier values. Numbers
    ''' appear in decimal and SpecialFunctionSettings in two-digit hex, the same bases that
    ''' GetConfigFromGui parses.
    ''' </summary>
    Private Sub ShowConfigInGui()
        'Zeige die aktuelle Konfiguraton im GUI an
        Select Case Configuration.SyncMode
            Case Ies4438Config.SyncModes.FollowEdge
                RadioButton1.Checked = True
            Case Ies4438Config.SyncModes.SmartPll
                RadioButton2.Checked = True
            Case Ies4438Config.SyncModes.Cont
                RadioButton3.Checked = True
            Case Ies4438Config.SyncModes.ContEna
                RadioButton4.Checked = True
            Case Else
                RadioButton1.Checked = False
                RadioButton2.Checked = False
                RadioButton3.Checked = False
                RadioButton4.Checked = False
                Throw New Exception("4438 config error: Unknown Light Mode.")  'Light mode not allowed/no radio button checked
        End Select

        TextBox21.Text = Configuration.MainPeriod.ToString
        TextBox22.Text = Configuration.MultipulsePeriod.ToString
        TextBox23.Text = Configuration.PulseDelay.ToString
        TextBox24.Text = Configuration.PulseWidth.ToString
        TextBox25.Text = Configuration.NumPulses.ToString
        TextBox26.Text = Configuration.PowerLevel.ToString
        TextBox27.Text = Configuration.LampOnTimeLimit.ToString
        TextBox28.Text = Configuration.SpecialFunctionSettings.ToString("X02")

    End Sub


    Private Sub Button28_Click(sender As Object, e As EventArgs) Handles Button28.Click
        Dim errs As String = ""

        ' If an entry is invalid, the reason is shown and nothing is written to the lamp.
        Try
            GetConfigFromGui()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        ' WriteConfig sends the values taken from the form; STCF follows only when CheckBox14 is
        ' checked.
        WriteConfig(errs)
        If CheckBox14.Checked Then
            StoreConfig(errs)
        End If
    End Sub


    Private Sub GetConfigFromGui()
        'Uebernimmt die aktuelle Konfiguration aus dem GUI ins Configuration-Objekt
        ' Values are parsed as decimal: 0 to 65535 for periods, delay and width, and 0 to 255 for
        ' the byte fields. Every entry is checked before any field is assigned, so an empty or
        ' out-of-range one throws and changes nothing.
        Dim WordValue As UShort, ByteValue As Byte
        If Not ({TextBox21, TextBox22, TextBox23, TextBox24}.All(Function(T) UShort.TryParse(T.Text, WordValue)) AndAlso
                {TextBox25, TextBox26, TextBox27}.All(Function(T) Byte.TryParse(T.Text, ByteValue)) AndAlso
                Byte.TryParse(TextBox28.Text, Globalization.NumberStyles.AllowHexSpecifier, Nothing, ByteValue)) Then
            Throw New Exception("4438 config error: An entry is empty or out of range.")
        End If
        ' With no radio button checked, this throws after validation but before any field is
        ' assigned.
        If RadioButton1.Checked Then
            Configuration.SyncMode = Ies4438Config.SyncModes.FollowEdge
        ElseIf RadioButton2.Checked Then
            Configuration.SyncMode = Ies4438Config.SyncModes.SmartPll
        ElseIf RadioButton3.Checked Then
            Configuration.SyncMode = Ies4438Config.SyncModes.Cont
        ElseIf RadioButton4.Checked Then
            Configuration.SyncMode = Ies4438Config.SyncModes.ContEna
        Else
            Throw New Exception("4438 config error: Unknown Light Mode.")  'Light mode not allowed/no radio button checked
        End If

        ' These Parse calls use the same styles as the checks above, so they cannot fail at this
        ' point.
        Configuration.MainPeriod = UShort.Parse(TextBox21.Text)
        Configuration.MultipulsePeriod = UShort.Parse(TextBox22.Text)
        Configuration.PulseDelay = UShort.Parse(TextBox23.Text)
        Configuration.PulseWidth = UShort.Parse(TextBox24.Text)
        Configuration.NumPulses = Byte.Parse(TextBox25.Text)
        Configuration.PowerLevel = Byte.Parse(TextBox26.Text)
        Configuration.LampOnTimeLimit = Byte.Parse(TextBox27.Text)
        Configuration.SpecialFunctionSettings = Byte.Parse(TextBox28.Text, Globalization.NumberStyles.AllowHexSpecifier)

    End Sub


    ''' <summary>
    ''' Writes the current Configuration to the lamp addressed by Serial. The Chcksum field is reset
    ''' to 0 and sent as the last two characters.
    ''' </summary>
    Public Sub WriteConfig(ByRef errs As String)
        '#[SN]WRCF1234000000000000000000000000000000000000f4
        Dim ans As String = ""
        Dim line As String

        line = "12" 'CFG Version
        line = line & CInt(Configuration.SyncMode).ToString("X04")
        line = line & Configuration.MainPeriod.ToString("X04")
        line = line & Configuration.MultipulsePeriod.ToString("X04")
        line = line & Configuration.PulseDelay.ToString("X04")
        line = line & Configuration.PulseWidth.ToString("X04")
        line = line & Configuration.NumPulses.ToString("X02")
        line = line & Configuration.PowerLevel.ToString("X02")
        line = line & Configuration.LampOnTimeLimit.ToString("X02")
        line = line & Configuration.SpecialFunctionSettings.ToString("X02")
        line = line & Reserved1.ToString("X04")
        line = line & Reserved2.ToString("X04")
        Chcksum = 0
        line = line & Chcksum.ToString("X02")
        ComInterface.RemoteCmd("#" & Me.Serial & "WRCF" & line & vbLf, ans, errs)

    End Sub


    ''' <summary>
    ''' Sends STCF with no data; Button28_Click sends it only after WriteConfig.
    ''' </summary>
    Public Sub StoreConfig(ByRef errs As String)
        Dim ans As String = ""
        ComInterface.RemoteCmd("#" & Me.Serial & "STCF" & vbLf, ans, errs)
    End Sub

#End Region

End Class
