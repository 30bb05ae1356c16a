Imports System.IO

Public Class PipeAndLogTests
    <Fact>
    Public Sub PipeSendReceiveGetsTheServersAnswerAndRefusesASecondJobInFlight()
        ' The GUID in "N" form (32 hex digits, no hyphens) gives each run its own pipe name, so a
        ' pipe left over from another run is not reached.
        Dim Name = "ies" & Guid.NewGuid().ToString("N")
        Dim Server As New IesPipeServer(Name)
        AddHandler Server.CmdReceived, Sub(Cmd)
                                           ' The server drops the client when this handler throws,
                                           ' and the second half of the test relies on that.
                                           If Cmd = "FAIL" Then Throw New Exception("handler failed")
                                           Server.SendAnswer("ANS " & Cmd)
                                       End Sub
        ' The server creates its pipe on its own task, so the first tries may find none.
        Dim Connect = Function() As IesPipeClient
                          ' The When filter swallows only the failures of tries 1 to 9. A failure
                          ' on the tenth try escapes, so the test fails with the real connection
                          ' error.
                          For Try1 = 1 To 10
                              Try
                                  Return New IesPipeClient(Name)
                              Catch ex As Exception When Try1 < 10
                              End Try
                          Next
                          Return Nothing
                      End Function
        Dim Client = Connect()
        Dim Done As IesComJob = Nothing
        Client.SendReceive(New IesComJob With {.Cmd = "PING", .Status = eComJobStatus.SendCmd, .TimeOut = 3000, .CompletionCallback = Sub(Job) Done = Job})
        ' The PING job is still in flight, so this call must throw at once. This job needs no
        ' callback because it is rejected before use.
        Assert.Throws(Of InvalidOperationException)(Sub() Client.SendReceive(New IesComJob With {.Cmd = "PONG"}))
        ' Jobs are handed back through messages on this thread, so the wait must pump messages,
        ' not just sleep.
        Rig.PumpUntil(Function() Done IsNot Nothing)
        Assert.Equal("", Done.ErrStr)
        Assert.Equal("ANS PING", Done.Answer)
        ' A handler that throws drops the client: its job without a timeout fails as disconnected,
        ' and the server listens again for the next client.
        Done = Nothing
        Client.SendReceive(New IesComJob With {.Cmd = "FAIL", .Status = eComJobStatus.SendCmd, .TimeOut = 0, .CompletionCallback = Sub(Job) Done = Job})
        Rig.PumpUntil(Function() Done IsNot Nothing)
        Assert.StartsWith("DISC", Done.ErrStr)
        Client.Dispose()
        ' Connect's retries also cover the time the server needs to listen again after dropping
        ' the old client.
        Client = Connect()
        Done = Nothing
        Client.SendReceive(New IesComJob With {.Cmd = "PING", .Status = eComJobStatus.SendCmd, .TimeOut = 3000, .CompletionCallback = Sub(Job) Done = Job})
        Rig.PumpUntil(Function() Done IsNot Nothing)
        Assert.Equal("ANS PING", Done.Answer)
        Server.Dispose()
        Client.Dispose()
    End Sub

    <Fact>
    Public Sub CleanUpDeletesTheOldLogAndKeepsTodays()
        Dim Dir = Rig.TempDir()
        Dim OldLog = Path.Combine(Dir, "app_2020-01-02.log")
        ' Both files are written now, so only the date in the name can tell them apart. It keeps
        ' today's file inside the 7-day window and puts the 2020 file far outside it.
        Dim TodaysLog = Path.Combine(Dir, "app_" & Now.ToString("yyyy-MM-dd") & ".log")
        File.WriteAllText(OldLog, "")
        File.WriteAllText(TodaysLog, "")
        Dim NumFilesKilled As Integer = 0
        ' The number of deleted files comes back through the last argument.
        IesLogService.CleanUpOldFiles(Dir, "*.log", 7, NumFilesKilled)
        Assert.Equal(1, NumFilesKilled)
        Assert.False(File.Exists(OldLog))
        Assert.True(File.Exists(TodaysLog))
    End Sub
End Class
