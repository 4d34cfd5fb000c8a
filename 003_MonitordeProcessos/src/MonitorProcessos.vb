' Runs as a Windows service that keeps a list of services running, starting any it finds stopped;
' the list lives in an XML file beside the executable. OnStart loads the list, or builds it from
' matching local services and saves it when the file is missing, then arms a one-shot timer. Each
' timer pass rereads the file, so edits apply without a restart, checks every row through one
' shared ServiceController and rearms the timer in its Finally block. Errors during loading,
' listing and checking go to the event log instead of being thrown.
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class MonitorProcessos
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Holds table Processos with columns Computador, Nome and NomeServico; each timer pass
    ''' rebuilds it from the file.
    ''' </summary>
    Private DsProcessos As DataSet
    ''' <summary>
    ''' Reused for every row: its MachineName and ServiceName are reassigned before each status
    ''' query.
    ''' </summary>
    Private Controller As New System.ServiceProcess.ServiceController()
    Private strErro As String
    Private ArquivoDeConfiguracao As String
#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally lets the base class dispose even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MonitorProcessos}

        ' Blocks while the service control manager calls OnStart and OnStop on this instance.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

#End Region
    ''' <summary>
    ''' One-shot timer whose Elapsed handler restarts it, so passes never overlap and each begins 3
    ''' seconds after the previous one ends.
    ''' </summary>
    Dim WithEvents tmrTick As New System.Timers.Timer

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' The load runs only on the first start of this instance; a later start keeps the path
            ' and data already loaded.
            If DsProcessos Is Nothing Then
                DsProcessos = New DataSet("Processos")

                If Configuration.ConfigurationManager.AppSettings("ArquivoDeConfiguracao") IsNot Nothing Then
                    ArquivoDeConfiguracao = Configuration.ConfigurationManager.AppSettings("ArquivoDeConfiguracao")
                Else
                    ArquivoDeConfiguracao = "monitorprocessos.xml"
                End If
                ' A relative path resolves against the executable's folder, not the process's
                ' current directory (the system folder under the service manager).
                ArquivoDeConfiguracao = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ArquivoDeConfiguracao)

                ' A missing file is built from the local machine's services and saved, so later
                ' passes and manual edits work from that file.
                If System.IO.File.Exists(ArquivoDeConfiguracao) Then
                    DsProcessos.ReadXml(ArquivoDeConfiguracao)
                Else
                    DsProcessos.Tables.Add("Processos")
                    ' The lookup by "processos" finds the table added as "Processos" because the
                    ' DataSet falls back to a case-insensitive match when only one table fits.
                    DsProcessos.Tables("processos").Columns.Add("Computador")
                    DsProcessos.Tables("processos").Columns.Add("Nome")
                    DsProcessos.Tables("processos").Columns.Add("NomeServico")
                    ' "." names the local computer and is stored as each row's Computador, so the
                    ' seeded rows are checked locally.
                    ListarServicos(".")
                    DsProcessos.WriteXml(ArquivoDeConfiguracao)
                End If

            End If

            tmrTick.Enabled = True
            ' With AutoReset False, each Start raises Elapsed only once, after 3000 milliseconds.
            tmrTick.AutoReset = False
            tmrTick.Interval = 3000
            tmrTick.Start()

        Catch ex As Exception
            EventLog.WriteEntry("Monitor de Processos", ex.Message & " Stack: " & ex.StackTrace)
        End Try
    End Sub
    Private Sub ListarServicos(ByVal Servidor As String)
        Try
            Dim ListaServicos() As System.ServiceProcess.ServiceController
            ListaServicos = System.ServiceProcess.ServiceController.GetServices(Servidor)

            Dim sc As ServiceController


            Dim ContinuaValidacao As Boolean
            ' A row is added only when the internal service name contains one of the listed
            ' substrings.
            For Each sc In ListaServicos
                If sc.ServiceName.Contains("!LANSARA") Or sc.ServiceName.Contains("Reporting") Or sc.ServiceName.Contains("OpenVPN") Or sc.ServiceName.Contains("OpenVPN") Then
                    ContinuaValidacao = False
                    Dim dr As DataRow = DsProcessos.Tables("processos").NewRow
                    If Not ContinuaValidacao Then
                        dr.Item("Computador") = Servidor
                        dr.Item("Nome") = sc.DisplayName
                        dr.Item("NomeServico") = sc.ServiceName
                        DsProcessos.Tables("processos").Rows.Add(dr)
                    End If
                End If
            Next
        Catch ex As Exception
            EventLog.WriteEntry("Monitor de Processos", ex.Message & " Stack: " & ex.StackTrace)
        End Try
    End Sub
    Protected Overrides Sub OnStop()
        tmrTick.Stop()
    End Sub


    Private Sub tmrTick_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrTick.Elapsed
        Try

            tmrTick.Stop()
            ' Clearing before ReadXml keeps rows from being appended to the previous pass's copy,
            ' so each pass sees only what the file lists now.
            DsProcessos.Tables.Clear()
            DsProcessos.ReadXml(ArquivoDeConfiguracao)

            ' If the file has no Processos table, this pass has nothing to check.
            If DsProcessos.Tables("Processos") Is Nothing Then
            Else

                For Each dr As DataRow In DsProcessos.Tables("Processos").Rows
                    Try
                        Controller.MachineName = dr.Item("Computador")
                        Controller.ServiceName = dr.Item("NomeServico")

                        ' Only a Stopped service is started; paused or pending services are left
                        ' alone, and Start does not wait for Running.
                        If Controller.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            Controller.Start()
                        End If
                    Catch ex As Exception
                        ' Per-row catch: a bad row or unreachable computer is logged with its
                        ' computer name and the loop moves on to the next row.
                        EventLog.WriteEntry("Monitor de Processos", dr.Item("Computador").ToString & " - " & ex.Message & vbCrLf & ex.StackTrace)
                    End Try
                Next

            End If

        Catch ex As Exception
            EventLog.WriteEntry("Monitor de Processos", ex.Message & vbCrLf & ex.StackTrace)
        Finally
            ' Rearms the timer even after a failed read, so checking resumes 3 seconds later.
            tmrTick.Start()
        End Try
    End Sub

End Class
