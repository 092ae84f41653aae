Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=sqlhost.example\SQLEXPRESS;Initial Catalog=CabineTRACK;Integrated Securit"& _ 
            "y=True")>  _
        Public ReadOnly Property cndbCabineTRACK() As String
            Get
                Return CType(Me("cndbCabineTRACK"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=sqlhost.example\SQLEXPRESS;Initial Catalog=CabineTRACK_Simulator;Integrate"& _ 
            "d Security=True")>  _
        Public ReadOnly Property cndbCabineTRACKSimulator() As String
            Get
                Return CType(Me("cndbCabineTRACKSimulator"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("CabineTRACKDemo")>  _
        Public ReadOnly Property AWCIdBase() As String
            Get
                Return CType(Me("AWCIdBase"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("11011111")>  _
        Public ReadOnly Property PinGroupInUse() As String
            Get
                Return CType(Me("PinGroupInUse"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Net.Tcp://localhost:750/CabineTRACKHostMonitor")>  _
        Public ReadOnly Property CoreEndpointName() As String
            Get
                Return CType(Me("CoreEndpointName"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public ReadOnly Property ServiceUpdateRate() As Integer
            Get
                Return CType(Me("ServiceUpdateRate"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public ReadOnly Property AlarmsPugeDays() As Integer
            Get
                Return CType(Me("AlarmsPugeDays"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("250")>  _
        Public ReadOnly Property Level1AlarmTimeout() As Integer
            Get
                Return CType(Me("Level1AlarmTimeout"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("127")>  _
        Public ReadOnly Property Level1GroupPin() As Integer
            Get
                Return CType(Me("Level1GroupPin"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("128")>  _
        Public ReadOnly Property Level2GroupPin() As Integer
            Get
                Return CType(Me("Level2GroupPin"),Integer)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("mail.google.com")>  _
        Public ReadOnly Property SMTPHost() As String
            Get
                Return CType(Me("SMTPHost"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("CabineTRACK Monitor <monitor@mail.example>")>  _
        Public ReadOnly Property EmailFromAdrs() As String
            Get
                Return CType(Me("EmailFromAdrs"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("level1-alerts@mail.example")>  _
        Public ReadOnly Property EmailLevel1Addresses() As String
            Get
                Return CType(Me("EmailLevel1Addresses"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("level2-alerts@mail.example")>  _
        Public ReadOnly Property EmailLevel2Addresses() As String
            Get
                Return CType(Me("EmailLevel2Addresses"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=sqlhost.example\SQLEXPRESS;Initial Catalog=CabineTRACK;Integrated Securit"& _ 
            "y=True")>  _
        Public ReadOnly Property CabineTRACKSqlConnectionString() As String
            Get
                Return CType(Me("CabineTRACKSqlConnectionString"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=sqlhost.example\SQLEXPRESS;Initial Catalog=CabineTRACK_Simulator;Integrate"& _ 
            "d Security=True")>  _
        Public ReadOnly Property SnapshotSqlConnectionString() As String
            Get
                Return CType(Me("SnapshotSqlConnectionString"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=127.0.0.1,14330;Initial Catalog=CabineTRACK;User ID=monitor;Password=monitor;Enlist=False")>  _
        Public ReadOnly Property ProdConnectionString() As String
            Get
                Return CType(Me("ProdConnectionString"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=127.0.0.1,14330;Initial Catalog=CabineTRACK;User ID=monitor;Password=monitor;Enlist=False")>  _
        Public ReadOnly Property MonConnectionString() As String
            Get
                Return CType(Me("MonConnectionString"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=127.0.0.1,14330;Initial Catalog=Orion;User ID=monitor;Password=monitor;Enlist=False")>  _
        Public ReadOnly Property OrionConnectionString() As String
            Get
                Return CType(Me("OrionConnectionString"),String)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.CabineTRACK_Host_Monitor_Service.My.MySettings
            Get
                Return Global.CabineTRACK_Host_Monitor_Service.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
