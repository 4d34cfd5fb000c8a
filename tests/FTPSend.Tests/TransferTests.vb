Imports System.IO
Imports Xunit

''' <summary>One test per kind of row (TipoColeta), each run through Enviararquivos by TmrEnvio.</summary>
Public Class TransferTests
    ''' <summary>
    ''' SERIAL takes the common path: FiltroDeTipos *.txt picks a.txt, which is uploaded and moved
    ''' under bkp. b.tmp does not match and stays where it is.
    ''' </summary>
    <Fact>
    Public Sub OtherRowsUploadFinishedFilesAndMoveThemToBkp()
        Using S As New Servico({"TipoColeta=SERIAL"})
            Servico.Criar(Path.Combine(S.Destino, "a.txt"))
            Servico.Criar(Path.Combine(S.Destino, "b.tmp"))
            S.Iniciar()
            S.Rodar()
            Assert.Equal({"a.txt"}, Servico.Arquivos(S.Remota))
            Assert.Equal({"b.tmp", Path.Combine("bkp", "a.txt")}, Servico.Arquivos(S.Destino))
        End Using
    End Sub

    ''' <summary>
    ''' c*.txt matches c1.txt but not x.txt. sub/c2.txt is skipped because Recursivo is False. The
    ''' download is recorded in FTPSendSync.xml under ID 7, and that record must stop a second
    ''' download.
    ''' </summary>
    <Fact>
    Public Sub FtpSyncDownloadsMatchingFilesOnceAndRecordsThem()
        Using S As New Servico({"ID=7", "TipoColeta=FTP Sync", "FiltroDeTipos=c*.txt"})
            Servico.Criar(Path.Combine(S.Remota, "c1.txt"))
            Servico.Criar(Path.Combine(S.Remota, "x.txt"))
            Servico.Criar(Path.Combine(S.Remota, "sub", "c2.txt"))
            S.Iniciar()
            S.Rodar()
            Assert.Equal({"c1.txt"}, Servico.Arquivos(S.Destino))
            Dim Sync As New DataSet
            Sync.ReadXml(S.Arquivo("FTPSendSync.xml"))
            Assert.Single(Sync.Tables("ArquivosCDR").Select("ID = '7' And NomeArquivo = 'c1.txt'"))

            ' With the local copy deleted and the row due again, only the FTPSendSync record can
            ' keep c1.txt from being fetched again.
            File.Delete(Path.Combine(S.Destino, "c1.txt"))
            S.Conf.Rows(0)("UltimaExecucao") = "2000-01-01 00:00:00"
            S.Rodar()
            Assert.Empty(Servico.Arquivos(S.Destino))
        End Using
    End Sub

    <Fact>
    Public Sub FtpSyncRecursiveKeepsTheFolders()
        ' Recursivo together with CopiarEstrutura rebuilds sub/deep locally. The two c1.txt files
        ' both arrive because each lands in its own folder.
        Using S As New Servico({"TipoColeta=FTP Sync", "Recursivo=True", "CopiarEstrutura=True"})
            Servico.Criar(Path.Combine(S.Remota, "c1.txt"))
            Servico.Criar(Path.Combine(S.Remota, "sub", "deep", "c2.txt"))
            Servico.Criar(Path.Combine(S.Remota, "sub", "deep", "c1.txt"), TimeSpan.FromMinutes(10)) ' same name, other date
            S.Iniciar()
            S.Rodar()
            Assert.Equal({"c1.txt", Path.Combine("sub", "deep", "c1.txt"), Path.Combine("sub", "deep", "c2.txt")}, Servico.Arquivos(S.Destino))
        End Using
    End Sub

    <Theory>
    <InlineData("FTP Sync")>
    <InlineData("sFTP Sync")>
    Public Sub SyncSkipsFilesOlderThanIgnorarArquivosAndTodaysWithDeOntem(ByVal Tipo As String)
        ' Of the three files, dez.txt at 10 days is past the 7-day IgnorarArquivos limit, and
        ' hoje.txt is today's, which DeOntem=True excludes. Only tres.txt at 3 days qualifies,
        ' over both FTP and SSH.
        Using S As New Servico({"TipoColeta=" & Tipo, "IgnorarArquivos=7 Dias", "DeOntem=True"})
            Dim Remota As String = If(Tipo = "FTP Sync", S.Remota, S.RemotaSftp)
            ' Before 00:06 a file 6 minutes old is yesterday's, so wait until the day is 7 minutes old.
            Dim Espera As TimeSpan = TimeSpan.FromMinutes(7) - Date.Now.TimeOfDay
            ' The sleep happens only in the day's first 7 minutes; at 00:02, for example, it waits
            ' 5 minutes.
            If Espera > TimeSpan.Zero Then Threading.Thread.Sleep(Espera)
            Servico.Criar(Path.Combine(Remota, "dez.txt"), TimeSpan.FromDays(10))
            Servico.Criar(Path.Combine(Remota, "tres.txt"), TimeSpan.FromDays(3))
            Servico.Criar(Path.Combine(Remota, "hoje.txt"), TimeSpan.FromMinutes(6))
            S.Iniciar()
            S.Rodar()
            Assert.Equal({"tres.txt"}, Servico.Arquivos(S.Destino))
        End Using
    End Sub

    <Fact>
    Public Sub FtpRenamesOnTheServerWhileDownloading()
        ' r1.txt is downloaded under its own name and renamed on the server with a BAIXADO_ prefix
        ' plus date and time. q1.csv fails *.txt and stays untouched.
        Using S As New Servico({"TipoColeta=FTP", "FiltroDeTipos=*.txt"})
            Servico.Criar(Path.Combine(S.Remota, "r1.txt"))
            Servico.Criar(Path.Combine(S.Remota, "q1.csv"))
            S.Iniciar()
            S.Rodar()
            ' A second run leaves the BAIXADO_ file alone.
            S.Conf.Rows(0)("UltimaExecucao") = "2000-01-01 00:00:00"
            S.Rodar()
            Assert.Equal({"r1.txt"}, Servico.Arquivos(S.Destino))
            Assert.Equal("r1.txt", File.ReadAllText(Path.Combine(S.Destino, "r1.txt")))
            Dim Remotos As String() = Servico.Arquivos(S.Remota)
            ' Arquivos sorts by name, so the BAIXADO_ file comes before q1.csv.
            Assert.Equal("q1.csv", Remotos(1))
            Assert.Matches("^BAIXADO_\d{4}-\d\d-\d\d_\d{6}_r1\.txt$", Remotos(0))
        End Using
    End Sub

    <Fact>
    Public Sub SftpSyncDownloadsSettledFilesKeepingTheFolders()
        ' The files dated 10 minutes ago are fetched, and novo.txt, just written, is not. The
        ' local f1.txt holds 2 bytes against the server's 6 (Criar writes the file name as
        ' content), so it is replaced.
        Using S As New Servico({"TipoColeta=sFTP Sync", "Recursivo=True", "CopiarEstrutura=True"})
            Servico.Criar(Path.Combine(S.RemotaSftp, "f1.txt"), TimeSpan.FromMinutes(10))
            Servico.Criar(Path.Combine(S.RemotaSftp, "sub", "f2.txt"), TimeSpan.FromMinutes(10))
            Servico.Criar(Path.Combine(S.RemotaSftp, "novo.txt"))
            File.WriteAllText(Path.Combine(S.Destino, "f1.txt"), "f1") ' smaller than the server's: replaced
            S.Iniciar()
            S.Rodar()
            Assert.Equal({"f1.txt", Path.Combine("sub", "f2.txt")}, Servico.Arquivos(S.Destino))
            Assert.Equal("f1.txt", File.ReadAllText(Path.Combine(S.Destino, "f1.txt")))
            ' One sync record is expected for each file fetched, giving two for ID 1.
            Assert.Equal(2, CType(S.Campo("dsSync"), DataSet).Tables(0).Select("ID = '1'").Length)
        End Using
    End Sub

    <Theory>
    <InlineData("ssh-ed25519 255 SHA256:AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA")>
    <InlineData("")>
    Public Sub SftpRefusesAHostKeyOtherThanFingerPrint(ByVal FingerPrint As String)
        ' The first FingerPrint does not match the sshd key, and the second is empty. Both must
        ' log the host-key failure under the row's DescricaoColeta and download nothing.
        Using S As New Servico({"TipoColeta=sFTP Sync", "DescricaoColeta=Chave errada", "FingerPrint=" & FingerPrint})
            Servico.Criar(Path.Combine(S.RemotaSftp, "f1.txt"), TimeSpan.FromMinutes(10))
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            S.Rodar()
            Assert.Contains("Chave errada |  | Host key could not be verified", Servico.LogDesde(Log))
            Assert.Empty(Servico.Arquivos(S.Destino))
        End Using
    End Sub

    <Fact>
    Public Sub SftpRenamesToBaixadoAndDownloads()
        ' Unlike sFTP Sync, this row renames p1.txt on the server to the BAIXADO_ name and saves
        ' it locally under that same name. p2.csv and q1.txt fail p*.txt.
        Using S As New Servico({"TipoColeta=sFTP", "FiltroDeTipos=p*.txt"})
            Servico.Criar(Path.Combine(S.RemotaSftp, "p1.txt"))
            Servico.Criar(Path.Combine(S.RemotaSftp, "p2.csv"))
            Servico.Criar(Path.Combine(S.RemotaSftp, "q1.txt"))
            S.Iniciar()
            S.Rodar()
            Dim Baixado As String = Assert.Single(Servico.Arquivos(S.Destino))
            Assert.Matches("^BAIXADO_\d{4}-\d\d-\d\d_\d{6}_p1\.txt$", Baixado)
            Assert.Equal({Baixado, "p2.csv", "q1.txt"}, Servico.Arquivos(S.RemotaSftp))
        End Using
    End Sub

    <Fact>
    Public Sub ApenasEnvioRenamesSendsAndMovesToBkp()
        ' The file lands in the FTP root shared by all tests rather than in Remota, so a unique
        ' prefix lets the search find only this run's file.
        Dim Ident As String = "E" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using S As New Servico({"TipoColeta=APENAS ENVIO", "IdentificacaoDeArquivo=" & Ident})
            Servico.Criar(Path.Combine(S.Destino, "e1.txt"))
            Servico.Criar(Path.Combine(S.Destino, "e2.csv"))
            ' Counts established TCP connections to FTP_PORT. After the run the count may not
            ' exceed the earlier one, so each connection opened for a sent file must have been
            ' closed.
            Dim Conexoes = Function() Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(
                Function(c) c.RemoteEndPoint.Port = CInt(Servico.Env("FTP_PORT")) AndAlso c.State = Net.NetworkInformation.TcpState.Established)
            Dim Abertas As Integer = Conexoes()
            S.Iniciar()
            S.Rodar()
            Assert.True(Conexoes() <= Abertas, "the connection of each file sent is closed")
            Dim Enviado As String = Assert.Single(Directory.GetFiles(Servico.Env("FTP_DIR"), Ident & "*"))
            ' The expected name is Ident, 8 digits, an underscore, 6 digits and .txt. The content
            ' is still e1.txt, while e2.csv fails the filter and stays.
            Assert.Matches("^" & Ident & "\d{8}_\d{6}\.txt$", Path.GetFileName(Enviado))
            Assert.Equal("e1.txt", File.ReadAllText(Enviado))
            Assert.Equal({Path.Combine("bkp", Path.GetFileName(Enviado)), "e2.csv"}, Servico.Arquivos(S.Destino))
            ' Removed by hand because the FTP root is not among the folders Dispose deletes.
            File.Delete(Enviado)
        End Using
    End Sub

    <Fact>
    Public Sub ApenasEnvioLimitadoSendsSubfoldersAndMovesToBkpOfTheMonth()
        ' Recursivo also picks up sub/l2.txt, which arrives flat in Remota. Files already under
        ' bkp are neither sent nor moved.
        Using S As New Servico({"TipoColeta=APENAS ENVIO (LIMITADO)", "Recursivo=True"})
            Servico.Criar(Path.Combine(S.Destino, "l1.txt"))
            Servico.Criar(Path.Combine(S.Destino, "sub", "l2.txt"))
            Servico.Criar(Path.Combine(S.Destino, "bkp", "velho.txt"))
            S.Iniciar()
            S.Rodar()
            Assert.Equal({"l1.txt", "l2.txt"}, Servico.Arquivos(S.Remota))
            ' Sent files go to a bkp subfolder named by the current year and month in yyyyMM form.
            Dim Mes As String = Path.Combine("bkp", Date.Now.ToString("yyyyMM"))
            Assert.Equal({Path.Combine(Mes, "l1.txt"), Path.Combine(Mes, "l2.txt"), Path.Combine("bkp", "velho.txt")}, Servico.Arquivos(S.Destino))
        End Using
    End Sub

    <Fact>
    Public Sub ApenasEnvioLimitadoSendsAtMost200FilesOfAFolderPerRun()
        ' 201 files are created; one run sends 200, and the one left is the only file still
        ' directly in Destino, since the sent ones moved under bkp.
        Using S As New Servico({"TipoColeta=APENAS ENVIO (LIMITADO)"})
            For i As Integer = 1 To 201
                Servico.Criar(Path.Combine(S.Destino, i & ".txt"))
            Next
            S.Iniciar()
            S.Rodar()
            Assert.Equal(200, Servico.Arquivos(S.Remota).Length)
            Assert.Single(Directory.GetFiles(S.Destino))
        End Using
    End Sub

    ' localhost: Mono matches the host name, not an IP address, against the certificate.
    <Theory>
    <InlineData("FTPS_PORT", True)>
    <InlineData("FTPS_BAD_PORT", False)>
    Public Sub UtilizaTlsSendsOnlyWhenTheCertificateIsTrusted(ByVal Porta As String, ByVal Enviado As Boolean)
        ' FTPS_PORT's certificate is trusted and FTPS_BAD_PORT's is not. Each case expects either
        ' the upload or an "Authentication failed" line tagged with its DescricaoColeta, never
        ' both.
        Using S As New Servico({"UtilizaTLS=True", "FTPServer=localhost:" & Servico.Env(Porta), "DescricaoColeta=TLS " & Porta})
            Servico.Criar(Path.Combine(S.Destino, "t1.txt"))
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            S.Rodar()
            Assert.Equal(Enviado, File.Exists(Path.Combine(S.Remota, "t1.txt")))
            Assert.Equal(Not Enviado, Servico.LogDesde(Log).Contains("TLS " & Porta & " |  | Authentication failed"))
        End Using
    End Sub
End Class
