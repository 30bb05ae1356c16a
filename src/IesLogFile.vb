' Appends level-tagged, time-stamped lines to one log file and mirrors each message to the debug
' output. Every Log call flushes both the writer and its file stream, so written lines reach the
' file even if Dispose is never called. After Dispose, Log reaches only the debug output.
Imports System.IO

Friend Class IesLogFile
    Private LogWriter As StreamWriter
    Private LogFileStream As FileStream

    Private mHasExisted As Boolean
    Public ReadOnly Property HasExisted As Boolean
        Get
            Return mHasExisted
        End Get
    End Property
    Public Sub New(ByVal LogFilePathName As String)
        If My.Computer.FileSystem.FileExists(LogFilePathName) Then
            LogWriter = New StreamWriter(LogFilePathName, append:=True)
            mHasExisted = True
        Else
            ' A new file is opened with FileShare.ReadWrite, so other programs can open it while
            ' this writer holds it.
            LogFileStream = New FileStream(LogFilePathName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            LogWriter = New StreamWriter(LogFileStream)
            mHasExisted = False
        End If
    End Sub

    Public Sub Log(ByVal Level As Integer, ByVal Message As String)
        Debug.WriteLine("Log: " & Message)
        If LogWriter IsNot Nothing Then
            ' Each line holds the local time as year-month-day hours:minutes:seconds, the level in
            ' square brackets, then the message.
            LogWriter.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss [") & Level.ToString & "] " & Message)
            LogWriter.Flush()
            LogWriter.BaseStream.Flush()
        End If
    End Sub

    Public Sub Dispose()
        If LogWriter IsNot Nothing Then
            LogWriter.Flush()
            LogWriter.BaseStream.Flush()
            LogWriter.Close()
            LogWriter = Nothing
        End If
    End Sub
End Class
