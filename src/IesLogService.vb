' Deletes files whose names carry a date older than a given number of days, looking only in the
' given folder and not its subfolders. The count of deleted files is added to the caller's
' counter, which is not reset first.
Imports System.IO

Public Class IesLogService


    Public Shared Sub CleanUpOldFiles(ByVal LogPath As String, ByVal FileMask As String,
                                      ByVal CleanupAge As Integer,
                                      ByRef NumFilesKilled As Integer)
        If CleanupAge < 1 Then CleanupAge = 1

        Dim FullFiles() As String =
            My.Computer.FileSystem.GetFiles(LogPath, FileIO.SearchOption.SearchTopLevelOnly, FileMask).ToArray()
        For Each TestFileName As String In FullFiles
            Dim FileName As String = IO.Path.GetFileName(TestFileName)
            ' Names must end in a yyyy-MM-dd date followed by four characters such as ".log". A
            ' shorter name or a non-numeric date part throws and stops the loop, and files already
            ' deleted stay deleted.
            Dim DateStr As String = FileName.Substring(FileName.Length - 14, 10)
            Dim FileDate As Date
            FileDate = New Date(Integer.Parse(DateStr.Substring(0, 4)),
                                Integer.Parse(DateStr.Substring(5, 2)),
                                Integer.Parse(DateStr.Substring(8, 2)))
            ' With CleanupAge 7, a file dated day D is deleted once midnight of day D plus 7 has
            ' passed.
            FileDate = FileDate.AddDays(CleanupAge)
            ' If file date plus cleanup age is older than now: kill/delete file
            If FileDate.CompareTo(Now) < 0 Then
                NumFilesKilled += 1
                My.Computer.FileSystem.DeleteFile(IO.Path.Combine(LogPath, FileName))
            End If
        Next
    End Sub

End Class
