' Holds one snapshot of a device's reported readings and status flags, and folds the flags into a
' warning check and an error check.
Imports System.Collections.Concurrent
Imports System.Net.NetworkInformation
Imports System.Net.Sockets




Public Structure tStatus
    Public Temperature As Integer
    Public Battery As Integer
    Public LightLevel As eLightLevel
    Public LightMode As eLightMode
    Public TimeStamp As DateTime
    ''' <summary>
    ''' Neither this flag nor IsNotParamed counts in IsAnyWarning or IsAnyError, so callers must
    ''' check them separately.
    ''' </summary>
    Public IsOutDated As Boolean   'TimeSpan from the last answer 
    Public IsNotParamed As Boolean
    Public IsTemperatureWarning As Boolean
    Public IsBatteryWarning As Boolean
    Public IsSyncWarning As Boolean
    Public IsAnswerCorrupted As Boolean
    Public IsOverTemperature As Boolean
    Public IsHardwareFail As Boolean
    Public IsConfigurationFailed As Boolean


    ''' <summary>
    ''' True when any of the three warning flags is set.
    ''' </summary>
    Public Function IsAnyWarning() As Boolean
        Return IsTemperatureWarning Or IsBatteryWarning Or IsSyncWarning
    End Function
    Public Function IsAnyError() As Boolean
        Return IsAnswerCorrupted Or IsOverTemperature Or _
            IsHardwareFail Or IsConfigurationFailed
    End Function

End Structure
