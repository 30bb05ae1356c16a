''' <summary>
''' Abstract drive with a bus address, an error flag and a log; subclasses implement initialisation
''' and updates, optionally from a tDriveRequest.
''' </summary>
Public MustInherit Class clIesDrive
    Public Log As mLog
    Public BusAdr As String
    Public HasCommunicationError As Boolean
    Public MustOverride Sub InitDrive()
    Public MustOverride Sub Update()

    Public MustOverride Sub Update(DriveRequest As tDriveRequest)
    Public Delegate Sub mLog(Level As Integer, Message As String)
End Class
