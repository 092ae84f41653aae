''' <summary>
''' The activity monitor's log texts.
''' </summary>
Friend NotInheritable Class Strings
    Friend Const CM_Log_Activity_Start As String = "Activity monitoring started."
    Friend Const CM_Err_Activity_GetStation_Fail As String = "The tag activity of a station could not be read."
    ''' <summary>
    ''' {0} is a String.Format placeholder, so callers must pass one argument, such as the exception
    ''' text.
    ''' </summary>
    Friend Const CM_Log_Activity_Exception As String = "Activity check failed: {0}"
End Class
