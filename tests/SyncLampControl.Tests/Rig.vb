Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Joins the library as a host does: a TCP and a UDP interface opened on this thread to the lamp
''' stand-in on 127.0.0.1, and lamps given one of them. Closes both on Dispose.
''' </summary>
Friend Class Rig
    Implements IDisposable

    Public Shared ReadOnly StandInLog As New IO.StringWriter()
    Public Shared ReadOnly StandIn As LampStandIn = StartStandIn()
    Public ReadOnly Logged As New List(Of String)
    Public ReadOnly Tcp As clComInterfaceTcp = Open(New clComInterfaceTcp())
    Public ReadOnly Udp As clComInterfaceUdp = Open(New clComInterfaceUdp())

    Private Shared Function StartStandIn() As LampStandIn
        Console.SetOut(IO.TextWriter.Synchronized(StandInLog))
        Dim S As New LampStandIn({"4438:0101", "4412:0202", "4416:0303", "4432:0404"})
        S.Start("127.0.0.1")
        Return S
    End Function

    Public Function Open(Of T As clComInterface)(Ci As T, Optional Address As String = "127.0.0.1") As T
        Ci.InterfaceParam = Address
        Ci.Log = Sub(Level, Message) Logged.Add(Message)
        Dim errs As String = ""
        Ci.Open(errs)
        Assert.Equal("", errs)
        Return Ci
    End Function

    Public Shared Function Serial(Model As String) As String
        Return New Dictionary(Of String, String) From {{"4438", "0101"}, {"4412", "0202"}, {"4416", "0303"}, {"4432", "0404"}}(Model)
    End Function

    ''' <summary>
    ''' A selected lamp of the model; 4438 and 4432 on TCP, 4412 and 4416 on UDP. Its stand-in
    ''' lamp starts afresh.
    ''' </summary>
    Public Function Lamp(Model As String, Optional Ci As clComInterface = Nothing) As IesLamp
        Dim P As New IniParams With {.Model = Model, .Name = "Lamp " & Model, .Serial = Serial(Model)}
        Dim L As IesLamp
        Select Case Model
            Case "4438" : L = New IES4438(P)
            Case "4412" : L = New Ies4412(P)
            Case "4416" : L = New Ies4416(P)
            Case Else : L = New Ies4432(P)
        End Select
        SyncLock StandIn.Lamps
            StandIn.Lamps(P.Serial) = New Stubs.Lamp(Model, P.Serial)
        End SyncLock
        L.Log = Sub(Level, Message) Logged.Add(Message)
        L.ComInterface = If(Ci, If(Model = "4438" OrElse Model = "4432", CType(Tcp, clComInterface), Udp))
        L.Selected = True
        Return L
    End Function

    Public Shared Function StandInLamp(Model As String) As Stubs.Lamp
        Return StandIn.Lamps(Serial(Model))
    End Function

    ''' <summary>Pumps messages, so that the drivers hand back their jobs, until Condition holds.</summary>
    Public Shared Sub PumpUntil(Condition As Func(Of Boolean), Optional Milliseconds As Integer = 4000)
        Dim Watch = Stopwatch.StartNew()
        Do Until Condition() OrElse Watch.ElapsedMilliseconds > Milliseconds
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Assert.True(Condition())
    End Sub

    Public Shared Sub Pump(Milliseconds As Integer)
        Dim Watch = Stopwatch.StartNew()
        Do While Watch.ElapsedMilliseconds < Milliseconds
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Clicks a control of a form or user control by its designer name.</summary>
    Public Shared Sub Click(Owner As Control, Name As String)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Find(Of Control)(Owner, Name), {EventArgs.Empty})
    End Sub

    Public Shared Function Find(Of T As Control)(Owner As Control, Name As String) As T
        Return DirectCast(Owner.Controls.Find(Name, True)(0), T)
    End Function

    ''' <summary>
    ''' Clicks as Click does, while a timer closes the message boxes that the click opens and
    ''' answers a file dialog with FileName, as a person types it and presses Open.
    ''' </summary>
    Public Shared Sub ClickClosingMessageBoxes(Owner As Control, Name As String, Optional FileName As String = Nothing)
        Dim Closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler Closer.Tick, Sub() Application.OpenForms.OfType(Of Form).Where(Function(F) F IsNot Owner).ToList().ForEach(
            Sub(F)
                Dim FileBox = F.Controls.OfType(Of ComboBox).FirstOrDefault(Function(C) C.DropDownStyle = ComboBoxStyle.DropDown)
                If FileBox Is Nothing Then
                    F.Close()
                Else
                    FileBox.Text = FileName
                    F.Controls.OfType(Of Button).First(Function(B) B.Text = "Open").PerformClick()
                End If
            End Sub)
        Closer.Start()
        Click(Owner, Name)
        Closer.Stop()
    End Sub

    Public Shared Function TempDir() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Tcp.Close("")
        Udp.Close("")
    End Sub
End Class

''' <summary>
''' A lamp of the tests' own on a UDP port of another loopback address, answering each datagram
''' with what Responder makes of it.
''' </summary>
Friend Class FakeUdpLamp
    Implements IDisposable

    Private ReadOnly Socket As UdpClient
    Public ReadOnly Received As New List(Of String)

    Public Sub New(Address As String, Responder As Func(Of String, String))
        Socket = New UdpClient(New IPEndPoint(IPAddress.Parse(Address), 13312))
        Dim T As New Thread(
            Sub()
                Try
                    Do
                        Dim From As New IPEndPoint(IPAddress.Any, 0)
                        Dim Cmd = Text.Encoding.ASCII.GetString(Socket.Receive(From))
                        SyncLock Received
                            Received.Add(Cmd)
                        End SyncLock
                        Dim Answer = Text.Encoding.ASCII.GetBytes(Responder(Cmd) & vbLf)
                        Socket.Send(Answer, Answer.Length, From)
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        T.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Socket.Close()
    End Sub
End Class
