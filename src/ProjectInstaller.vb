Imports System.Configuration.Install

Public Class ProjectInstaller

    ''' <summary>
    ''' Installs the service to run as LocalSystem and start automatically.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

End Class
