' Base class for a command link to devices, with the transport left to subclasses through Open,
' Close and IsOpen. Each command becomes an IesComJob placed on ComJobs or PriorityComJobs, and
' whoever drains those queues advances the job's Status and fills Answer or ErrStr. RemoteCmd
' blocks until its job is Finished. BoadcastCmd and QueueCmd return at once, QueueCmd optionally
' carrying a CompletionCallback. A nested statistics class counts round-trip times in fixed
' buckets.
Imports System.Collections.Concurrent
Imports System.Threading

Public MustInherit Class clComInterface

    Public Log As mLog
    Public DebugTrigger As DebugTriggerCallbackDelegate
    Public ComJobs As New ConcurrentQueue(Of IesComJob)               ' all cmds in the interface port
    ''' <summary>
    ''' RemoteCmd, while the interface is open, and BoadcastCmd place their jobs here, never in
    ''' ComJobs.
    ''' </summary>
    Public PriorityComJobs As New ConcurrentQueue(Of IesComJob)
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 51 entries, indices 0 to 50.
    ''' </summary>
    Public ResponseTimeInfo(50) As Integer
    Public DoCmdLog As Boolean = False
    Public CmdLogPath As String = ""

    Friend Statistics As New clStatistics

    Public MustOverride ReadOnly Property InterfaceType As eInterfaceType
    Public MustOverride Property InterfaceParam As String
    Public MustOverride Sub Open(ByRef errs As String)
    Public MustOverride Sub Open(PingWait As Integer, ByRef errs As String)
    Public MustOverride Sub Close(ByRef errs As String)
    Public MustOverride ReadOnly Property IsOpen As Boolean
    Public MustOverride ReadOnly Property IdleTicks As Integer

    Public Sub RemoteCmd(cmd As String, ByRef ans As String, ByRef errs As String)
        RemoteCmd(cmd, ans, errs, CInt(GlobalConst.DefaultAnswerTimeout))
    End Sub

    ''' <summary>
    ''' Callers should preset ans and errs: on success only ans is assigned, on failure only errs.
    ''' Log must be set, because failures call Log.Invoke, which throws on Nothing. Timeout is only
    ''' stored on the job; the wait below never reads it.
    ''' </summary>
    Public Sub RemoteCmd(cmd As String, ByRef ans As String, ByRef errs As String, Timeout As Integer)
        Dim cj As New IesComJob With {
            .Cmd = cmd,
            .Answer = "",
            .TimeOut = Timeout,
            .UdpRetries = 2,
            .ProcessTag = 0,
            .ErrStr = "",
            .CompletionCallback = Nothing,
            .Status = eComJobStatus.SendCmd
        }

        ' The job object is shared with whoever processes the queue; its fields are read back
        ' below. No tick processes it while the interface is not open.
        If IsOpen Then PriorityComJobs.Enqueue(cj)

        ' Blocks the calling thread, polling every 10 ms, until the job is marked Finished. The
        ' loop itself has no timeout, but it ends when the interface is not open.
        Do
            Thread.Sleep(10)
        Loop Until cj.Status = eComJobStatus.Finished OrElse Not IsOpen
        ' The loop tests Finished before IsOpen, and this check repeats that test, so a job that
        ' finishes just as the interface closes is still reported as a success.
        If cj.Status <> eComJobStatus.Finished Then
            ' A job queued before a Close stays queued as it is.
            errs = "NOCN Interface is not open."
            Log.Invoke(2, "Cmd " & cmd & " failed: " & errs)
            Return
        End If
        If cj.ErrStr = "" Then
            ans = cj.Answer
        Else
            errs = cj.ErrStr
            Log.Invoke(2, "Cmd " & cmd & " failed: " & errs)
        End If

        cj.Status = eComJobStatus.Idle

    End Sub

    ''' <summary>
    ''' Unlike RemoteCmd, this enqueues even while the interface is closed and returns at once, with
    ''' zero timeout and retries and no callback.
    ''' </summary>
    Public Sub BoadcastCmd(cmd As String)
        Dim cj As New IesComJob With {
            .Cmd = cmd,
            .IsBroadcast = True,
            .Answer = "",
            .TimeOut = 0,
            .UdpRetries = 0,
            .ProcessTag = 0,
            .ErrStr = "",
            .CompletionCallback = Nothing,
            .Status = eComJobStatus.SendCmd
        }
        PriorityComJobs.Enqueue(cj)
    End Sub

    ''' <summary>
    ''' Enqueues the caller's job unchanged, always on the normal queue.
    ''' </summary>
    Public Sub QueueCmd(ComJob As IesComJob)
        ComJobs.Enqueue(ComJob)
    End Sub

    Public Sub QueueCmd(Cmd As String, CmdCallback As ComJobCallbackDelegate)
        QueueCmd(Cmd, CmdCallback, False)
    End Sub

    ''' <summary>
    ''' Example: QueueCmd("X", cb) goes to ComJobs with UdpRetries 1, while QueueCmd("X", cb, True)
    ''' goes to PriorityComJobs with UdpRetries 2. Neither waits.
    ''' </summary>
    Public Sub QueueCmd(Cmd As String, CmdCallback As ComJobCallbackDelegate, IsPriority As Boolean)
        Dim cj As New IesComJob With {
            .Cmd = Cmd,
            .Answer = "",
            .TimeOut = CInt(GlobalConst.DefaultAnswerTimeoutUdp),
            .UdpRetries = If(IsPriority, 2, 1),
            .ProcessTag = 0,
            .ErrStr = "",
            .CompletionCallback = CmdCallback,
            .Status = eComJobStatus.SendCmd
        }
        If IsPriority Then PriorityComJobs.Enqueue(cj) Else ComJobs.Enqueue(cj)
    End Sub

    Protected Friend Class clStatistics
        Public TripBelow25ms As Integer
        Public Trip25to50ms As Integer
        Public Trip50to100ms As Integer
        Public Trip100to200ms As Integer
        Public Trip200to500ms As Integer
        Public Trip500to1000ms As Integer
        Public TripAvove1000ms As Integer
        Public Retries As Integer
        Public FinalTimedOut As Integer
        Public Succeeded As Integer

        Public Sub Clear()
            TripBelow25ms = 0
            Trip25to50ms = 0
            Trip50to100ms = 0
            Trip100to200ms = 0
            Trip200to500ms = 0
            Trip500to1000ms = 0
            TripAvove1000ms = 0
            Retries = 0
            FinalTimedOut = 0
            Succeeded = 0
        End Sub
        ''' <summary>
        ''' Upper bounds are inclusive: 25 counts as TripBelow25ms, 26 as Trip25to50ms and 1001 as
        ''' TripAvove1000ms; zero or negative times land in the first bucket.
        ''' </summary>
        Public Sub Add(TripTime As Integer)
            If TripTime <= 25 Then
                TripBelow25ms += 1
            ElseIf TripTime <= 50 Then
                Trip25to50ms += 1
            ElseIf TripTime <= 100 Then
                Trip50to100ms += 1
            ElseIf TripTime <= 200 Then
                Trip100to200ms += 1
            ElseIf TripTime <= 500 Then
                Trip200to500ms += 1
            ElseIf TripTime <= 1000 Then
                Trip500to1000ms += 1
            Else
                TripAvove1000ms += 1
            End If
            ' Every counter is wiped together once Succeeded passes 2,147,483,547, so the counts
            ' stay comparable.
            If Succeeded > (Int32.MaxValue - 100) Then Clear()
        End Sub
    End Class
    Public Delegate Sub DebugTriggerCallbackDelegate(Cmd As String)
    ''' <summary>
    ''' Inside this class, mLog resolves to this nested delegate, so Log has this type; a method
    ''' with the matching signature can be assigned to it directly.
    ''' </summary>
    Public Delegate Sub mLog(Level As Integer, Message As String)

End Class
