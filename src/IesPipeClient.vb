' Talks to a named pipe server one command at a time. SendReceive hands over an IesComJob, and a
' 100 ms timer drives it through its states. An asynchronous write sends the command line, and a
' background task reads reply lines and flags the latest one. When the job finishes, times out or
' fails, the timer fills Answer or ErrStr, sets Finished and calls the job's callback on the timer
' thread. The timer, the read task and the write continuation share the answer, the flags, the
' send exception and the current job through plain fields.
Imports System.IO.Pipes
Imports System.IO
Imports System.Threading
Public Class IesPipeClient
    Private mIsAnswerAvail As Boolean = False
    Private mIsConnected As Boolean = False
    Private mAnswer As String = Nothing
    Private mPipeName As String
    Private mTimeoutCounter As Integer
    Private AnswerTask As Task
    Private ReadTaskCanceller As CancellationTokenSource = New CancellationTokenSource()

    Private mComJob As IesComJob = Nothing
    Private WithEvents JobTimer As System.Threading.Timer
    Private CmdPipe As NamedPipeClientStream
    Private CmdWriter As StreamWriter
    Private AnswerReader As StreamReader
    Private SendException As Exception


    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mIsConnected
        End Get
    End Property

    Public ReadOnly Property IsAnswerAvail As Boolean
        Get
            If mIsConnected = False Then Throw New InvalidOperationException("Pipe is not connected.")
            Return mIsAnswerAvail
        End Get
    End Property

    ''' <summary>
    ''' Reading the answer consumes it: IsAnswerAvail stays False until the next line arrives.
    ''' </summary>
    Public ReadOnly Property Answer As String
        Get
            If mIsConnected = False Then Throw New InvalidOperationException("Pipe is not connected.")
            mIsAnswerAvail = False
            Return mAnswer
        End Get
    End Property

    ''' <summary>
    ''' Lists the pipe namespace and compares full paths with List.Contains, so the name must match
    ''' exactly, including case.
    ''' </summary>
    Public Shared Function PipeExists(PipeName As String) As Boolean
        Dim AllPipes As New List(Of String)(Directory.GetFiles("\\.\pipe\"))
        Return AllPipes.Contains($"\\.\pipe\{PipeName}")
    End Function

    Public Sub New(ByVal PipeName As String)
        mPipeName = PipeName
        CmdPipe = New NamedPipeClientStream(".", mPipeName, PipeDirection.InOut, PipeOptions.Asynchronous)

        CmdWriter = New StreamWriter(CmdPipe)
        AnswerReader = New StreamReader(CmdPipe)

        AnswerTask = New Task(Sub() ReadAnswerTask(ReadTaskCanceller.Token))
        JobTimer = New Threading.Timer(AddressOf TimerCallback)
        ' Connect waits at most 300 ms and throws TimeoutException when no server accepts, so the
        ' constructor fails. The read task starts only after a connection.
        CmdPipe.Connect(300)
        AnswerTask.Start()
        mIsConnected = CmdPipe.IsConnected()
        CmdWriter.AutoFlush = True
    End Sub

    Public Sub Dispose()
        ' After Dispose, IsConnected is False, and both Answer and IsAnswerAvail throw.
        JobTimer.Dispose()
        ReadTaskCanceller.Cancel()
        AnswerReader.Close()
        If CmdWriter IsNot Nothing Then
            If mIsConnected Then
            End If
        End If
        mIsConnected = False
    End Sub

    Private Sub TimerCallback()
        ' The timer is stopped on entry so that ticks cannot overlap while a job is handled. It is
        ' re-armed at the end only while a job is still running.
        JobTimer.Change(-1, -1)
        ' Timeout on sending / receiving
        If mTimeoutCounter > 0 Then
            mTimeoutCounter -= 100
            If mTimeoutCounter <= 0 Then
                mComJob.Answer = ""
                mComJob.ErrStr = "TMO Timeout in state " & mComJob.Status.ToString
                mComJob.Status = eComJobStatus.Finished
                mComJob.CompletionCallback(mComJob)
                mComJob = Nothing
                Exit Sub
            End If
        End If

        ' Exception during sending
        If SendException IsNot Nothing Then
            mComJob.Answer = ""
            mComJob.ErrStr = "SEXC Exception in state " & mComJob.Status.ToString &
                ". Message: " & SendException.Message
            ' Reported once: the next job starts without it.
            SendException = Nothing
            mComJob.Status = eComJobStatus.Finished
            mComJob.CompletionCallback(mComJob)
            mComJob = Nothing
            Exit Sub
        End If

        ' Exception during read and parse line
        If AnswerTask.Exception IsNot Nothing Then
            mComJob.Answer = ""
            mComJob.ErrStr = "REXC Exception in state " & mComJob.Status.ToString &
                ". Message: " & AnswerTask.Exception.Message
            mComJob.Status = eComJobStatus.Finished
            mComJob.CompletionCallback(mComJob)
            mComJob = Nothing
            Exit Sub
        End If

        ' Completely disconnected - abort everything in flight
        If mIsConnected = False Then
            mComJob.Answer = ""
            mComJob.ErrStr = "DISC Pipe is disconnected."
            mComJob.Status = eComJobStatus.Finished
            mComJob.CompletionCallback(mComJob)
            mComJob = Nothing
            Exit Sub
        End If

        ' Basic operation
        If mComJob.Status = eComJobStatus.SendCmd Then
            ' The flag is cleared before sending so that a line read for an earlier job is not
            ' taken as this job's answer.
            mIsAnswerAvail = False
            ' SendCmdAsync sets WaitAnswer once the write completes. A write error is stored in
            ' SendException and reported on the next tick.
            SendCmdAsync(mComJob.Cmd)
            mComJob.Status = eComJobStatus.WaitCmdSent
        ElseIf mComJob.Status = eComJobStatus.WaitCmdSent Then
        ElseIf mComJob.Status = eComJobStatus.WaitAnswer Then
            If (mIsAnswerAvail = True) Then
                mComJob.Answer = mAnswer
                mComJob.Answer = mComJob.Answer.TrimEnd(ControlChars.Lf)
                mComJob.ErrStr = ""
                mComJob.Status = eComJobStatus.Finished
                mComJob.TimeStamp = Now
                mComJob.CompletionCallback(mComJob)
                mComJob = Nothing
                Exit Sub
            End If
        End If
        JobTimer.Change(100, 100)


    End Sub

    Public Sub SendReceive(ByVal ComJob As IesComJob)
        ' The stream's own state is checked, so a dropped server known to the stream fails here
        ' rather than inside the timer.
        If CmdPipe.IsConnected = False Then mIsConnected = False
        If mIsConnected = False Then Throw New InvalidOperationException("Pipe is not connected.")
        ' Only one job runs at a time; the slot is freed when the timer finishes the job.
        If mComJob IsNot Nothing Then Throw New InvalidOperationException("Another ComJob is in progress.")
        mComJob = ComJob
        mComJob.Answer = ""
        mComJob.ErrStr = ""
        mTimeoutCounter = mComJob.TimeOut
        JobTimer.Change(100, 100)
    End Sub

    Private Sub ReadAnswerTask(ByVal CancelToken As CancellationToken)
        While Not CancelToken.IsCancellationRequested
            Dim AnswerLine As String = AnswerReader.ReadLine
            If AnswerLine IsNot Nothing Then
                ' Each line overwrites the previous one, so only the latest unread line is kept.
                mAnswer = AnswerLine.TrimEnd(ControlChars.Lf)
                mIsAnswerAvail = True
            Else
                ' Nothing means the server closed the pipe. The read task then ends, and the job in
                ' flight and any later one fail as disconnected.
                mIsConnected = False
                Exit While
            End If
            CancelToken.ThrowIfCancellationRequested()
        End While
    End Sub

    ''' <summary>
    ''' The caller does not wait for this Async Sub. Errors reach the timer through SendException
    ''' instead of being thrown.
    ''' </summary>
    Private Async Sub SendCmdAsync(ByVal Cmd As String)
        Try
            Await CmdWriter.WriteLineAsync(Cmd)
            mComJob.Status = eComJobStatus.WaitAnswer
        Catch e As Exception
            SendException = e
        End Try
    End Sub


End Class
