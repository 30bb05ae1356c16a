' Runs a line-based command exchange with one device over TCP port 8000, one job at a time. Open
' connects and starts two timers. A thread-pool timer ticks every 10 ms and moves the current job
' from sending to waiting to finished. A Windows Forms timer hands finished jobs back through
' their completion callbacks. Jobs come from the base class's PriorityComJobs and ComJobs queues,
' priority first, and finished ones pass through JobsFinished. IsBusy and TickLock keep ticks from
' overlapping, and Close waits on them before it closes the stream.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Threading.Thread

Public Class clComInterfaceTcp : Inherits clComInterface

    Private RemoteEndPoint As IPEndPoint
    Private IpAddressString As String
    Private mIsConnected As Boolean = False
    Private TcpClient As TcpClient
    Private IsTcpPacketAvail As Boolean

    Private TcpStream As NetworkStream
    Private WithEvents ThreadComTimer As Threading.Timer
    Private WithEvents CallBackTimer As New Windows.Forms.Timer
    Private Const ComInterval As Integer = 10
    ''' <summary>
    ''' The job in progress. It lives on from tick to tick until a path to Finished sets it back to
    ''' Nothing, and only then can a tick dequeue a new job.
    ''' </summary>
    Private ComJob As IesComJob = Nothing
    ''' <summary>
    ''' Hand-off from the worker ticks to CallBackTimer_Tick, which run on different threads, hence
    ''' a concurrent queue.
    ''' </summary>
    Private JobsFinished As New ConcurrentQueue(Of IesComJob)
    ''' <summary>
    ''' Starts at 10000, the value the note below gives as the maximum, so a fresh interface reads
    ''' as idle until the first job is queued.
    ''' </summary>
    Private mIdleTicks As Integer = 10000
    ' Counts the time between communication cycles in 10 Millisecond tics.
    '10000 tics corresponds to 100 seconds. This is the maximum value.
    'In Low Power mode this counter will be evaluated by the clSyncLamp control and used to
    'switch on the transmission test pulse.

    Private CmdLogger As IO.StreamWriter
    ''' <summary>
    ''' Restarted right after each write, so TimeNeeded and the statistics count from the send to
    ''' the answer, not time spent in the queue.
    ''' </summary>
    Private Stpw As New Stopwatch
    Private callBack As AsyncCallback

    ''' <summary>
    ''' Milliseconds spent waiting for the answer, counted as ComInterval per tick rather than read
    ''' from a clock.
    ''' </summary>
    Private TimeoutCounter As Integer

    ''' <summary>
    ''' Holds 257 bytes (upper bound 256); BytesSoFar marks how much of it the current answer has
    ''' filled.
    ''' </summary>
    Private RecBytes(256) As Byte
    Private BytesSoFar As Integer
    Private NumRead As Integer
    ''' <summary>
    ''' Threading.Timer can start a new callback while the previous one still runs. Such a tick
    ''' returns at once instead of working on the same job; TickLock makes the check and the set
    ''' one step.
    ''' </summary>
    Private IsBusy As Boolean = False
    Private ReadOnly TickLock As New Object
    Private RTIdx As Integer = 0

    Public Overrides ReadOnly Property InterfaceType() As eInterfaceType
        Get
            Return eInterfaceType.TCP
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
            'In Low Power mode this counter will be evaluated by the clSyncLamp control.
            Return mIdleTicks
        End Get
    End Property


    Public Shared Sub ProcessDnsInformation(result As IAsyncResult)

    End Sub

    ''' <summary>
    ''' Uses a 500 ms connect wait.
    ''' </summary>
    Public Overrides Sub Open(ByRef errs As String)
        Open(500, errs)
    End Sub

    ''' <summary>
    ''' PingWait is how many milliseconds the connect may take; a slower connect is given up and
    ''' reported in errs. Nothing happens if the interface is already connected.
    ''' </summary>
    Public Overrides Sub Open(PingWait As Integer, ByRef errs As String)
        callBack = New AsyncCallback(AddressOf ProcessDnsInformation)

        If Not mIsConnected Then
            Try
                TcpClient = New TcpClient()
                ' Port 8000 is fixed; the host comes from InterfaceParam.
                Dim t As Task = TcpClient.ConnectAsync(IpAddressString, 8000)
                ' Wait returns False on timeout, while a failed connect makes Wait throw, which
                ' lands in the Catch below.
                If t.Wait(PingWait) AndAlso t.IsCompleted Then
                    TcpStream = TcpClient.GetStream
                Else
                    TcpClient.Close()
                    TcpClient = Nothing
                    mIsConnected = False
                    errs = "TCP connect failed. "
                    Return
                End If


                ' The name joins CmdLog, the address with dots turned into underscores and the
                ' date, so each device gets one log file per day.
                Dim CmdLogFileName = "CmdLog" & InterfaceParam.Replace("."c, "_"c) & _
                    Now.ToString("yyyy-MM-dd") & ".clg"

                If DoCmdLog Then
                    ' An existing file for the day is appended to, so reopening on the same day
                    ' keeps the earlier entries.
                    If My.Computer.FileSystem.FileExists(IO.Path.Combine(CmdLogPath, CmdLogFileName)) Then
                        CmdLogger = New IO.StreamWriter(IO.Path.Combine(CmdLogPath, CmdLogFileName), True)
                        CmdLogger.WriteLine("* Interface opened *")
                    Else
                        CmdLogger = New IO.StreamWriter(IO.Path.Combine(CmdLogPath, CmdLogFileName))
                        CmdLogger.WriteLine("* Interface opened *")
                    End If
                End If

            Catch ex As Exception
                ' Appends to whatever text the caller passed in, unlike the timeout branch above,
                ' which replaces it.
                errs = errs & ex.Message
                If TcpClient IsNot Nothing Then TcpClient.Close()
                Return
            End Try
            mIsConnected = True
            ' First tick after 100 ms, then one every ComInterval (10 ms) on a thread-pool thread.
            ThreadComTimer = New Threading.Timer(AddressOf ThreadComTimerTick, Nothing, 100, ComInterval)

            ' A Windows Forms timer, so completion callbacks run on the thread that created this
            ' instance, not on the worker thread.
            CallBackTimer.Interval = 5
            CallBackTimer.Start()
        End If
    End Sub

    Public Overrides Sub Close(ByRef errs As String)
        CallBackTimer.Stop()
        ' Dispose does not wait for a tick that is already running, so Close waits here before it
        ' closes the stream and the logger. A late tick finds no timer and returns.
        If ThreadComTimer IsNot Nothing Then ThreadComTimer.Dispose()
        SyncLock TickLock
            ThreadComTimer = Nothing
            Do While IsBusy
                Sleep(1)
            Loop
        End SyncLock
        If TcpStream IsNot Nothing Then
            TcpStream.Close()
            Sleep(100)
        End If


        If TcpClient IsNot Nothing Then TcpClient.Close()
        mIsConnected = False

        ' Finished jobs that were not yet handed back are dropped here, and their completion
        ' callbacks never run.
        Dim dmy As IesComJob = Nothing
        While Not JobsFinished.IsEmpty
            JobsFinished.TryDequeue(dmy)
        End While

        If CmdLogger IsNot Nothing Then
            CmdLogger.WriteLine("* Interface closed *")
            CmdLogger.Close()
            CmdLogger = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Writes into ResponseTimeInfo as a ring. With a length of 4 the slots go 0, 1, 2, 3, then 0
    ''' again, so the newest reading overwrites the oldest.
    ''' </summary>
    Private Sub AddResponseTime(ResponseTime As Integer)
        ResponseTimeInfo(RTIdx) = ResponseTime
        If RTIdx < ResponseTimeInfo.Length - 1 Then
            RTIdx += 1
        Else
            RTIdx = 0
        End If
    End Sub

    Private Sub ThreadComTimerTick(ByVal state As Object)

        ' Counted before the busy check, so every 10 ms tick moves the idle count, even one that
        ' returns at once. Any queued job sets it back to zero.
        If (PriorityComJobs.Count > 0) OrElse (ComJobs.Count > 0) Then mIdleTicks = 0 Else mIdleTicks += 1

        SyncLock TickLock
            If IsBusy OrElse ThreadComTimer Is Nothing Then Return
            IsBusy = True
        End SyncLock

        ' A new job is taken only when none is in progress, and priority jobs always go before
        ' normal ones.
        If ComJob Is Nothing Then
            If PriorityComJobs.Count > 0 Then
                ' Count and TryDequeue are separate steps, so if another thread emptied the queue
                ' in between, the tick simply ends.
                If Not PriorityComJobs.TryDequeue(ComJob) Then
                    IsBusy = False
                    Return
                End If
            ElseIf ComJobs.Count > 0 Then
                If Not ComJobs.TryDequeue(ComJob) Then
                    IsBusy = False
                    Return
                End If
            Else
                IsBusy = False
                Return
            End If

        End If


        ' A job passes through SendCmd, then WaitAnswer over later ticks, then Finished. Every
        ' path to Finished enqueues it to JobsFinished and clears ComJob.
        If ComJob.Status = eComJobStatus.SendCmd Then

            If TcpClient Is Nothing Then
                mIsConnected = False
                ComJob.ErrStr = "NOCI TCP client is nothing"
                ComJob.Status = eComJobStatus.Finished
                JobsFinished.Enqueue(ComJob)
                ComJob = Nothing
                If DoCmdLog Then CmdLogger?.WriteLine(Now.ToString("HH:mm:ss") & " - " & "NOCI TCP client is nothing")
                IsBusy = False
                Return
            End If

            ' A dropped connection finishes the job with an error and clears mIsConnected, so
            ' IsOpen turns False.
            If Not TcpClient.Connected Then
                mIsConnected = False
                ComJob.ErrStr = "NOCN TCP is closed"
                ComJob.Status = eComJobStatus.Finished
                JobsFinished.Enqueue(ComJob)
                ComJob = Nothing
                If DoCmdLog Then CmdLogger?.WriteLine(Now.ToString("HH:mm:ss") & " - " & "NOCN TCP is closed")
                IsBusy = False
                Return
            End If

            'Kill available bytes in the stream before sending the Cmd
            Dim CountKilled = 0
            ' Leftover bytes, such as a late answer to a job that timed out, would otherwise be
            ' read as the start of this job's answer.
            Do While TcpStream.DataAvailable
                TcpStream.ReadByte()
                CountKilled += 1
            Loop
            If CountKilled > 0 Then

                Debug.WriteLine("*** CountKilled = " & CountKilled.ToString())
                If DoCmdLog Then CmdLogger?.WriteLine(Now.ToString("HH:mm:ss") & " - " & "*** CountKilled = " & CountKilled.ToString())

            End If

            ' The outcome comes back in ErrStr, where empty means the write went through.
            SendCmd(ComJob.Cmd, ComJob.ErrStr)


            Stpw.Reset()
            Stpw.Start()

            If ComJob.ErrStr = "" Then
                TimeoutCounter = 0
                BytesSoFar = 0
                ' A broadcast job expects no answer and finishes right after the write, so its
                ' TimeNeeded is close to zero.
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
                ' The exception text from SendCmd is replaced by a fixed code here, and only the
                ' command log keeps the detail.
                ComJob.ErrStr = "CIERS Cmd could not be sent."
                ComJob.Status = eComJobStatus.Finished
                JobsFinished.Enqueue(ComJob)
                If DoCmdLog Then CmdLogger?.WriteLine(Now.ToString("HH:mm:ss") & " - " & "CIERS Cmd could not be sent.")
                ComJob = Nothing
            End If

        ElseIf ComJob.Status = eComJobStatus.WaitAnswer Then

            ' With TimeOut 500 the job fails on the 51st waiting tick, when the counter reaches
            ' 510. The check comes before the read, so bytes that arrive on that tick are not
            ' read.
            TimeoutCounter += ComInterval
            If TimeoutCounter > ComJob.TimeOut Then
                Statistics.FinalTimedOut += 1
                ComJob.TimeNeeded = Stpw.ElapsedMilliseconds
                ComJob.ErrStr = "TMOWA Timeout wait answer."
                ComJob.Status = eComJobStatus.Finished
                JobsFinished.Enqueue(ComJob)
                If DebugTrigger IsNot Nothing Then DebugTrigger(ComJob.Cmd)
                If DoCmdLog Then CmdLogger?.WriteLine(Now.ToString("HH:mm:ss") & " - " & ComJob.Cmd & " TMOWA Timeout wait answer.")
                ComJob = Nothing

            ElseIf TcpStream IsNot Nothing AndAlso TcpStream.DataAvailable Then

                ' Reads into the free rest of the buffer, so an answer that arrives in several
                ' pieces is joined across ticks.
                NumRead = TcpStream.Read(RecBytes, BytesSoFar, RecBytes.Length - BytesSoFar)
                BytesSoFar += NumRead

                ' The whole buffer so far is decoded each time, so Answer holds the partial text
                ' until the line feed arrives.
                ComJob.Answer = Encoding.ASCII.GetString(RecBytes, 0, BytesSoFar)
                If DoCmdLog Then CmdLogger?.WriteLine(Now.ToString("HH:mm:ss") & " < " & ComJob.Answer)

                ' A line feed anywhere ends the answer, and TrimEnd then strips only the trailing
                ' line feeds.
                If ComJob.Answer.Contains(vbLf) Then
                    ComJob.Answer = ComJob.Answer.TrimEnd(vbLf)
                    ComJob.ErrStr = ""
                    ComJob.TimeStamp = Now
                    ComJob.TimeNeeded = Stpw.ElapsedMilliseconds
                    AddResponseTime(Stpw.ElapsedMilliseconds)

                    Statistics.Succeeded += 1
                    Statistics.Add(Stpw.ElapsedMilliseconds)

                    ComJob.Status = eComJobStatus.Finished
                    JobsFinished.Enqueue(ComJob)
                    ComJob = Nothing

                End If
            End If
        End If
        IsBusy = False

    End Sub

    ''' <summary>
    ''' Writes the command as ASCII exactly as given, adding no terminator, so characters outside
    ''' ASCII go out as question marks. On failure errs gets the exception message, and the caller
    ''' finishes the job with an error.
    ''' </summary>
    Private Sub SendCmd(ByVal Cmd As String, ByRef errs As String)

        Try
            Dim CmdBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Cmd)
            TcpStream.Write(CmdBytes, 0, CmdBytes.Length)
            errs = ""
            If CmdLogger IsNot Nothing Then
                If DoCmdLog Then CmdLogger.WriteLine(Now.ToString("HH:mm:ss") & " > " & Cmd)
            End If

        Catch ex As Exception
            errs = "EXTCP Exception: " & ex.Message
            If DoCmdLog Then CmdLogger?.WriteLine(Now.ToString("HH:mm:ss") & " - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hands back at most one job per tick. The timer is stopped around the callback, so a slow
    ''' callback, or one that pumps messages, cannot start another tick midway.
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
