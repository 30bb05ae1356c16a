' Serves one named pipe client at a time on a background task. It listens, raises CmdReceived for
' each line the client sends, and after the client leaves or a read fails, creates a fresh pipe
' and listens again. SendAnswer writes reply lines back on the same pipe. Both events are raised
' on the server task's thread, so handlers run there.
Imports System.IO.Pipes
Imports System.IO
Imports System.Threading
Public Class IesPipeServer
    Public Event CmdReceived(Cmd As String)
    Public Event StatusChanged(Info As String)

    Private mPipeName As String
    Private CmdServer As Task
    Private CmdTaskCanceller As CancellationTokenSource = New CancellationTokenSource()
    Private CmdReader As StreamReader
    Private AnswerWriter As StreamWriter
    Private CmdPipe As System.IO.Pipes.NamedPipeServerStream
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return CmdPipe.IsConnected
        End Get
    End Property

    Public Sub New(PipeName As String)
        mPipeName = PipeName
        CmdServer = New Task(Sub() CmdServerTask(CmdTaskCanceller.Token))
        CmdServer.Start()
    End Sub
    Public Sub Dispose()
        ' Cancelling stops both loops at their next check, and the writer, reader and pipe are
        ' then closed.
        CmdTaskCanceller.Cancel()
        If AnswerWriter IsNot Nothing Then
            AnswerWriter.Close()
            AnswerWriter.Dispose()
        End If

        If CmdPipe IsNot Nothing Then
            CmdReader.Close()
            CmdReader.Dispose()
            CmdPipe.Close()
            CmdPipe.Dispose()
        End If
    End Sub

    Public Sub SendAnswer(Answer As String)
        If CmdPipe.IsConnected = False Then Throw New InvalidOperationException("Pipe is not connected.")
        ' AutoFlush makes each answer leave the writer as soon as WriteLine returns.
        AnswerWriter.AutoFlush = True
        ' Written before returning, so a failed write throws to the caller.
        AnswerWriter.WriteLine(Answer)
    End Sub

    Private Sub CmdServerTask(ByVal CancelToken As CancellationToken)
        Dim CurrCmd As String

        While Not CancelToken.IsCancellationRequested
            RaiseEvent StatusChanged("Start listening - wait for connection.")
            ' Only one instance of this pipe name is allowed, so no second server with the same
            ' name can be created while this pipe exists.
            CmdPipe = New NamedPipeServerStream(mPipeName, PipeDirection.InOut, 1,
                                                PipeTransmissionMode.Byte, PipeOptions.Asynchronous,
                                                1024, 1204)
            AnswerWriter = New StreamWriter(CmdPipe)
            CmdReader = New StreamReader(CmdPipe)
            ' Blocks until a client connects; cancellation is not noticed while waiting here.
            CmdPipe.WaitForConnection()
            RaiseEvent StatusChanged("A cmd pipe has connected.")
            CurrCmd = ""
            While Not CancelToken.IsCancellationRequested
                Try
                    CurrCmd = CmdReader.ReadLine()
                    ' Nothing from ReadLine means the client closed its end. The pipe is closed
                    ' and the outer loop listens on a new one.
                    If CurrCmd Is Nothing Then
                        RaiseEvent StatusChanged("Client has disconnected.")
                        CmdPipe.Close()
                        Me.CmdReader = Nothing
                        Me.AnswerWriter = Nothing
                        Exit While
                    End If
                    RaiseEvent CmdReceived(CurrCmd)
                Catch ex As Exception
                    RaiseEvent StatusChanged("Server EXC: " & ex.Message)
                    ' The pipe is dropped and the outer loop listens again on a fresh one.
                    CmdPipe.Dispose()
                    Exit While
                End Try
            End While
        End While
        RaiseEvent StatusChanged("Server task ends.")
    End Sub
End Class
