Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports Xunit

''' <summary>The service's own rules around the transfers: errors, stop file, recovery, schedule.</summary>
Public Class ServiceTests
    ''' <summary>
    ''' The first row's wrong password must leave a log line with its DescricaoColeta and FTP reply
    ''' code 530, while the second row still uploads. TamanhoDoLog is read before the run so that
    ''' LogDesde returns only what this run appended to the shared log.
    ''' </summary>
    <Fact>
    Public Sub WrongPasswordIsLoggedAndTheNextRowStillRuns()
        ' Both rows use the default Destino and PastaRemota, so a.txt can reach Remota only
        ' through row 2, since row 1 cannot log in.
        Using S As New Servico({"ID=1", "Senha=errada", "DescricaoColeta=Senha errada"}, {"ID=2"})
            Servico.Criar(Path.Combine(S.Destino, "a.txt"))
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            S.Rodar()
            Assert.Contains("Senha errada |  | Code: 530", Servico.LogDesde(Log))
            Assert.Equal({"a.txt"}, Servico.Arquivos(S.Remota))
        End Using
    End Sub

    ''' <summary>The stop file (config saved, file deleted) or SIGTERM ends the hosted service and removes its lock file.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub StopFileOrSigtermStopsTheHostedServiceAndLeavesNoLockFile(ByVal PorArquivo As Boolean)
        Using S As New Servico({"ID=3"})
            ' The stop file is written before the host starts; on the SIGTERM path Terminar
            ' instead waits for the lock file and then sends kill.
            If PorArquivo Then File.WriteAllText(S.Arquivo("LANSARA-Coleta-FTP-OFF"), "")
            Using Host As Process = S.Hospedar()
                If Not PorArquivo Then S.Terminar(Host)
                ' The wait is capped at 30 s. A host still running is killed so that no
                ' mono-service process outlives the test, and the assertion then fails.
                Dim Parou As Boolean = Host.WaitForExit(30000)
                If Not Parou Then Host.Kill()
                Assert.True(Parou)
            End Using
            ' Both paths must remove the lock file that Hospedar passed to mono-service with -l:.
            Assert.False(File.Exists(S.Arquivo("lock")))
            ' The remaining checks apply only to the stop-file path: the stop file must be deleted
            ' and TCPinConf.xml must match its TCPinConf_bkp_tmp.xml copy.
            If Not PorArquivo Then Return
            Assert.False(File.Exists(S.Arquivo("LANSARA-Coleta-FTP-OFF")))
            Assert.Equal(File.ReadAllText(S.Arquivo("TCPinConf_bkp_tmp.xml")), File.ReadAllText(S.Arquivo("TCPinConf.xml")))
        End Using
    End Sub

    ''' <summary>
    ''' The three cases are a corrupt TCPinConf.xml, a corrupt FTPSendSync.xml and a missing
    ''' FTPSendSync.xml. The first OnStart and run write the files, and the second OnStart must
    ''' recover from the backup.
    ''' </summary>
    <Theory>
    <InlineData("TCPinConf.xml", "TCPinConf_bkp_tmp.xml", "TCPInconf_tentativa_")>
    <InlineData("FTPSendSync.xml", "FTPSendSync_bkp_tmp.xml", "FTPSendSync_tentativa_")>
    <InlineData("FTPSendSync.xml", "FTPSendSync_bkp_tmp.xml", Nothing)>
    Public Sub UnreadableFileIsSavedAsTentativaAndRestoredFromBkpTmp(ByVal Nome As String, ByVal Bkp As String, ByVal Tentativa As String)
        Using S As New Servico({"ID=4"})
            S.Iniciar()
            S.Rodar()
            ' Nome was written by the first run, so this copy is a readable backup. True
            ' overwrites any bkp_tmp file the run already left.
            File.Copy(S.Arquivo(Nome), S.Arquivo(Bkp), True)
            ' Without Tentativa the file is missing rather than unreadable.
            If Tentativa Is Nothing Then File.Delete(S.Arquivo(Nome)) Else File.WriteAllText(S.Arquivo(Nome), "<NewDataSet><Conf>")
            ' Empty DataSets replace the ones loaded by the first OnStart, so the final assertions
            ' see only what the second OnStart reloads.
            S.Campo("dsFTP") = New DataSet
            S.Campo("dsSync") = New DataSet
            S.Iniciar()
            ' In the corrupt cases, exactly one file starting with the Tentativa prefix must keep
            ' the unreadable text.
            If Tentativa IsNot Nothing Then Assert.Equal("<NewDataSet><Conf>", File.ReadAllText(Assert.Single(Directory.GetFiles(S.Pasta, Tentativa & "*"))))
            Assert.Equal(File.ReadAllText(S.Arquivo(Bkp)), File.ReadAllText(S.Arquivo(Nome)))
            ' ID is compared as the text '4' because Servico fills every column from strings.
            Assert.Single(S.Conf.Select("ID = '4'"))
            Assert.NotEmpty(CType(S.Campo("dsSync"), DataSet).Tables("ArquivosCDR").Rows)
        End Using
    End Sub

    ' Each run sends, though the column DeOntem that the first run adds holds no value.
    <Fact>
    Public Sub ConfWithoutDeOntemSendsOnEveryRun()
        ' DeOntem is removed from the saved file before the first OnStart reads it.
        Using S As New Servico({"ID=1"})
            Dim Ds As New DataSet
            Ds.ReadXml(S.Arquivo("TCPinConf.xml"))
            Ds.Tables("Conf").Columns.Remove("DeOntem")
            Ds.WriteXml(S.Arquivo("TCPinConf.xml"))
            Servico.Criar(Path.Combine(S.Destino, "a.txt"))
            S.Iniciar()
            S.Rodar()
            Servico.Criar(Path.Combine(S.Destino, "b.txt"))
            ' Moving UltimaExecucao back to 2000-01-01 makes the row due again. Without it, the
            ' second Rodar would find it not yet due under Intervalo.
            S.Conf.Rows(0)("UltimaExecucao") = "2000-01-01 00:00:00"
            S.Rodar()
            Assert.Equal({"a.txt", "b.txt"}, Servico.Arquivos(S.Remota))
        End Using
    End Sub

    ' Before any FTP client exists, an APENAS ENVIO (LIMITADO) row whose Destino is missing stops no other row.
    <Fact>
    Public Sub LimitadoRowWithoutItsFolderLetsTheNextRowSend()
        ' Row 1's Destino does not exist, while a.txt sits in row 2's default Destino.
        Using S As New Servico({"ID=1", "TipoColeta=APENAS ENVIO (LIMITADO)", "Destino=/nao-existe"}, {"ID=2"})
            Servico.Criar(Path.Combine(S.Destino, "a.txt"))
            S.Iniciar()
            S.Rodar()
            Assert.Equal({"a.txt"}, Servico.Arquivos(S.Remota))
        End Using
    End Sub

    ''' <summary>
    ''' "5 Minutos" expects 300 s. "2 Horas" would be 7200 s but is held to 600 s, the ten-minute
    ''' limit.
    ''' </summary>
    <Theory>
    <InlineData("5 Minutos", 300)>
    <InlineData("2 Horas", 600)>
    Public Sub NextRunIsSetFromIntervaloAtMostTenMinutesAhead(ByVal Intervalo As String, ByVal Segundos As Integer)
        ' The Destino does not exist, so nothing is transferred and only the timer is examined.
        Using S As New Servico({"TipoColeta=FTP", "Intervalo=" & Intervalo, "Destino=/nao-existe"})
            S.Iniciar()
            S.Rodar()
            ' Interval is in milliseconds, and the lower bound allows 2 s spent in the run: for 5
            ' Minutos it accepts 298000 to 300000.
            Assert.InRange(CType(S.Campo("TmrEnvio"), Timers.Timer).Interval, (Segundos - 2) * 1000, Segundos * 1000)
        End Using
    End Sub

    <Fact>
    Public Sub FileThatTcpinHandsOnIsUploaded()
        ' Port 0 makes the OS pick a free port, which is released at once so that TCPin can bind
        ' it.
        Dim Livre As New TcpListener(Net.IPAddress.Loopback, 0)
        Livre.Start()
        Dim Porta As Integer = CType(Livre.LocalEndpoint, Net.IPEndPoint).Port
        Livre.Stop()
        ' IdentificacaoDeArquivo=PONTA is expected as the prefix of the uploaded file's name.
        Using S As New Servico({"ID=2", "TipoColeta=TCP/IP", "Porta=" & Porta, "MySqlChaveUV=0", "IdentificacaoDeArquivo=PONTA"})
            Dim Tcpin As New TCPin_Listen.TCPin
            Dim Tipo As Type = GetType(TCPin_Listen.TCPin)
            ' TCPin is pointed at the same configuration folder, so it reads this Conf row and
            ' writes into the Destino the service uploads from.
            Tipo.GetField("PastaDeArquivosDeConfiguracao", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Tcpin, S.Pasta)
            Tipo.GetMethod("OnStart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Tcpin, {New String() {}})
            Using Cliente As New TcpClient("127.0.0.1", Porta)
                ' The 16 bytes are the 14 characters of "linha de dados" plus CR LF.
                Cliente.GetStream().Write(Text.Encoding.ASCII.GetBytes("linha de dados" & vbCrLf), 0, 16)
            End Using
            Dim Buffer As FieldInfo = Tipo.GetField("strBuffer2", BindingFlags.Instance Or BindingFlags.NonPublic)
            ' Polls strBuffer2 up to 50 times at 100 ms each, about 5 s, until the received data
            ' is buffered.
            For i As Integer = 1 To 50
                If Buffer.GetValue(Tcpin) IsNot Nothing Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' The timer handler is fired by hand so the buffer is handed on as a file. The timer
            ' is then disposed so it cannot fire again mid-test.
            Tipo.GetMethod("tmrTCP_Elapsed", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Tcpin, {Nothing, Nothing})
            CType(Tipo.GetField("_tmrTCP", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Tcpin), Timers.Timer).Dispose()

            S.Iniciar()
            S.Rodar()
            Dim Enviado As String = Assert.Single(Directory.GetFiles(S.Remota))
            Assert.Matches("^PONTA\d{8}_\d{6}\.txt$", Path.GetFileName(Enviado))
            Assert.Equal("linha de dados" & vbCrLf, File.ReadAllText(Enviado))
            ' After upload the file sits in Destino's bkp folder under the same name it was given
            ' on the server.
            Assert.Equal({Path.Combine("bkp", Path.GetFileName(Enviado))}, Servico.Arquivos(S.Destino))
        End Using
    End Sub
End Class
