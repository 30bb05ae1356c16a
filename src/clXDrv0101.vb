''' <summary>
''' Drive that only stores the last tDriveRequest it receives; InitDrive and the parameterless
''' Update do nothing.
''' </summary>
Public Class clXDrv0101
    Inherits clIesDrive

    Private mDriveRequest As tDriveRequest
    Public Overrides Sub InitDrive()
    End Sub

    Public Overrides Sub Update()
    End Sub

    Public Overrides Sub Update(DriveRequest As tDriveRequest)
        mDriveRequest = DriveRequest
    End Sub

End Class
