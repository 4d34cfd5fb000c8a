Imports System.IO
Imports System.Reflection

' The tests share the log file, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the TCPin service object as its host does (OnStart, then the timers' handlers), on a
''' configuration folder of its own made from the Conf rows given.
''' </summary>
Public Class Servico
    Implements IDisposable

    Public ReadOnly Objeto As New TCPin_Listen.TCPin
    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "tcpin-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Every column the service reads gets a value; each row overrides some, as "Nome=Valor".
    ''' Destino defaults to the folder's "saida" subfolder.
    ''' </summary>
    Public Sub New(ParamArray Linhas()() As String)
        Directory.CreateDirectory(Path.Combine(Pasta, "saida"))
        Dim Ds As New DataSet
        Dim Conf As DataTable = Ds.Tables.Add("Conf")
        Dim Padrao As String() = {"ID=0", "TipoColeta=TCP/IP", "DescricaoColeta=Teste", "Porta=0", "PortaSerial=", "BaudRate=9600", "BitsDeDados=8",
            "BitsDeParada=1", "Paridade=Nenhum", "Destino=" & Path.Combine(Pasta, "saida"), "IdentificacaoDeArquivo=T", "MySqlIP=127.0.0.1",
            "MySqlPorta=3306", "MySqlUsuario=tcpin", "MySqlSenha=tcpin", "MySqlBanco=tcpin", "MySqlTabela=", "MySqlCampos=", "MySqlChave=",
            "MySqlChaveUV=0", "UltimaExecucao=2000-01-01 00:00:00", "Intervalo=1 Minuto", "Horario=00:00", "FiltrarArquivos=False",
            "FiltrarArquivosColuna=", "FiltrarArquivosValores=", "LinhasPorArquivo=50", "Encoding=Default", "GET-HTTP=", "SET-HTTP=", "Token="}
        For Each Par In Padrao
            Conf.Columns.Add(Par.Split("="c)(0))
        Next
        For Each Linha In Linhas
            Dim Row As DataRow = Conf.NewRow
            For Each Par In Padrao.Concat(Linha)
                Row(Par.Split("="c)(0)) = Par.Substring(Par.IndexOf("="c) + 1)
            Next
            Conf.Rows.Add(Row)
        Next
        Ds.WriteXml(Arquivo("TCPinConf.xml"))
        Campo("PastaDeArquivosDeConfiguracao") = Pasta
    End Sub

    Public Function Arquivo(ByVal Nome As String) As String
        Return Path.Combine(Pasta, Nome)
    End Function

    ''' <summary>Finished files written into Destino so far.</summary>
    Public Function Saidas() As String()
        Return Directory.GetFiles(Path.Combine(Pasta, "saida"), "*.txt")
    End Function

    Public Property Campo(ByVal Nome As String) As Object
        Get
            Return Membro(Nome).GetValue(Objeto)
        End Get
        Set(ByVal value As Object)
            Membro(Nome).SetValue(Objeto, value)
        End Set
    End Property

    ''' <summary>A field; a WithEvents field is stored as "_" + its name.</summary>
    Private Shared Function Membro(ByVal Nome As String) As FieldInfo
        Return If(GetType(TCPin_Listen.TCPin).GetField(Nome, BindingFlags.Instance Or BindingFlags.NonPublic), GetType(TCPin_Listen.TCPin).GetField("_" & Nome, BindingFlags.Instance Or BindingFlags.NonPublic))
    End Function

    Public Function Chamar(ByVal Nome As String, ParamArray Argumentos() As Object) As Object
        Try
            Return GetType(TCPin_Listen.TCPin).GetMethod(Nome, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Objeto, Argumentos)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Starts the built service under mono-service on this folder, as its users do.
    ''' </summary>
    Public Function Hospedar() As Process
        Dim Bin As String = Arquivo("bin")
        Directory.CreateDirectory(Bin)
        For Each Dll In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat({GetType(TCPin_Listen.TCPin).Assembly.Location})
            File.Copy(Dll, Path.Combine(Bin, Path.GetFileName(Dll)))
        Next
        File.WriteAllText(Path.Combine(Bin, "TCPinListen.exe.config"), "<configuration><appSettings><add key=""PastaDeArquivosDeConfiguracao"" value=""."" /></appSettings></configuration>")
        Return Process.Start(New ProcessStartInfo("mono-service", "--no-daemon -l:" & Arquivo("lock") & " -d:" & Pasta & " " & Path.Combine(Bin, "TCPinListen.exe")) With {.UseShellExecute = False})
    End Function

    ''' <summary>Sends SIGTERM, as `kill` does, once mono-service has started the service.</summary>
    Public Sub Terminar(ByVal Host As Process)
        Threading.SpinWait.SpinUntil(Function() File.Exists(Arquivo("lock")), 30000)
        Threading.Thread.Sleep(3000)
        Process.Start("kill", Host.Id.ToString()).WaitForExit()
    End Sub

    Public Sub Iniciar()
        Chamar("OnStart", New Object() {New String() {}})
    End Sub

    ''' <summary>Runs a timer's Elapsed handler now, as the timer would.</summary>
    Public Sub Disparar(ByVal Handler As String)
        Chamar(Handler, Nothing, Nothing)
    End Sub

    ''' <summary>The lines the service has logged since this point.</summary>
    Public Shared Function LogDesde(ByVal Posicao As Long) As String
        If Not File.Exists(ArquivoDeLog) Then Return ""
        Using Leitor As New FileStream(ArquivoDeLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Leitor.Position = Math.Min(Posicao, Leitor.Length)
            Return New StreamReader(Leitor).ReadToEnd()
        End Using
    End Function

    Public Shared Function TamanhoDoLog() As Long
        Return If(File.Exists(ArquivoDeLog), New FileInfo(ArquivoDeLog).Length, 0)
    End Function

    Public Shared ReadOnly ArquivoDeLog As String = "/LANSARA_TCPin_Log.txt"

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Info In GetType(TCPin_Listen.TCPin).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim Valor = Info.GetValue(Objeto)
            If TypeOf Valor Is Timers.Timer Then CType(Valor, Timers.Timer).Dispose()
            If TypeOf Valor Is IO.Ports.SerialPort Then CType(Valor, IO.Ports.SerialPort).Dispose()
        Next
        Try
            Directory.Delete(Pasta, True)
        Catch
        End Try
    End Sub
End Class
