''' <summary>
''' Plain data for stations: a station's settings, with a StationConfig created along with it so
''' StnConfig is not null unless it is replaced; the two kinds of station event; and a tag read at a
''' station with its time.
''' </summary>
Public Enum StationEventType
    AddedToConfiguration
    WentActive
End Enum

Public Class StationConfig
    Public AlarmNotificationsActive As Boolean
    Public GroupName As String = ""
    Public DoNotMonitorAfterHours As Boolean
End Class

''' <summary>A station as the core queue service configures it.</summary>
Public Class StationInfo
    Public Property StationName As String = ""
    Public Property IPAddress As String = ""
    Public Property DeviceType As String = ""
    Public Property Enabled As Boolean
    Public Property StnConfig As New StationConfig
End Class

Public Class TagObservation
    Public Property Timestamp As Date
    Public Property StationName As String = ""
    Public Property TagID As String = ""
End Class
