' Runs the monitor as a Windows service. On start it resets the logger, copies the monitor
' configuration into App.Configuration once, opens a WCF host for CabineTRACKMonitorService, and
' then starts the shared SystemManager. On stop it stops the SystemManager before closing the
' host, the reverse of the start order. The two fields carry these objects from OnStart to OnStop.
Option Strict On
Option Explicit On
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports RenleTro.Logger
Imports RenleTro
Imports RenleTro.CabineTRACK
Imports RenleTro.SystemExtensions
Imports App.Holders


''' <summary>
''' Implements a Windows Service that presents a SystemManager class over WCF
''' </summary>
''' <remarks></remarks>
Partial Public Class SvcMain

    ''' <summary>
    ''' Event log source and log name that the logger is initialized with in OnStart.
    ''' </summary>
    Public Const EVENTLOGGER_SOURCE As String = "CabineTRACK Monitor"
    Public Const EVENTLOGGER_LOGNAME As String = "CabineTRACK"

    ''' <summary>
    ''' Called when this service is started
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args As String())

        EventLog.WriteEntry("Starting service.", EventLogEntryType.SuccessAudit)

        ' Reset comes before Init so the logger is set up from a cleared state, at Info level,
        ' with the source and log named above.
        Logger.Reset()
        Logger.Init(New LogInitInfo(LogLevel.Info, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME))

        'ConfigureClass() sets EventLogPurgeDays
        ConfigureClass()

        ' The manager is fetched first but started only after the WCF host has opened.
        mSysMgr = SystemManager.GetInstance()
        ' The host is given no base addresses, so each endpoint must supply its own full address.
        mHost = New ServiceHost(GetType(CabineTRACKMonitorService), New Uri() {})
        mHost.Open()

        mSysMgr.Start()

    End Sub


    ''' <summary>
    ''' Copies loader settings into App.Configuration, splitting each SQL connection string into its
    ''' server, database, security mode and credentials, and then persists them with Write.
    ''' </summary>
    Private Sub ConfigureClass()

        ' The flag makes the load and copy run only while no earlier configuration has been
        ' recorded.
        If (Not App.Configuration.ConfigurationDone) Then
            MonitorConfigLoader.InitializeConfig()
            App.Configuration.ConfigurationDone = True

            App.Configuration.SMTPHost = MonitorConfigLoader.CurrentConfig.SMTPHost

            App.Configuration.EmailFromAdrs = MonitorConfigLoader.CurrentConfig.EmailFromAdrs
            App.Configuration.EmailLevel1Addresses = MonitorConfigLoader.CurrentConfig.EmailLevel1Addresses
            App.Configuration.EmailLevel2Addresses = MonitorConfigLoader.CurrentConfig.EmailLevel2Addresses

            Dim sqlConnBuild As SqlClient.SqlConnectionStringBuilder
            sqlConnBuild = New SqlClient.SqlConnectionStringBuilder(MonitorConfigLoader.CurrentConfig.CabineTRACKSqlConnectionString)

            App.Configuration.CabineTRACKDatabase = sqlConnBuild.InitialCatalog
            App.Configuration.CabineTRACKServer = sqlConnBuild.DataSource
            App.Configuration.CabineTRACKIntegratedSecurity = sqlConnBuild.IntegratedSecurity
            App.Configuration.CabineTRACKUserId = sqlConnBuild.UserID
            App.Configuration.CabineTRACKPassword = sqlConnBuild.Password

            ' The builder is emptied before it parses the snapshot connection string.
            sqlConnBuild.Clear()
            sqlConnBuild.ConnectionString = MonitorConfigLoader.CurrentConfig.SnapshotSqlConnectionString
            App.Configuration.SnapshotDatabase = sqlConnBuild.InitialCatalog
            App.Configuration.SnapshotServer = sqlConnBuild.DataSource
            App.Configuration.SnapshotIntegratedSecurity = sqlConnBuild.IntegratedSecurity
            App.Configuration.SnapshotUserId = sqlConnBuild.UserID
            App.Configuration.SnapshotPassword = sqlConnBuild.Password

            App.Configuration.EventLogPurgeDays = MonitorConfigLoader.CurrentConfig.EventLogPurgeDays
            App.Configuration.TagObservationLogPurgeDays = MonitorConfigLoader.CurrentConfig.TagObservationLogPurgeDays
            App.Configuration.AlarmsPugeDays = MonitorConfigLoader.CurrentConfig.AlarmsPugeDays

            App.Configuration.Level1AlarmTimeout = MonitorConfigLoader.CurrentConfig.Level1AlarmTimeout

            App.Configuration.Level1GroupPin = MonitorConfigLoader.CurrentConfig.Level1GroupPin
            App.Configuration.Level2GroupPin = MonitorConfigLoader.CurrentConfig.Level2GroupPin

            App.Configuration.CoreEndpointName = MonitorConfigLoader.CurrentConfig.CoreEndpointName
            App.Configuration.Write()
        End If

    End Sub

    Protected Overrides Sub OnStop()

        ' The manager is stopped before the host closes, so the manager stops while the host is
        ' still open.
        mSysMgr.Stop(5000)
        mHost.Close()

        EventLog.WriteEntry("Stopping service.", EventLogEntryType.SuccessAudit)

    End Sub

    ''' <summary>
    ''' Set in OnStart and used again in OnStop.
    ''' </summary>
    Protected mSysMgr As SystemManager
    Protected mHost As ServiceHost

    ''' <summary>
    ''' Set things in motion so your service can do its work.
    ''' </summary>
    ''' <remarks></remarks>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        ' The process runs a single service instance, SvcMain.
        Dim servicesToRun() As System.ServiceProcess.ServiceBase

        ' All services in this file are placed in the same process.
        servicesToRun = New System.ServiceProcess.ServiceBase() {New CabineTRACK_Host_Monitor_Service.SvcMain}
        ' Run blocks and hands control to the service control manager, which calls OnStart and
        ' OnStop.
        ServiceBase.Run(servicesToRun)

    End Sub

End Class
