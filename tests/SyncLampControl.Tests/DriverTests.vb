<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DriverTests
    <Fact>
    Public Sub TcpRemoteCmdReturnsTheAnswer()
        Using R As New Rig()
            Dim ans As String = "", errs As String = ""
            R.Tcp.RemoteCmd("#0101IDFY" & vbLf, ans, errs)
            Assert.Equal("", errs)
            Assert.Equal("IES4438 0000", ans)
        End Using
    End Sub

    <Fact>
    Public Sub TcpQueueCmdHandsTheAnswerToItsCallback()
        Using R As New Rig()
            R.Lamp("4432")
            Dim Answer As String = Nothing
            R.Tcp.QueueCmd("#0404GPWD" & vbLf, Sub(Job) Answer = Job.Answer)
            Rig.PumpUntil(Function() Answer IsNot Nothing)
            Assert.Equal("00FA", Answer)
        End Using
    End Sub

    <Fact>
    Public Sub CmdLogIsWrittenInsideCmdLogPath()
        Dim Dir = Rig.TempDir()
        Using R As New Rig()
            ' Switched on after Open, the log has no file, and commands still get their answers.
            R.Tcp.DoCmdLog = True
            Dim Answer As String = ""
            R.Tcp.RemoteCmd("#0101IDFY" & vbLf, Answer, "")
            Assert.Equal("IES4438 0000", Answer)
            ' Logging is on before Open here. The file name takes the address with dots turned to
            ' underscores and today's date, and its lines mark sent text with "> " and answers
            ' with "< ".
            Dim Tcp = R.Open(New clComInterfaceTcp With {.DoCmdLog = True, .CmdLogPath = Dir})
            Dim ans As String = "", errs As String = ""
            Tcp.RemoteCmd("#0101IDFY" & vbLf, ans, errs)
            Tcp.Close(errs)
        End Using
        Dim LogText = IO.File.ReadAllText(IO.Path.Combine(Dir, "CmdLog127_0_0_1" & Now.ToString("yyyy-MM-dd") & ".clg"))
        Assert.Contains("> #0101IDFY", LogText)
        Assert.Contains("< IES4438 0000", LogText)
    End Sub

    <Fact>
    Public Sub UdpRemoteCmdAndQueueCmdKeepTheirIds()
        Using R As New Rig()
            Dim ans As String = "", errs As String = ""
            R.Udp.RemoteCmd("#0202IDFY" & vbLf, ans, errs)
            Assert.Equal("IES4412 0000%01", ans)
            ' A stray datagram from another port does not turn the next command away from the lamp.
            Dim Socket = DirectCast(GetType(clComInterfaceUdp).GetField("UdpClient", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(R.Udp), Net.Sockets.UdpClient)
            Using Stray As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
                Stray.Send({1}, 1, New Net.IPEndPoint(Net.IPAddress.Loopback, DirectCast(Socket.Client.LocalEndPoint, Net.IPEndPoint).Port))
            End Using
            Rig.Pump(100)
            Dim Answer As String = Nothing
            R.Udp.QueueCmd("#0303IDFY" & vbLf, Sub(Job) Answer = Job.Answer)
            Rig.PumpUntil(Function() Answer IsNot Nothing)
            Assert.Equal("IES4416 0000%02", Answer)
        End Using
    End Sub

    <Fact>
    Public Sub TcpRefusedConnectIsReported()
        Dim Tcp As New clComInterfaceTcp With {.InterfaceParam = "127.0.0.2", .Log = Sub(Level, Message) Return}
        Dim errs As String = ""
        Tcp.Open(errs)
        Assert.NotEqual("", errs)
        Assert.False(Tcp.IsOpen)
        ' A command on it then fails at once instead of waiting forever.
        Dim ans As String = ""
        ' The two-second wait turns a hang into a failed assertion rather than a stuck test run.
        Assert.True(Threading.Tasks.Task.Run(Sub() Tcp.RemoteCmd("#0101IDFY" & vbLf, ans, errs)).Wait(2000))
        Assert.StartsWith("NOCN", errs)
    End Sub

    <Fact>
    Public Sub TcpAnswerTimeoutFailsTheJobAndCallsDebugTrigger()
        Using R As New Rig()
            Dim Triggered As String = Nothing
            R.Tcp.DebugTrigger = Sub(Cmd) Triggered = Cmd
            Dim ans As String = "", errs As String = ""
            R.Tcp.RemoteCmd("#9999IDFY" & vbLf, ans, errs, 200)
            Assert.StartsWith("TMOWA", errs)
            Assert.Equal("#9999IDFY" & vbLf, Triggered)
            ' The next command is not disturbed by the timed-out one.
            R.Tcp.RemoteCmd("#0101IDFY" & vbLf, ans, "")
            Assert.Equal("IES4438 0000", ans)
        End Using
    End Sub

    <Fact>
    Public Sub UdpAnswerWithStaleIdIsDroppedThenTheRetryIsAnswered()
        Dim Count As Integer = 0
        ' The fake answers its first datagram with id %00 and later ones with the id they carry.
        ' The driver must drop the stale answer and resend the same "%01" datagram, so the fake
        ' receives it twice.
        Using Fake As New FakeUdpLamp("127.0.0.3",
                                      Function(Cmd)
                                          Count += 1
                                          Return If(Count = 1, "OLD%00", "NEW" & Cmd.Substring(Cmd.IndexOf("%"c), 3))
                                      End Function)
            Using R As New Rig()
                Dim Udp = R.Open(New clComInterfaceUdp(), "127.0.0.3")
                Dim ans As String = "", errs As String = ""
                Udp.RemoteCmd("#0202IDFY" & vbLf, ans, errs, 200)
                Udp.Close(errs)
                Assert.Equal("", errs)
                Assert.Equal("NEW%01", ans)
                Assert.Equal({"#0202IDFY%01" & vbLf, "#0202IDFY%01" & vbLf}, Fake.Received)
            End Using
        End Using
    End Sub
End Class
