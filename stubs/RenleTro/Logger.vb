' Replacement of the maker's framework (not the maker's code): the shared logger, writing to the event log.
Public NotInheritable Class Logger

    Public Enum LogLevel
        Trace = 0
        Debug = 1
        Info = 2
        GENERAL = 2
        Warning = 3
        ERR_WARN = 3
        [Error] = 4
        ERR_ERROR = 4
        Error_Err = 4
    End Enum

    Public Class LogInitInfo
        Public ReadOnly Level As LogLevel
        Public ReadOnly Source As String
        Public ReadOnly LogName As String

        Public Sub New(Level As LogLevel, Source As String, LogName As String)
            Me.Level = Level
            Me.Source = Source
            Me.LogName = LogName
        End Sub
    End Class

    Private Shared mInfo As LogInitInfo

    Public Shared Sub Reset()
        mInfo = Nothing
    End Sub

    Public Shared Sub Init(Info As LogInitInfo)
        mInfo = Info
        If Not EventLog.SourceExists(Info.Source) Then EventLog.CreateEventSource(Info.Source, Info.LogName)
    End Sub

    Public Shared Sub Log(Level As LogLevel, Format As String, ParamArray Args() As Object)
        Dim info = mInfo
        If info Is Nothing OrElse Level < info.Level Then Return
        Dim text As String = If(Args Is Nothing OrElse Args.Length = 0, Format, String.Format(Format, Args))
        Dim entryType As EventLogEntryType = If(Level >= LogLevel.Error, EventLogEntryType.Error,
                                                If(Level = LogLevel.Warning, EventLogEntryType.Warning, EventLogEntryType.Information))
        Try
            Using log As New EventLog(info.LogName, ".", info.Source)
                log.WriteEntry(text, entryType)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(text)
        End Try
    End Sub

    Public Shared Sub LogIt(Level As LogLevel, Format As String, ParamArray Args() As Object)
        Log(Level, Format, Args)
    End Sub

    Public Shared Sub LogTrace(Obj As Object)
        Log(LogLevel.Trace, "Enter {0}", Obj)
    End Sub

    Public Shared Sub LogTraceExit(Obj As Object)
        Log(LogLevel.Trace, "Exit {0}", Obj)
    End Sub

End Class
