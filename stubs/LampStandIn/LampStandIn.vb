' Stand-in for the IES sync lamps, which are devices we do not have. Each lamp keeps its own state
' and answers the commands that the library's drivers send, over TCP port 8000 (one command a line)
' and UDP port 13312 (one command a datagram, "<cmd>%XX", answered with the same "%XX").
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Lamp
    Public Model As String
    Public Serial As String
    Public FeatureBits As Integer = 0
    Public Level As Integer = 0
    Public Temperature As Integer = 35
    Public StatusBits As Integer = 0
    Public Config As String
    ''' <summary>FCP entries by index: condition, period, frames requested and frame counter in hex.</summary>
    Public Fcp As New SortedDictionary(Of Integer, String)
    Public PulseWidth As Integer = 250
    ''' <summary>Plugged battery modules by index, with their charge in percent.</summary>
    Public Batteries As New Dictionary(Of Integer, Integer) From {{1, 80}}

    Public Sub New(Model As String, Serial As String)
        Me.Model = Model
        Me.Serial = Serial
        If Model = "4438" Then
            ' Version 12: sync mode, main period, multipulse period, delay, width, pulses,
            ' power level, on-time limit, special functions, two reserved words, checksum.
            Config = "12" & "0001" & "03E8" & "03E8" & "0000" & "015E" & "01" & "14" & "00" & "00" & "0000" & "0000" & "00"
        Else
            ' Version 1B: edge, mode, frequency, three delay and width pairs, eleven setup bytes.
            Config = "1B" & "010132" & "0000" & "00FA" & "0000" & "00FA" & "0000" & "00FA" & New String("0"c, 22)
        End If
    End Sub

    ''' <summary>The level as the 4438 reports it: scaled by the power level of its config block.</summary>
    Private ReadOnly Property LightValue As Integer
        Get
            Return Level * Convert.ToInt32(Config.Substring(24, 2), 16) \ 3
        End Get
    End Property

    Private ReadOnly Property Battery As Integer
        Get
            Return If(Batteries.Count = 0, 0, Batteries.Values.Min())
        End Get
    End Property

    Public Function Execute(Op As String, Arg As String) As String
        Select Case Op
            Case "IDFY"
                Return "IES" & Model & " " & FeatureBits.ToString("X4")
            Case "CLMP", "SLMP", "LAMP"
                Level = Integer.Parse(Arg)
                Return "OK"
            Case "GSTS"
                Select Case Model
                    Case "4438"
                        Return LightValue.ToString("X2") & Temperature.ToString("X2") & StatusBits.ToString("X2")
                    Case "4412"
                        Return StatusBits.ToString("X4") & Temperature.ToString("X2") & Level.ToString("X2")
                    Case "4416"
                        Return StatusBits.ToString("X4") & Temperature.ToString("X2") & Battery.ToString("X2")
                    Case "4432"
                        Return Temperature.ToString("X4") & StatusBits.ToString("X2") & Level.ToString("X2") & Battery.ToString("X2")
                End Select
            Case "RDCF"
                Return Config
            Case "WRCF"
                Config = Arg
                Return "OK"
            Case "STCF", "RFCP"
                Return "OK"
            Case "CFCP"
                Fcp.Clear()
                Return "OK"
            Case "SFCP"
                Fcp(Convert.ToInt32(Arg.Substring(0, 2), 16)) = Arg.Substring(2, 10) & "00000000"
                Return "OK"
            Case "GNMP"
                Return Fcp.Count.ToString("X2")
            Case "GFCP"
                Dim Entry As String = Nothing
                If Fcp.TryGetValue(Convert.ToInt32(Arg, 16), Entry) Then Return Entry
            Case "GPWD"
                If Model = "4432" Then Return PulseWidth.ToString("X4")
            Case "SPWD"
                If Model = "4432" Then
                    PulseWidth = Convert.ToInt32(Arg, 16)
                    Return "OK"
                End If
            Case "GBST"
                Dim Module1 As Integer = Integer.Parse(Arg), Charge As Integer
                If Model = "4432" AndAlso Batteries.TryGetValue(Module1, Charge) Then
                    Return Module1.ToString("X2") & Charge.ToString("X2") & New String("0"c, 36)
                End If
        End Select
        Return "ERR"
    End Function
End Class

Public Class LampStandIn
    Public Lamps As New Dictionary(Of String, Lamp)
    Private Tcp As TcpListener
    Private Udp As UdpClient

    ''' <summary>Lamps as "model:serial", for example "4438:0101".</summary>
    Public Sub New(Specs As IEnumerable(Of String))
        For Each Spec In Specs
            Dim Parts = Spec.Split(":"c)
            Lamps(Parts(1)) = New Lamp(Parts(0), Parts(1))
        Next
    End Sub

    ''' <summary>
    ''' Answers "#serial" &amp; command, without its line feed. Nothing means no answer: a
    ''' broadcast to "#0000", whose light command goes to every lamp, or a serial not served here.
    ''' </summary>
    Public Function Answer(Cmd As String, Transport As String) As String
        Dim Ans As String = "ERR"
        SyncLock Lamps
            Try
                If Cmd(0) <> "#"c Then Throw New FormatException(Cmd)
                Dim Serial = Cmd.Substring(1, 4), Op = Cmd.Substring(5, 4), Arg = Cmd.Substring(9)
                If Serial = "0000" Then
                    If Op.EndsWith("LMP") OrElse Op = "LAMP" Then
                        For Each L In Lamps.Values
                            L.Execute(Op, Arg)
                        Next
                    End If
                    Ans = Nothing
                ElseIf Lamps.ContainsKey(Serial) Then
                    Ans = Lamps(Serial).Execute(Op, Arg)
                Else
                    Ans = Nothing
                End If
            Catch ex As Exception
                Ans = "ERR"
            End Try
        End SyncLock
        Console.WriteLine(Transport & " < " & Cmd & "   > " & If(Ans, "(no answer)"))
        Return Ans
    End Function

    Public Sub Start(Address As String)
        Dim Ip As IPAddress = IPAddress.Parse(Address)
        Tcp = New TcpListener(Ip, 8000)
        Tcp.Start()
        Udp = New UdpClient(New IPEndPoint(Ip, 13312))
        Dim TcpThread As New Thread(AddressOf AcceptTcp) With {.IsBackground = True}
        TcpThread.Start()
        Dim UdpThread As New Thread(AddressOf ServeUdp) With {.IsBackground = True}
        UdpThread.Start()
    End Sub

    Private Sub AcceptTcp()
        Do
            Dim Client As TcpClient = Tcp.AcceptTcpClient()
            Dim T As New Thread(Sub() ServeTcp(Client)) With {.IsBackground = True}
            T.Start()
        Loop
    End Sub

    Private Sub ServeTcp(Client As TcpClient)
        Dim Stream As NetworkStream = Client.GetStream()
        Dim Line As New StringBuilder()
        Try
            Do
                Dim B As Integer = Stream.ReadByte()
                If B < 0 Then Exit Do
                If B = 10 Then
                    Dim Ans As String = Answer(Line.ToString().TrimEnd(ChrW(13)), "TCP")
                    Line.Clear()
                    If Ans IsNot Nothing Then
                        Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Ans & vbLf)
                        Stream.Write(Bytes, 0, Bytes.Length)
                    End If
                Else
                    Line.Append(ChrW(B))
                End If
            Loop
        Catch ex As IO.IOException
        End Try
        Client.Close()
    End Sub

    Private Sub ServeUdp()
        Do
            Dim From As New IPEndPoint(IPAddress.Any, 0)
            Dim Cmd As String = Encoding.ASCII.GetString(Udp.Receive(From)).TrimEnd(ChrW(10))
            Dim Id As String = ""
            If Cmd.Length >= 3 AndAlso Cmd(Cmd.Length - 3) = "%"c Then
                Id = Cmd.Substring(Cmd.Length - 3)
                Cmd = Cmd.Substring(0, Cmd.Length - 3)
            End If
            Dim Ans As String = Answer(Cmd, "UDP")
            If Ans IsNot Nothing Then
                Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Ans & Id & vbLf)
                Udp.Send(Bytes, Bytes.Length, From)
            End If
        Loop
    End Sub
End Class

Module Program
    ''' <summary>LampStandIn.exe [address] [model:serial ...]</summary>
    Sub Main(Args As String())
        Dim Address As String = If(Args.Length > 0, Args(0), "127.0.0.1")
        Dim Specs As String() = If(Args.Length > 1, Args.Skip(1).ToArray(), {"4438:0101", "4412:0202", "4416:0303", "4432:0404"})
        Dim StandIn As New LampStandIn(Specs)
        StandIn.Start(Address)
        Console.WriteLine("Lamp stand-in on " & Address & ", TCP 8000 and UDP 13312, lamps " & String.Join(" ", Specs) & ". Ctrl+C ends it.")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
