Imports System.IO.Ports
Imports System.Threading
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Management

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TCPin
    Inherits System.ServiceProcess.ServiceBase

#Region " Windows Service Designer code "

    'Nesta cláusula são feitos todos os declaramentos para que o serviço funcione,
    'é criado as instancias dos sockets e tambem dos timers

    Private WithEvents srlPort As System.IO.Ports.SerialPort
    Private WithEvents srlPort2 As System.IO.Ports.SerialPort
    Private WithEvents srlPort3 As System.IO.Ports.SerialPort
    Private WithEvents srlPort4 As System.IO.Ports.SerialPort
    Private WithEvents srlPort5 As System.IO.Ports.SerialPort
    Private WithEvents mSqlConn As MySql.Data.MySqlClient.MySqlConnection
    Private WithEvents mSqlConn2 As MySql.Data.MySqlClient.MySqlConnection
    Private WithEvents SqlConn As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Fields declared with New are built when the service object is constructed, before the
    ''' service is started.
    ''' </summary>
    Dim WithEvents CS1 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS2 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS3 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS4 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS5 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS6 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS7 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS8 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS9 As New TCPin_Listen.SocketServer.SocketServer
    Dim WithEvents CS10 As New TCPin_Listen.SocketServer.SocketServer
    ''' <summary>
    ''' In VB.NET one As clause types every name in the list, so all ten buffers are String and
    ''' start as Nothing.
    ''' </summary>
    Dim strBuffer1, strBuffer2, strBuffer3, strBuffer4, strBuffer5, strBuffer6, strBuffer7, strBuffer8, strBuffer9, strBuffer10 As String
    ''' <summary>
    ''' Short holds at most 32767. With VB's default overflow checking, going past that throws
    ''' OverflowException instead of wrapping.
    ''' </summary>
    Dim intRows1, intRows2, intRows3, intRows4, intRows5, intRows6, intRows7, intRows8, intRows9, intRows10 As Short
    Dim intCount1, intCount2, intCount3, intCount4, intCount5, intCount6, intCount7, intCount8, intCount9, intCount10 As Short
    Dim intInstanciaMSSql, intInstanciaMySql, intInstanciaMySql2 As Short
    Dim DsTCPIn As New DataSet
    Dim DsChaveUV As New DataSet
    Private WithEvents tmrTCP As New System.Timers.Timer
    Private WithEvents tmrSerial As New System.Timers.Timer
    ''' <summary>
    ''' These timers and tmrWSDL are declared without New, so they stay Nothing until assigned. Any
    ''' Handles clauses on them attach only once a timer is assigned.
    ''' </summary>
    Private WithEvents tmrMySql, tmrMsSql As System.Timers.Timer
    Private WithEvents tmrMySql2 As New System.Timers.Timer
    Private WithEvents tmrHTTP As New System.Timers.Timer
    Private WithEvents tmrWSDL As System.Timers.Timer
    Dim Finalizar As Boolean = False
    Dim intSQLCmdTimeout As Integer
    Dim blnFullLog As Boolean = False
    ''' <summary>
    ''' Starts as the Windows system directory.
    ''' </summary>
    Dim PastaDeArquivosDeConfiguracao As String = System.Environment.SystemDirectory
    Dim intQtdeRegistrosPorVez As Integer = 100000
    'Essas variaveis vão ser usadas nas conexões com  banco MySql,SqlServer e Serial.
    'Além disso existem os timers webservices,TCP e um timer que vai fazer menção no banco para que ele nao desconecte

    'O Dataset é um repositório em memória que contem vários objetos Datatable, a estrutura de uma tabela é a definição dos nomes de cada 
    'coluna e seus tipos de dados, um dataset com todos Datatables é equivalente à estrutura do banco de dados.
    ' Nele os dados são quardados fisicamente de forma relacional, isto é em linhas e colunas.
    'Usamos o Dataset pois ele ja é um repositorio em memoria que nos facilita em manuseio de objetos com tabelas e colunas.

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "LANSARA TCPin"
    End Sub
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is False when called from a finalizer, and other managed objects must not be
        ' touched then.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private components As System.ComponentModel.IContainer
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' Run blocks until the service stops, so Main does not return while the service is
        ' running.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TCPin}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub
#End Region
End Class
