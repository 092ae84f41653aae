Option Strict On
Option Explicit On
Imports System.ServiceModel
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SvcMain
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call.
        EventLog.Log = EVENTLOGGER_LOGNAME
        EventLog.Source = EVENTLOGGER_SOURCE

        If (Not System.Diagnostics.EventLog.SourceExists(EVENTLOGGER_SOURCE)) Then
            System.Diagnostics.EventLog.CreateEventSource(EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME)
        End If

        If (EventLog.MaximumKilobytes < 1024) Then EventLog.MaximumKilobytes = 1024

    End Sub

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If (components IsNot Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "CabineTRACKHostMonitor"
    End Sub

End Class
