' Replacement of the maker's framework (not the maker's code): small utilities.
Public NotInheritable Class Utils

    ''' <summary>The default for Nothing or DBNull, otherwise the value.</summary>
    Public Shared Function Nz(Value As Object, [Default] As Object) As Object
        If Value Is Nothing OrElse Value Is DBNull.Value Then Return [Default]
        Return Value
    End Function

    Public Shared Sub LogMessage(Level As Logger.LogLevel, Format As String, ParamArray Args() As Object)
        Logger.Log(Level, Format, Args)
    End Sub

End Class

Public Module Modules

    Public NotInheritable Class TimeGlobs

        Public Shared ReadOnly Property CDTNow As Date
            Get
                Return Date.Now
            End Get
        End Property

        ''' <summary>The date of DateValue at the time of day TimeOfDay.</summary>
        Public Shared Function MakeCurrentDateWithAnotherTime(DateValue As Date, TimeOfDay As TimeSpan) As Date
            Return DateValue.Date.Add(TimeOfDay)
        End Function

    End Class

End Module

Public NotInheritable Class NATServer

    ''' <summary>A pause after an error, so a failing loop does not spin.</summary>
    Public Shared Sub Nap()
        Thread.Sleep(1000)
    End Sub

End Class

Public NotInheritable Class AWC

    ''' <summary>Drops the core connection; the core control connects again.</summary>
    Public Shared Sub Reset()
        CabineTRACK.AWC.Comm.CoreUIControl.ResetAll()
    End Sub

End Class
