Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess
Imports Monitor_de_Processos
Imports Xunit

''' <summary>
''' Drives MonitorProcessos through its own OnStart and timer pass (by reflection) in a fresh
''' folder, and its installer. Here ServiceController throws NotImplementedException, which the
''' service logs through EventLog; MONO_EVENTLOG_TYPE=local:&lt;folder&gt; makes each entry a file.
''' One class, so the tests that change the current directory never run side by side.
''' </summary>
Public Class MonitorProcessosTests
    Implements IDisposable

    Private Const Lista As String = "<Processos>" &
        "<Processos><Computador>.</Computador><Nome>LANSARA TCPin</Nome><NomeServico>LANSARA TCPin</NomeServico></Processos>" &
        "<Processos><Computador>.</Computador><Nome>FTPSend</Nome><NomeServico>FTPSend</NomeServico></Processos></Processos>"
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "monitorprocessos-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly PastaOriginal As String = Environment.CurrentDirectory
    ' The list sits beside the assembly whatever the current directory is.
    Private Shared ReadOnly ArquivoLista As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "monitorprocessos.xml")
    Private Shared ReadOnly Tipo As Type = GetType(Monitor_de_Processos.MonitorProcessos)
    Private ReadOnly Servico As New Monitor_de_Processos.MonitorProcessos

    Public Sub New()
        Directory.CreateDirectory(Pasta)
        Environment.CurrentDirectory = Pasta
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Pasta, "log"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer.Stop()
        Environment.CurrentDirectory = PastaOriginal
        Directory.Delete(Pasta, True)
        File.Delete(ArquivoLista)
    End Sub

    Private ReadOnly Property Timer As Timers.Timer
        Get
            Return Tipo.GetField("_tmrTick", Flags).GetValue(Servico)
        End Get
    End Property

    ' OnStart, then the timer is held so that only the passes the test asks for run.
    Private Sub Iniciar()
        Tipo.GetMethod("OnStart", Flags).Invoke(Servico, New Object() {New String() {}})
        Timer.Stop()
    End Sub

    Private Sub Passo()
        Tipo.GetMethod("tmrTick_Elapsed", Flags).Invoke(Servico, New Object() {Nothing, Nothing})
        Assert.True(Timer.Enabled)
        Timer.Stop()
    End Sub

    Private Function Registros() As String()
        If Not Directory.Exists(Path.Combine(Pasta, "log")) Then Return New String() {}
        Return Directory.GetFiles(Path.Combine(Pasta, "log"), "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText).ToArray
    End Function

    Private Function Processos() As DataTable
        Return CType(Tipo.GetField("DsProcessos", Flags).GetValue(Servico), DataSet).Tables("Processos")
    End Function

    <Fact>
    Public Sub ListaAusente_GravadaComAsTresColunas_ServicosNaoListadosAqui()
        Iniciar()

        Assert.True(File.Exists(ArquivoLista))
        Assert.Equal({"Computador", "Nome", "NomeServico"}, Processos.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(0, Processos.Rows.Count)
        Assert.Contains("ServiceController.GetServices", Assert.Single(Registros()))
    End Sub

    <Fact>
    Public Sub ListaPresente_LidaEDeixadaComoEsta()
        File.WriteAllText(ArquivoLista, Lista)

        Iniciar()

        Assert.Equal(Lista, File.ReadAllText(ArquivoLista))
        Assert.Equal(2, Processos.Rows.Count)
        Assert.Empty(Registros())
    End Sub

    ' The list is read again on the pass, so rows added after the start are tried too.
    <Fact>
    Public Sub Passo_UmaTentativaRegistradaPorLinhaDaLista()
        Iniciar()
        File.WriteAllText(ArquivoLista, Lista)

        Passo()

        Dim tentativas = Registros().Where(Function(r) r.Contains("tmrTick_Elapsed")).ToArray
        Assert.Equal(2, tentativas.Length)
        Assert.All(tentativas, Sub(r) Assert.Contains(". - The method or operation is not implemented.", r))
    End Sub

    ' An empty list tries nothing; a list file gone is logged once and the timer still restarts.
    <Theory>
    <InlineData("<Processos />", 0)>
    <InlineData(Nothing, 1)>
    Public Sub Passo_ListaVaziaOuAusente(ByVal conteudo As String, ByVal registrosEsperados As Integer)
        File.WriteAllText(ArquivoLista, Lista)
        Iniciar()
        If conteudo Is Nothing Then File.Delete(ArquivoLista) Else File.WriteAllText(ArquivoLista, conteudo)

        Passo()

        Assert.Equal(registrosEsperados, Registros().Length)
    End Sub

    <Fact>
    Public Sub Instalador_NomesDoConfigAoLadoDoAssembly()
        Dim instalador = Assert.Single(New MultipleInstanceInstaller().Installers.OfType(Of ServiceInstaller))

        Assert.Equal("MonitorProcessos", instalador.ServiceName)
        Assert.Equal("Monitor de Processos", instalador.DisplayName)
    End Sub

    ' A copy of the assembly, in its own AppDomain, beside a .config without ServiceName.
    <Fact>
    Public Sub Instalador_ChaveAusente_FalhaComAMensagemDoCodigo()
        Dim exe = Path.Combine(Pasta, "MonitordeProcessos.exe")
        File.Copy(GetType(MultipleInstanceInstaller).Assembly.Location, exe)
        File.WriteAllText(exe & ".config", "<configuration><appSettings><add key=""DisplayName"" value=""Monitor de Processos"" /></appSettings></configuration>")
        Dim dominio = AppDomain.CreateDomain("instalador", Nothing, New AppDomainSetup With {.ApplicationBase = Pasta})
        Try
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() dominio.CreateInstanceFromAndUnwrap(exe, GetType(MultipleInstanceInstaller).FullName))
            Dim causa = If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex)

            Assert.IsType(Of IndexOutOfRangeException)(causa)
            Assert.Equal("Settings collection does not contain the requested key:ServiceName", causa.Message)
        Finally
            AppDomain.Unload(dominio)
        End Try
    End Sub

End Class
