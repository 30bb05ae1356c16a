''' <summary>
''' Drive command, axis and destination, bundled in tDriveRequest for clIesDrive.Update; LampObject
''' is typed only as Object.
''' </summary>
Public Enum eCmd
    Idle
    StopMove
    MovAbs
    MovRel
    CheckProgress
End Enum

Public Enum eDriveAxis

    X
    Elevation
    Azimuth

End Enum
Public Structure tDriveRequest
    Dim LampObject As Object
    Dim Cmd As eCmd
    Dim Axis As eDriveAxis
    Dim Destination As Integer
    Dim IsFastSpeed As Boolean
End Structure
