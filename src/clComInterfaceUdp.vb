' Runs a one-job-at-a-time command exchange with a device over UDP datagrams sent to port 13312 of
' the configured address. Each new job gets a one-byte id, sent as %xx before the closing line
' feed, so a reply can be matched to the send it answers and stale replies can be dropped. A job
' that times out is sent again with the same id until its UdpRetries count is used up. A 10 ms
' thread-pool timer moves the current job through its states. A Windows Forms timer returns
' finished jobs from JobsFinished through their callbacks, and IsBusy with TickLock keeps worker
' ticks from overlapping.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Threading.Thread

Public Class clComInterfaceUdp : Inherits clComInterface

    Private RemoteEndPoint As IPEndPoint
    ''' <summary>
    ''' Where each received datagram came from. RemoteEndPoint stays the lamp's.
    ''' </summary>
    Private SenderEndPoint As New IPEndPoint(IPAddress.Any, 0)
    Private IpAddressString As String
    Private mIsConnected As Boolean = False
    Private UdpClient As UdpClient
    Private LastAnswerBytes() As Byte
    Private WithEvents ThreadComTimer As Threading.Timer
    Private WithEvents CallBackTimer As New Windows.Forms.Timer
    Private Const ComInterval As Integer = 10
    Private ComJob As IesComJob = Nothing
    Private JobsFinished As New ConcurrentQueue(Of IesComJob)
    Private mIdleTicks As Integer = 10000
    ' Counts the time between communication cycles in 10 Millisecond tics.
    '10000 tics corresponds to 100 seconds. This is the maximum value.
    'In Low Power mode this counter will be evaluated by the clSyncLamp control and used to
    'switch on the transmission test pulse.
    Private Timeout As Integer = 500
    Private Stpw As New Stopwatch
    Private TimeoutCounter As Integer

    ''' <summary>
    ''' Replaced by each Receive; a datagram arrives whole, so nothing is joined across ticks.
    ''' </summary>
    Private RecBytes() As Byte
    ''' <summary>
    ''' An empty array, so its length stays zero when nothing was flushed.
    ''' </summary>
    Private DummyBytes(-1) As Byte
    Private BytesSoFar As Integer
    Private NumRead As Integer
    Private IsBusy As Boolean = False
    Private ReadOnly TickLock As New Object
    ''' <summary>
    ''' Id of the job in progress. It moves on once per dequeued job, not once per send, so resends
    ''' repeat it.
    ''' </summary>
    Private CmdId As Byte
    Private CmdIdStr As String
    ''' <summary>
    ''' How many times the current job has been sent, failed sends included.
    ''' </summary>
    Private CmdSentCounter As Integer
    Private IsCmdIdValid, IsCmdIdExisting, IsSuccess As Boolean

    ''' <summary>
    ''' Statistics is cleared only here, and Open and Close leave it as it is.
    ''' </summary>
    Public Sub New()
        Statistics.Clear()
    End Sub

    Public Overrides ReadOnly Property InterfaceType() As eInterfaceType
        Get
            Return eInterfaceType.UDP
        End Get
    End Property

    Public Overrides ReadOnly Property IsOpen() As Boolean
        Get
            Return mIsConnected
        End Get
    End Property

    Public Overrides Property InterfaceParam() As String
        Get
            Return IpAddressString
        End Get
        Set(ByVal Value As String)
            IpAddressString = Value
        End Set
    End Property

    Public Overrides ReadOnly Property IdleTicks() As Integer
        Get ' Counts the time between communication cycles in 10 Millisecond tics.
            '10000 tics corresponds to 100 seconds. This is the maximum value.
            'In Low Power mode this counter will be evaluated by the clSyncLamp control and used to
            'switch on the transmission test pulse.
            Return mIdleTicks
        End Get
    End Property


    Public Overrides Sub Open(ByRef errs As String)
        Open(500, errs)
    End Sub

    ''' <summary>
    ''' No packet is sent here. UDP has no connect, so Open succeeds once the address parses,
    ''' whether or not the device can be reached.
    ''' </summary>
    Public Overrides Sub Open(PingWait As Integer, ByRef errs As String)
        Timeout = PingWait
        If Not mIsConnected Then
            Try
                UdpClient = New UdpClient()

                ' IPAddress.Parse takes only a numeric address; a host name throws, and the
                ' message goes to errs.
                RemoteEndPoint = New IPEndPoint(IPAddress.Parse(IpAddressString), 13312)
                UdpClient.DontFragment = True
            Catch ex As Exception
                errs = ex.Message
                If UdpClient IsNot Nothing Then UdpClient.Close()
                Return
            End Try
            mIsConnected = True
            ThreadComTimer = New Threading.Timer(AddressOf ThreadComTimerTick, Nothing, 100, ComInterval)

            ' Finished jobs are collected every 50 ms on the thread that created this instance.
            CallBackTimer.Interval = 50
            CallBackTimer.Start()
        End If
    End Sub

    Public Overrides Sub Close(ByRef errs As String)
        CallBackTimer.Stop()
        ' Dispose does not wait for a tick that is already running, so Close waits here before it
        ' closes the socket. A late tick finds no timer and returns.
        If ThreadComTimer IsNot Nothing Then ThreadComTimer.Dispose()
        SyncLock TickLock
            ThreadComTimer = Nothing
            Do While IsBusy
                Sleep(1)
            Loop
        End SyncLock
        If UdpClient IsNot Nothing Then UdpClient.Close()
        mIsConnected = False
    End Sub

    Private Sub ThreadComTimerTick(ByVal state As Object)

        ' Counted before the busy check, so each 10 ms tick moves the idle count, and any queued
        ' job sets it back to zero.
        If (PriorityComJobs.Count > 0) OrElse (ComJobs.Count > 0) Then mIdleTicks = 0 Else mIdleTicks += 1

        SyncLock TickLock
            If IsBusy OrElse ThreadComTimer Is Nothing Then Return
            IsBusy = True
        End SyncLock

        If ComJob Is Nothing Then
            If PriorityComJobs.Count > 0 Then
                If Not PriorityComJobs.TryDequeue(ComJob) Then
                    IsBusy = False
                    Return
                End If
                ' The id wraps: after &HFE comes &HFF, then 0.
                If CmdId = &HFF Then
                    CmdId = 0
                Else
                    CmdId += 1
                End If
                ' Two upper-case hex digits, so id 10 gives %0A.
                CmdIdStr = "%" & CmdId.ToString("X02")
                CmdSentCounter = 0
            ElseIf ComJobs.Count > 0 Then
                If Not ComJobs.TryDequeue(ComJob) Then
                    IsBusy = False
                    Return
                End If
                If CmdId = &HFF Then
                    CmdId = 0
                Else
                    CmdId += 1
                End If
                CmdIdStr = "%" & CmdId.ToString("X02")
                CmdSentCounter = 0
            Else
                IsBusy = False
                Return
            End If
        End If


        If ComJob.Status = eComJobStatus.SendCmd Then
            If UdpClient Is Nothing Then
                mIsConnected = False
                ComJob.ErrStr = "NOCI UDP client is nothing"
                ComJob.Status = eComJobStatus.Finished
                JobsFinished.Enqueue(ComJob)
                ComJob = Nothing
                IsBusy = False
                Return
            End If

            'Kill available bytes in the stream before sending the Cmd
            ReDim DummyBytes(-1)
            ' Every waiting datagram is thrown away, but only the last one stays in DummyBytes, so
            ' the debug count is that datagram's length, not the total.
            Try
                While UdpClient.Available > 0
                    DummyBytes = UdpClient.Receive(SenderEndPoint)
                End While
            Catch ex As SocketException
                ' A port-unreachable report for an earlier datagram is dropped like a stale reply.
            End Try
            If DummyBytes.Length > 0 Then

                Debug.WriteLine("*** CountKilled = " & DummyBytes.Length.ToString())

            End If
            ' %xx is appended by the communication driver
            ' This is for checking that the received response is new.
            Dim SndCmd As String = ComJob.Cmd.TrimEnd(vbLf) & CmdIdStr & vbLf
            SendCmd(SndCmd, ComJob.ErrStr)

            ' Counted even when the send failed, and reset only when the next job is dequeued.
            CmdSentCounter += 1

            Stpw.Reset()
            Stpw.Start()

            If ComJob.ErrStr = "" Then
                TimeoutCounter = 0
                BytesSoFar = 0
                If ComJob.IsBroadcast Then

                    ComJob.TimeNeeded = Stpw.ElapsedMilliseconds
                    ComJob.Status = eComJobStatus.Finished
                    JobsFinished.Enqueue(ComJob)
                    ComJob = Nothing
                Else
                    ComJob.Status = eComJobStatus.WaitAnswer
                End If
            Else ' Sending command failed 
                ComJob.TimeNeeded = Stpw.ElapsedMilliseconds
                ComJob.ErrStr = "CIERS Cmd could not be sent."
                ComJob.Status = eComJobStatus.Finished
                JobsFinished.Enqueue(ComJob)
                ComJob = Nothing
            End If

        ElseIf ComJob.Status = eComJobStatus.WaitAnswer Then

            TimeoutCounter += ComInterval
            If TimeoutCounter > ComJob.TimeOut Then
                ' With UdpRetries 3 there are three sends in all. After the third timeout the
                ' count is 3, not below 3, so the job fails; 0 or 1 gives a single send. Setting
                ' SendCmd makes the next tick send again with the same id and restart
                ' TimeoutCounter.
                If CmdSentCounter < ComJob.UdpRetries Then  ' Retries
                    Statistics.Retries += 1
                    ComJob.Status = eComJobStatus.SendCmd  ' Retry caused by long-term timeout 
                Else
                    Statistics.FinalTimedOut += 1
                    ComJob.TimeNeeded = Stpw.ElapsedMilliseconds
                    ComJob.ErrStr = "TMOWA Timeout wait answer."
                    If DebugTrigger IsNot Nothing Then DebugTrigger(ComJob.Cmd)
                    ComJob.Status = eComJobStatus.Finished
                    JobsFinished.Enqueue(ComJob)
                    ComJob = Nothing
                End If

            Else
                'Answer looks like "Answer" & CmdIdStr & vbLf
                IsSuccess = False

                ' Only one datagram is read per tick, and the rest wait for later ticks.
                If UdpClient.Available > 0 Then
                    Try
                        RecBytes = UdpClient.Receive(SenderEndPoint)
                    Catch ex As SocketException
                        ' A port-unreachable report from an offline lamp is no answer: the job
                        ' waits on for its timeout.
                        IsBusy = False
                        Return
                    End Try
                    NumRead = RecBytes.Length
                    ComJob.Answer = System.Text.Encoding.ASCII.GetString(RecBytes)
                    IsCmdIdValid = False
                    IsCmdIdExisting = False

                    ComJob.Answer = ComJob.Answer.TrimEnd(vbLf)

                    ' The id is looked for only in the last three characters: "OK%0A" has % at
                    ' index 2 and yields "%0A". An answer of three characters or fewer counts as
                    ' having no id.
                    If ComJob.Answer.Length > 3 Then
                        If ComJob.Answer.Substring(ComJob.Answer.Length - 3, 1) = "%" Then
                            IsCmdIdExisting = True
                            Dim CmdIdStrAnswer As String = ComJob.Answer.Substring(ComJob.Answer.Length - 3, 3)

                            If CmdIdStrAnswer = CmdIdStr Then
                                IsCmdIdValid = True
                            End If

                        End If

                    End If

                    ' A matching id is accepted, with the id left on the end of Answer. A
                    ' different id means a reply to an earlier send, so Answer is cleared and the
                    ' job keeps waiting until its timeout.
                    If IsCmdIdExisting Then
                        If IsCmdIdValid Then
                            IsSuccess = True
                        Else
                            ComJob.Answer = ""
                        End If

                    Else
                        ' An answer without an id is accepted as it is. After a resend the worker
                        ' first pauses 500 ms, and during that pause other ticks find IsBusy set
                        ' and return.
                        If CmdSentCounter > 1 Then Sleep(500)
                        IsSuccess = True
                    End If

                    If IsSuccess Then
                        Statistics.Succeeded += 1
                        Statistics.Add(Stpw.ElapsedMilliseconds)
                        ComJob.Answer = ComJob.Answer.TrimEnd(vbLf)
                        ComJob.ErrStr = ""
                        ComJob.TimeStamp = Now
                        ComJob.TimeNeeded = Stpw.ElapsedMilliseconds
                        ComJob.Status = eComJobStatus.Finished
                        JobsFinished.Enqueue(ComJob)
                        ComJob = Nothing

                    End If
                End If
            End If
        End If
        IsBusy = False
    End Sub

    ''' <summary>
    ''' Sends the whole command as one ASCII datagram to RemoteEndPoint. Any exception text goes
    ''' back in errs, and nothing is written to the command log.
    ''' </summary>
    Private Sub SendCmd(ByVal Cmd As String, ByRef errs As String)
        Try
            Dim CmdBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Cmd)
            UdpClient.Send(CmdBytes, CmdBytes.Length, RemoteEndPoint)
            errs = ""
        Catch ex As Exception
            errs = "EXUDP Exception: " & ex.Message

        End Try
    End Sub

    ''' <summary>
    ''' Hands back at most one finished job per tick, with the timer stopped around the callback so
    ''' it cannot run again before the callback returns.
    ''' </summary>
    Private Sub CallBackTimer_Tick(ByVal sender As System.Object, ByVal e As EventArgs) Handles CallBackTimer.Tick
        Dim Job As IesComJob = Nothing
        If JobsFinished.Count = 0 Then Return
        CallBackTimer.Stop()
        If JobsFinished.TryDequeue(Job) Then
            If Job.CompletionCallback IsNot Nothing Then
                Job.CompletionCallback.Invoke(Job)
            End If
        End If
        CallBackTimer.Start()
    End Sub

End Class
