Imports System.IO
Imports System.Reflection
Imports Xunit

' The tests share the log file and the servers, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the srvFTPSend service object as its host does (OnStart, then its timers' handlers) on a
''' configuration folder of its own, against the loopback servers of tests/servers/40-ftp.sh and
''' 50-sshd.sh. Each service gets a remote folder of its own: Remota on the FTP servers, RemotaSftp
''' on sshd.
''' </summary>
Public Class Servico
    Implements IDisposable

    Public ReadOnly Objeto As New FTP_Send.srvFTPSend
    Public ReadOnly Id As String = Guid.NewGuid().ToString("N")
    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "ftpsend-" & Id)
    Public ReadOnly Destino As String = Path.Combine(Pasta, "destino")
    Public ReadOnly Remota As String = Path.Combine(Env("FTP_DIR"), Id)
    Public ReadOnly RemotaSftp As String = Path.Combine(Env("SSHD_DIR"), Id)

    ''' <summary>
    ''' Every column the service reads gets a value; each row overrides some, as "Nome=Valor".
    ''' sFTP rows default to the sshd server, its user and host key.
    ''' </summary>
    Public Sub New(ParamArray Linhas()() As String)
        For Each d In {Destino, Remota, RemotaSftp}
            Directory.CreateDirectory(d)
        Next
        Process.Start("chmod", "777 " & RemotaSftp).WaitForExit()
        Dim Padrao As String() = {"ID=1", "DescricaoColeta=Teste", "TipoColeta=TCP/IP", "Intervalo=1 Minuto", "UltimaExecucao=2000-01-01 00:00:00",
            "Destino=" & Destino, "FTPServer=127.0.0.1:" & Env("FTP_PORT"), "Usuario=lansara", "Senha=lansara", "PastaRemota=/" & Id,
            "Bandwidth=0", "DeOntem=False", "IgnorarArquivos=Não Ignorar", "Recursivo=False", "CopiarEstrutura=False", "FiltroDeTipos=*.txt",
            "IdentificacaoDeArquivo=T", "FingerPrint=", "UtilizaTLS=False", "FTPPassivo=True", "FTPBinario=True"}
        Dim Sftp As String() = {"FTPServer=127.0.0.1:" & Env("SSHD_PORT"), "Usuario=" & Env("SSHD_USER"), "Senha=" & Env("SSHD_PASSWORD"),
            "PastaRemota=" & RemotaSftp, "FingerPrint=" & Env("SSHD_FINGERPRINT")}
        Dim Ds As New DataSet
        Dim Conf As DataTable = Ds.Tables.Add("Conf")
        For Each Linha In Linhas
            Dim Row As DataRow = Conf.NewRow
            For Each Par In Padrao.Concat(If(Linha.Any(Function(p) p.StartsWith("TipoColeta=sFTP")), Sftp, {})).Concat(Linha)
                Dim Nome As String = Par.Split("="c)(0)
                If Not Conf.Columns.Contains(Nome) Then Conf.Columns.Add(Nome)
                Row(Nome) = Par.Substring(Par.IndexOf("="c) + 1)
            Next
            Conf.Rows.Add(Row)
        Next
        Ds.WriteXml(Arquivo("TCPinConf.xml"))
        Campo("PastaDeArquivosDeConfiguracao") = Pasta
    End Sub

    Public Shared Function Env(ByVal Nome As String) As String
        Return Environment.GetEnvironmentVariable(Nome)
    End Function

    Public Function Arquivo(ByVal Nome As String) As String
        Return Path.Combine(Pasta, Nome)
    End Function

    ''' <summary>Writes a file (folders made as needed), dated Idade ago.</summary>
    Public Shared Sub Criar(ByVal Caminho As String, Optional ByVal Idade As TimeSpan = Nothing)
        Directory.CreateDirectory(Path.GetDirectoryName(Caminho))
        File.WriteAllText(Caminho, Path.GetFileName(Caminho))
        File.SetLastWriteTime(Caminho, Date.Now - Idade)
    End Sub

    ''' <summary>Names of the files under a folder, relative to it, sorted.</summary>
    Public Shared Function Arquivos(ByVal Pasta As String) As String()
        Return Directory.GetFiles(Pasta, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(Pasta.Length + 1)).OrderBy(Function(f) f).ToArray()
    End Function

    Public Property Campo(ByVal Nome As String) As Object
        Get
            Return Membro(Nome).GetValue(Objeto)
        End Get
        Set(ByVal value As Object)
            Membro(Nome).SetValue(Objeto, value)
        End Set
    End Property

    Public ReadOnly Property Conf As DataTable
        Get
            Return CType(Campo("dsFTP"), DataSet).Tables("Conf")
        End Get
    End Property

    Private Shared Function Membro(ByVal Nome As String) As FieldInfo
        Return GetType(FTP_Send.srvFTPSend).GetField(Nome, BindingFlags.Instance Or BindingFlags.NonPublic)
    End Function

    Public Function Chamar(ByVal Nome As String, ParamArray Argumentos() As Object) As Object
        Try
            Return GetType(FTP_Send.srvFTPSend).GetMethod(Nome, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Objeto, Argumentos)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>OnStart; its timers are then stopped, the tests fire their handlers themselves.</summary>
    Public Sub Iniciar()
        Chamar("OnStart", New Object() {New String() {}})
        PararTimers()
    End Sub

    ''' <summary>One run of TmrEnvio, as the timer would: every due row, then the next run is set.</summary>
    Public Sub Rodar()
        Chamar("TmrEnvio_Elapsed", Nothing, Nothing)
        PararTimers()
    End Sub

    Private Sub PararTimers()
        For Each Nome In {"TmrEnvio", "TmrSleepStop"}
            If Campo(Nome) IsNot Nothing Then CType(Campo(Nome), Timers.Timer).Enabled = False
        Next
    End Sub

    ''' <summary>Starts the built service under mono-service on this folder, as its users do.</summary>
    Public Function Hospedar() As Process
        Dim Bin As String = Arquivo("bin")
        Directory.CreateDirectory(Bin)
        For Each Dll In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FTPSend.exe")})
            File.Copy(Dll, Path.Combine(Bin, Path.GetFileName(Dll)))
        Next
        File.WriteAllText(Path.Combine(Bin, "FTPSend.exe.config"), "<configuration><appSettings><add key=""PastaDeArquivosDeConfiguracao"" value=""" & Pasta & """ /></appSettings></configuration>")
        Return Process.Start(New ProcessStartInfo("mono-service", "--no-daemon -l:" & Arquivo("lock") & " -d:" & Pasta & " " & Path.Combine(Bin, "FTPSend.exe")) With {.UseShellExecute = False})
    End Function

    ''' <summary>Sends SIGTERM, as `kill` does, once mono-service has started the service.</summary>
    Public Sub Terminar(ByVal Host As Process)
        Threading.SpinWait.SpinUntil(Function() File.Exists(Arquivo("lock")), 30000)
        Threading.Thread.Sleep(3000)
        Process.Start("kill", Host.Id.ToString()).WaitForExit()
    End Sub

    Public Shared ReadOnly ArquivoDeLog As String = "/LANSARA_FTPSend_Log.txt"

    Public Shared Function TamanhoDoLog() As Long
        Return If(File.Exists(ArquivoDeLog), New FileInfo(ArquivoDeLog).Length, 0)
    End Function

    ''' <summary>The lines the service has logged since this point.</summary>
    Public Shared Function LogDesde(ByVal Posicao As Long) As String
        If Not File.Exists(ArquivoDeLog) Then Return ""
        Using Leitor As New FileStream(ArquivoDeLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Leitor.Position = Math.Min(Posicao, Leitor.Length)
            Return New StreamReader(Leitor).ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        PararTimers()
        For Each d In {Pasta, Remota, RemotaSftp}
            Try
                Directory.Delete(d, True)
            Catch
            End Try
        Next
    End Sub
End Class
