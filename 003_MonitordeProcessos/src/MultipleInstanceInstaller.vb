' Installer picked up by the installation tooling through RunInstaller(True); it registers the
' service to run as LocalSystem with automatic start. The service and display names come from the
' appSettings of the assembly's own .exe.config, read by GetConfigurationValue. Copies installed
' from separate folders with different config values therefore register as separate services.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)> Public Class MultipleInstanceInstaller
    Inherits Installer

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        ' ServiceProcessInstaller1
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        ' ServiceInstaller1
        Me.ServiceInstaller1.DisplayName = GetConfigurationValue("DisplayName")
        Me.ServiceInstaller1.ServiceName = GetConfigurationValue("ServiceName")
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        Me.ServiceInstaller1.Description = "Monitora e restarta processos interrompidos por quaisquer razão"
        ' MultipleInstanceInstaller
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserInstaller overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Function GetServiceInstaller() As ServiceInstaller
        Dim result As New ServiceInstaller
        result.ServiceName = GetConfigurationValue("ServiceName")
        result.DisplayName = GetConfigurationValue("DisplayName")
        Return result
    End Function

    Private Function GetServiceProcessInstaller() As ServiceProcessInstaller
        Dim result As New ServiceProcessInstaller
        result.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Return result
    End Function
    ''' <summary>
    ''' Opens the config tied to the assembly's own location rather than the installing process's. A
    ''' missing key throws, which fails the install instead of registering a service with an empty
    ''' name.
    ''' </summary>
    Private Function GetConfigurationValue(ByVal key As String) As String
        Dim config As Configuration.Configuration
        Dim assembly As Reflection.Assembly =
          Reflection.Assembly.GetAssembly(GetType(MultipleInstanceInstaller))
        config = Configuration.ConfigurationManager.OpenExeConfiguration(assembly.Location)
        If config.AppSettings.Settings(key) IsNot Nothing Then
            Return config.AppSettings.Settings(key).Value
        Else
            Throw New IndexOutOfRangeException("Settings collection does not " & _
              "contain the requested key:" & key)
        End If
    End Function
End Class
