Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' GET-HTTP rows against the http.server of tests/servers/20-http.sh, WSDL rows against the
''' gardevo SOAP stand-in there, at $GARDEVO_URL.
''' </summary>
Public Class HttpWsdlTests
    ''' <summary>
    ''' Base URL of the test HTTP server, read once from HTTP_PORT when the class is first used;
    ''' Servir appends a file name to it, so it must end with "/".
    ''' </summary>
    Shared ReadOnly Http As String = "http://127.0.0.1:" & Environment.GetEnvironmentVariable("HTTP_PORT") & "/"

    ''' <summary>
    ''' The service's address is an application setting. Mono's settings provider reads it from the
    ''' entry assembly's .config, and the test domain has none, so the tests set it here.
    ''' </summary>
    Shared Sub Gardevo(ByVal Endereco As String)
        ' Default is a shared property, hence GetValue(Nothing), and the late-bound index writes
        ' the setting by name into that one shared instance. Every later read in this process sees
        ' the new address, so a test that changes it must put it back.
        GetType(TCPin_Listen.TCPin).Assembly.GetType("TCPin_Listen.My.MySettings").GetProperty("Default").GetValue(Nothing)("_Serviço_de_Coleta_gardevo_WSUSCALL") = Endereco
    End Sub

    ''' <summary>
    ''' Runs before the class is first used, so every test starts with the address from GARDEVO_URL.
    ''' </summary>
    Shared Sub New()
        Gardevo(Environment.GetEnvironmentVariable("GARDEVO_URL"))
    End Sub

    ''' <summary>Puts Conteudo in the served folder under a new name and gives its URL.</summary>
    Shared Function Servir(ByVal Conteudo As String) As String
        ' The "N" form of a GUID is 32 hex digits with no hyphens, so each body gets its own file
        ' and no test reads another's content.
        Dim Nome As String = Guid.NewGuid().ToString("N") & ".txt"
        ' HTTP_DIR must be the folder the HTTP server serves, or the returned URL finds nothing.
        File.WriteAllText(Path.Combine(Environment.GetEnvironmentVariable("HTTP_DIR"), Nome), Conteudo)
        Return Http & Nome
    End Function

    ''' <summary>A loopback port nothing listens on.</summary>
    Shared Function PortaLivre() As Integer
        ' Port 0 lets the system pick a free loopback port; once Stop frees it, a connect there is
        ' refused unless another process takes it first.
        Dim Livre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Livre.Start()
        ' Assigning to the function name sets the result and still lets Stop run afterwards.
        PortaLivre = CType(Livre.LocalEndpoint, Net.IPEndPoint).Port
        Livre.Stop()
    End Function

    Shared Function Tmp(ByVal S As Servico, ByVal Ident As String) As String
        ' The buffer a row with this IdentificacaoDeArquivo appends to in Destino, which Servico
        ' sets to Pasta/saida.
        Return Path.Combine(S.Pasta, "saida", Ident & ".tmp")
    End Function

    <Fact>
    Public Sub GetHttpRowsAppendTheirBodiesAndRequestSetHttp()
        ' A unique query string on the SET-HTTP URL, so the count in the shared HTTP log finds
        ' only this test's requests.
        Dim Marca As String = Guid.NewGuid().ToString("N")
        ' Only row 1 has SET-HTTP. Row 2 sets UTF8 so the ç survives the write.
        Using S As New Servico({"ID=1", "TipoColeta=GET-HTTP", "IdentificacaoDeArquivo=A", "GET-HTTP=" & Servir("a;1" & vbLf), "SET-HTTP=" & Servir("ok") & "?" & Marca},
                               {"ID=2", "TipoColeta=GET-HTTP", "IdentificacaoDeArquivo=B", "Encoding=UTF8", "GET-HTTP=" & Servir("bç;2" & vbLf)})
            S.Iniciar()
            ' Two ticks append each body twice. With the default LinhasPorArquivo of 50, a few
            ' bytes stay far under 50 x 1000, so both buffers remain .tmp.
            S.Disparar("tmrHTTP_Elapsed")
            S.Disparar("tmrHTTP_Elapsed")
            Assert.Equal("a;1" & vbLf & "a;1" & vbLf, File.ReadAllText(Tmp(S, "A")))
            Assert.Equal("bç;2" & vbLf & "bç;2" & vbLf, File.ReadAllText(Tmp(S, "B")))
            ' Splitting on the marker gives pieces; pieces minus one is the number of logged
            ' requests that carried it. Two means one SET-HTTP request per tick, from row 1.
            Assert.Equal(2, File.ReadAllText(Environment.GetEnvironmentVariable("HTTP_LOG")).Split({"?" & Marca & " "}, StringSplitOptions.None).Length - 1)
            Assert.Empty(S.Saidas())
        End Using
    End Sub

    <Fact>
    Public Sub NextTickComesAfterTheSmallestIntervalo()
        Using S As New Servico({"ID=1", "TipoColeta=GET-HTTP", "Intervalo=1 Minuto", "IdentificacaoDeArquivo=I", "GET-HTTP=" & Servir("")},
                               {"ID=2", "TipoColeta=GET-HTTP", "Intervalo=15 Minutos", "IdentificacaoDeArquivo=J", "GET-HTTP=" & Servir("")},
                               {"ID=3", "TipoColeta=GET-HTTP", "Intervalo=5 Minutos", "IdentificacaoDeArquivo=K", "GET-HTTP=" & Servir("")})
            S.Iniciar()
            S.Disparar("tmrHTTP_Elapsed")
            ' The intervals are 1, 15 and 5 minutes; the smallest, 1 minute, is 60000 ms.
            Assert.Equal(60000.0, CType(S.Campo("tmrHTTP"), Timers.Timer).Interval)
            Assert.True(CType(S.Campo("tmrHTTP"), Timers.Timer).Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Past LinhasPorArquivo x 1000 bytes the .tmp is handed on only after a body that ends a line;
    ''' an empty body then throws, and the Catch hands it on too.
    ''' ISO-8859-1 writes no byte order mark, so the sizes are the bodies'.
    ''' </summary>
    <Fact>
    Public Sub BufferPastLinhasPorArquivoIsHandedOnWhenTheBodyEndsALine()
        ' 599 bytes plus LF make 600 bytes. LinhasPorArquivo=1 puts the limit at 1000 bytes.
        Dim Linha As String = New String("x"c, 599) & vbLf
        Using S As New Servico({"ID=1", "TipoColeta=GET-HTTP", "LinhasPorArquivo=1", "Encoding=ISO-8859-1", "IdentificacaoDeArquivo=L", "GET-HTTP=" & Servir(Linha)},
                               {"ID=2", "TipoColeta=GET-HTTP", "LinhasPorArquivo=1", "Encoding=ISO-8859-1", "IdentificacaoDeArquivo=M", "GET-HTTP=" & Servir(New String("y"c, 600))},
                               {"ID=3", "TipoColeta=GET-HTTP", "LinhasPorArquivo=1", "Encoding=ISO-8859-1", "IdentificacaoDeArquivo=N", "GET-HTTP=" & Servir("")})
            ' N starts at 1001 bytes, already past 1000, and its empty body then throws.
            File.WriteAllText(Tmp(S, "N"), New String("z"c, 1001))
            S.Iniciar()
            S.Disparar("tmrHTTP_Elapsed")
            ' After one tick L holds 600 bytes, under the limit, so it is still a .tmp.
            Assert.Equal(600, New FileInfo(Tmp(S, "L")).Length)
            S.Disparar("tmrHTTP_Elapsed")
            Dim Saidas = S.Saidas()
            ' L went over the limit at 1200 bytes with a body ending in LF, and N was handed on by
            ' the Catch. M also reached 1200 bytes but its body has no line end, so it stays.
            Assert.Equal(2, Saidas.Length)
            ' The handed-on file is the 1200 bytes plus a CRLF.
            Assert.Equal(Linha & Linha & vbCrLf, File.ReadAllText(Assert.Single(Saidas, Function(F) Path.GetFileName(F).StartsWith("L"))))
            ' N's file holds only its 1001 pre-filled bytes, with no CRLF added.
            Assert.Equal(New String("z"c, 1001), File.ReadAllText(Assert.Single(Saidas, Function(F) Path.GetFileName(F).StartsWith("N"))))
            Assert.False(File.Exists(Tmp(S, "L")))
            Assert.Equal(1200, New FileInfo(Tmp(S, "M")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub UnreachableUrlIsLoggedItsBufferHandedOnAndTheNextRowRuns()
        Using S As New Servico({"ID=1", "TipoColeta=GET-HTTP", "IdentificacaoDeArquivo=U", "GET-HTTP=http://127.0.0.1:" & PortaLivre() & "/"},
                               {"ID=2", "TipoColeta=GET-HTTP", "IdentificacaoDeArquivo=V", "GET-HTTP=" & Servir("v" & vbLf)})
            ' Pre-filling U's buffer makes its hand-on after the failed request visible.
            File.WriteAllText(Tmp(S, "U"), "antes" & vbLf)
            S.Iniciar()
            ' Log position before the tick, so LogDesde returns only what this tick logged.
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Disparar("tmrHTTP_Elapsed")
            ' ConnectFailure is the WebExceptionStatus of a refused connection.
            Assert.Contains("ConnectFailure", Servico.LogDesde(Log))
            Assert.Equal("antes" & vbLf, File.ReadAllText(Assert.Single(S.Saidas())))
            ' Row V still ran in the same tick after U failed.
            Assert.Equal("v" & vbLf, File.ReadAllText(Tmp(S, "V")))
        End Using
    End Sub

    ''' <summary>Writes the stand-in's call records: calldate, origem, destino, duracao.</summary>
    Shared Sub Chamadas(ParamArray Registros()() As String)
        ' Each String() record fills the four {0}..{3} slots; the doubled braces are literal
        ' braces. Values are not escaped, so they must hold no quote or backslash.
        File.WriteAllText(Environment.GetEnvironmentVariable("GARDEVO_CDR"), "[" & String.Join(",", Registros.Select(Function(R) String.Format("{{""calldate"":""{0}"",""origem"":""{1}"",""destino"":""{2}"",""duracao"":""{3}""}}", R))) & "]", Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Dates become dd/MM/yyyy HH:mm:ss, those over ten years old only HH:mm:ss; values under 7
    ''' characters or that don't parse stay as they are. Encoding "Default" is ISO-8859-1.
    ''' </summary>
    <Fact>
    Public Sub WsdlWritesYesterdaysCallRecords()
        Dim Ontem As String = Date.Today.AddDays(-1).ToString("yyyy-MM-dd")
        ' The records from two days ago at 23:59:59 and from today at 00:00:00 surround yesterday
        ' and must be left out. duracao values from 1900 are over ten years old, so only their
        ' time is written.
        Chamadas({Date.Today.AddDays(-2).ToString("yyyy-MM-dd") & " 23:59:59", "1001", "11-3333-4444", "1900-01-01 00:01:00"},
                 {Ontem & " 00:00:00", "São Paulo", "11-3333-4444", "1900-01-01 00:02:05"},
                 {Ontem & " 23:59:59", "12:30", "2122223333", "1900-01-01 00:00:00"},
                 {Date.Today.ToString("yyyy-MM-dd") & " 00:00:00", "1001", "11-3333-4444", "1900-01-01 00:03:00"})
        Using S As New Servico({"ID=1", "TipoColeta=WSDL", "IdentificacaoDeArquivo=W", "Token=t"})
            S.Iniciar()
            S.Disparar("tmrWSDL_Elapsed")
            Dim Dia As String = Date.Today.AddDays(-1).ToString("dd/MM/yyyy")
            ' The header is the field names, each field followed by ";". "12:30" is under 7
            ' characters, and "São Paulo" and the phone numbers don't parse, so they are written
            ' as given.
            Assert.Equal({"calldate;origem;destino;duracao;", Dia & " 00:00:00;São Paulo;11-3333-4444;00:02:05;", Dia & " 23:59:59;12:30;2122223333;00:00:00;"},
                         File.ReadAllLines(Tmp(S, "W"), Encoding.GetEncoding(28591)))
            ' 86400000 ms is 24 hours, so the next WSDL tick is a day away.
            Assert.Equal(86400000.0, CType(S.Campo("tmrWSDL"), Timers.Timer).Interval)
            Assert.True(CType(S.Campo("tmrWSDL"), Timers.Timer).Enabled)
        End Using
    End Sub

    ''' <summary>No charset to read on this path: GetEncodingFrom gives the fallback.</summary>
    <Fact>
    Public Sub WsdlUnicodeRowIsWrittenInUtf16()
        Chamadas({Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & " 10:00:00", "São", "1", "2"})
        Using S As New Servico({"ID=1", "TipoColeta=WSDL", "IdentificacaoDeArquivo=X", "Encoding=Unicode"})
            S.Iniciar()
            S.Disparar("tmrWSDL_Elapsed")
            Dim Bytes As Byte() = File.ReadAllBytes(Tmp(S, "X"))
            ' FF FE is the UTF-16 little-endian byte order mark, which Encoding.Unicode writes.
            Assert.Equal(New Byte() {&HFF, &HFE}, Bytes.Take(2).ToArray())
            Assert.Contains(";São;1;2;", Encoding.Unicode.GetString(Bytes))
        End Using
    End Sub

    <Fact>
    Public Sub WsdlWithTheServiceStoppedIsLoggedWritesNothingAndGoesOn()
        ' A record exists, so a missing file can only come from the failed call.
        Chamadas({Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & " 10:00:00", "1", "2", "3"})
        Using S As New Servico({"ID=1", "TipoColeta=WSDL", "IdentificacaoDeArquivo=W"})
            S.Iniciar()
            Dim Log As Long = Servico.TamanhoDoLog()
            Try
                ' Points the service at a closed port; Finally restores the shared setting even if
                ' the tick throws.
                Gardevo("http://127.0.0.1:" & PortaLivre() & "/WSUSCALL")
                S.Disparar("tmrWSDL_Elapsed")
            Finally
                Gardevo(Environment.GetEnvironmentVariable("GARDEVO_URL"))
            End Try
            Assert.Contains("ConnectFailure", Servico.LogDesde(Log))
            Assert.False(File.Exists(Tmp(S, "W")))
            Assert.Empty(S.Saidas())
            ' The failure still leaves the timer running.
            Assert.True(CType(S.Campo("tmrWSDL"), Timers.Timer).Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AgentLogoutSendsItsOwnSoapAction()
        ' HttpListener prefixes must end with "/".
        Dim Endereco As String = "http://127.0.0.1:" & PortaLivre() & "/WSUSCALL/"
        Using Ouvinte As New Net.HttpListener
            Ouvinte.Prefixes.Add(Endereco)
            Ouvinte.Start()
            ' Started before the call, so the request is caught; Result then blocks until it
            ' arrives.
            Dim Pedido = Ouvinte.GetContextAsync()
            ' The proxy call blocks until it gets an answer, so it runs on another thread while
            ' this one answers. Call is needed to invoke a method on a New expression.
            Dim Chamada = Threading.Tasks.Task.Run(Sub() Call New TCPin_Listen.gardevo.WSUSCALL With {.Url = Endereco}.agentLogout("t", 7))
            Dim Contexto As Net.HttpListenerContext = Pedido.Result
            Dim Acao As String = Contexto.Request.Headers("SOAPAction")
            ' A 500 reply with no SOAP body makes the call fail at once. Only the header is
            ' checked.
            Contexto.Response.StatusCode = 500
            Contexto.Response.Close()
            Assert.ThrowsAny(Of Exception)(Sub() Chamada.Wait())
            ' The SOAPAction value includes its surrounding quotes.
            Assert.Equal("""urn:WSUSCALL#agentLogout""", Acao)
        End Using
    End Sub
End Class
