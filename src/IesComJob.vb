' Describes one command exchange for IesPipeClient. The caller fills Cmd, TimeOut in milliseconds
' and CompletionCallback. The client moves Status along, fills Answer or ErrStr, and calls the
' callback once the job reaches Finished.
Imports System.IO.Ports
Imports System.Threading

Public Class IesComJob
    Public Cmd As String
    Public Answer As String
    Public ErrStr As String
    Public TimeOut As Integer
    Public TimeNeeded As Integer
    Public TimeStamp As Date
    Public UdpRetries As Integer

    Public Status As eComJobStatus = eComJobStatus.Idle
    Public ProcessTag As Integer ' unique number to associate objects across threads
    Public IsBroadcast As Boolean = False
    Public CompletionCallback As ComJobCallbackDelegate = Nothing

    Public Sub New()

    End Sub

End Class

Public Delegate Sub ComJobCallbackDelegate(ComJob As IesComJob)
Public Enum GlobalConst
    DefaultAnswerTimeout = 1000
    DefaultAnswerTimeoutUdp = 300
End Enum
