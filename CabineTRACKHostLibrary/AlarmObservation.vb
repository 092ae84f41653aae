''' <summary>
''' One alarm: what the monitors raise, the database stores and the WCF service hands to its clients.
''' </summary>
<DataContract>
Public Class AlarmObservation

    ''' <summary>
    ''' Each member's name appears verbatim in the e-mail subject and body, because String.Format
    ''' writes an enum value by its name; renaming a member changes those texts.
    ''' </summary>
    Public Enum ObservationType
        UnusualLowActivity
        UnusualHighActivity
        Alarm
        DuplicateTagAttempted
        ActivityOutOfRange
        Host
        Emergency
        Posting_ActivityTimeoutManual
    End Enum

    ''' <summary>
    ''' Stays -1 until something assigns an id. Neither constructor nor the factory sets it, so the
    ''' body text of such an alarm reads "Alarm -1".
    ''' </summary>
    <DataMember> Public Property UniqueId As Integer = -1
    <DataMember> Public Property AlarmTime As Date
    <DataMember> Public Property Station As String = ""
    <DataMember> Public Property AlarmType As ObservationType
    <DataMember> Public Property Level1Notified As Boolean
    <DataMember> Public Property Level2Notified As Boolean
    <DataMember> Public Property Cleared As Boolean
    ''' <summary>
    ''' Left at Date.MinValue until set. GetEmailBodyText prints it, together with ClearedBy, only
    ''' when Cleared is True.
    ''' </summary>
    <DataMember> Public Property TimeCleared As Date
    <DataMember> Public Property ClearedBy As String = ""
    <DataMember> Public Property Tag As String = ""

    Public Sub New()
    End Sub

    ''' <summary>An alarm raised now for a station, with the address and count that caused it.</summary>
    Public Sub New(Area As GroupArea, StationName As String, IPAddress As String, Type As ObservationType, Count As Integer)
        AlarmTime = Date.Now
        Station = StationName
        AlarmType = Type
        ' The area is written by its enum name, so an alarm for address A in area All with count 3
        ' gets the tag "A (All): 3".
        Tag = String.Format("{0} ({1}): {2}", IPAddress, Area, Count)
    End Sub

    Public Function Copy() As AlarmObservation
        ' A shallow copy. Every property is a value type or an immutable string, so changing the
        ' copy leaves the original as it was.
        Return DirectCast(MemberwiseClone(), AlarmObservation)
    End Function

    Public Function IsOlderThan(Minutes As Double) As Boolean
        ' The test is strictly greater, measured against local time: an alarm raised at 10:00 is
        ' not older than 30 minutes at exactly 10:30, but it is at 10:30:01. A future AlarmTime
        ' gives a negative age, so the result is False.
        Return Date.Now.Subtract(AlarmTime).TotalMinutes > Minutes
    End Function

    Public Shared Function GetEmailSubjectText(Alarm As AlarmObservation) As String
        Return String.Format("CabineTRACK alarm: {0} at station {1}", Alarm.AlarmType, Alarm.Station)
    End Function

    Public Shared Function GetEmailBodyText(Alarm As AlarmObservation) As String
        ' {4} is the line break and is used twice, so the body has three lines. The last line
        ' reads "Cleared: no", or else the clearing time followed by "by" and ClearedBy.
        Return String.Format("Alarm {0}: {1} at station {2}, raised {3:yyyy-MM-dd HH:mm:ss}.{4}Detail: {5}{4}Cleared: {6}",
                             Alarm.UniqueId, Alarm.AlarmType, Alarm.Station, Alarm.AlarmTime, vbCrLf, Alarm.Tag,
                             If(Alarm.Cleared, String.Format("{0:yyyy-MM-dd HH:mm:ss} by {1}", Alarm.TimeCleared, Alarm.ClearedBy), "no"))
    End Function

End Class

Public Enum GroupArea
    All
End Enum

Public Delegate Sub StationAlarmDelegate(Alarm As AlarmObservation)

Public NotInheritable Class AlarmEventFactory

    ''' <summary>An alarm of the given type for a station; the tag id, or else the device type, is its detail.</summary>
    Public Shared Function ActivityOutOfRangeAlarm(AlarmTime As Date, Station As String, DeviceType As String,
                                                   Type As AlarmObservation.ObservationType, Optional TagId As String = "") As AlarmObservation
        ' Only a null or empty TagId falls back to the device type; for example, TagId "" with
        ' device type "X" gives the tag "X". The alarm keeps UniqueId -1 and leaves the cleared
        ' fields at their defaults.
        Return New AlarmObservation With {.AlarmTime = AlarmTime, .Station = Station, .AlarmType = Type,
                                          .Tag = If(String.IsNullOrEmpty(TagId), DeviceType, TagId)}
    End Function

End Class
