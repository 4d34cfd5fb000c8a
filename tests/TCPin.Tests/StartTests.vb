Imports System.IO
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub StartSeedsKeyFileFromConfRowsAndKeepsAnExistingOne()
        ' The first service's row carries an ID, a MySqlChaveUV key and an UltimaExecucao
        ' timestamp, so the key file written by Iniciar can be checked against each of them.
        Using S As New Servico({"ID=3", "MySqlChaveUV=41", "UltimaExecucao=2020-05-06 07:08:09", "TipoColeta=OUTRA"})
            S.Iniciar()
            Dim Chaves As New DataSet
            Chaves.ReadXml(S.Arquivo("TCPChaves.xml"))
            ' The values are compared as strings because ReadXml without a schema infers every
            ' column as String.
            Assert.Equal("3", Chaves.Tables("Chaves").Rows(0)("ID"))
            Assert.Equal("41", Chaves.Tables("Chaves").Rows(0)("MySqlChaveUV"))
            Assert.Equal("2020-05-06 07:08:09", Chaves.Tables("Chaves").Rows(0)("UltimaExecucao"))

            ' The distinct values 99 and 2021 make any reseeding detectable: the second service's
            ' row has no key fields, so a rewrite could not reproduce them.
            File.WriteAllText(S.Arquivo("TCPChaves.xml"), "<NewDataSet><Chaves><ID>3</ID><MySqlChaveUV>99</MySqlChaveUV><UltimaExecucao>2021-01-01 00:00:00</UltimaExecucao></Chaves></NewDataSet>")
            Using Outro As New Servico({"ID=3", "TipoColeta=OUTRA"})
                File.Copy(S.Arquivo("TCPChaves.xml"), Outro.Arquivo("TCPChaves.xml"))
                Outro.Iniciar()
                ' Equal text shows that Iniciar left an existing key file exactly as it was rather
                ' than rebuilding it.
                Assert.Equal(File.ReadAllText(S.Arquivo("TCPChaves.xml")), File.ReadAllText(Outro.Arquivo("TCPChaves.xml")))
                ' The in-memory key set must come from the copied file, since 99 appears nowhere
                ' else.
                Assert.Equal("99", CType(Outro.Campo("DsChaveUV"), DataSet).Tables("Chaves").Rows(0)("MySqlChaveUV"))
            End Using
        End Using
    End Sub

    <Theory>
    <InlineData("TCPinConf.xml", "TCPInconf")>
    <InlineData("TCPChaves.xml", "TCPChaves")>
    Public Sub UnreadableFileIsSavedAsTentativaAndRestoredFromBackup(ByVal Nome As String, ByVal Prefixo As String)
        ' The first Iniciar produces valid files that can then be backed up and corrupted; Prefixo
        ' differs in spelling and case from the config file name, so the exact stems are pinned.
        Using S As New Servico({"ID=5", "TipoColeta=OUTRA"})
            S.Iniciar()
            File.Copy(S.Arquivo(Nome), S.Arquivo(Prefixo & "_bkp_tmp.xml"))
            ' The truncated XML cannot be parsed, which forces the recovery path on the next
            ' start.
            File.WriteAllText(S.Arquivo(Nome), "<NewDataSet><Conf>")
            ' The new service gets no rows, so everything it loads comes from the copied folder.
            Using Novo As New Servico()
                For Each Arquivo In Directory.GetFiles(S.Pasta)
                    ' Overwrite is allowed so that any file already present in the new folder is
                    ' replaced.
                    File.Copy(Arquivo, Novo.Arquivo(Path.GetFileName(Arquivo)), True)
                Next
                Novo.Iniciar()
                ' Exactly one saved attempt with today's date stamp must exist; the suffix after
                ' it is free.
                Dim Tentativa As String = Assert.Single(Directory.GetFiles(Novo.Pasta, Prefixo & "_tentativa_" & Date.Now.ToString("yyyy-MM-dd") & "_*"))
                Assert.Equal("<NewDataSet><Conf>", File.ReadAllText(Tentativa))
                ' The damaged file is replaced by the backup's content.
                Assert.Equal(File.ReadAllText(Novo.Arquivo(Prefixo & "_bkp_tmp.xml")), File.ReadAllText(Novo.Arquivo(Nome)))
                ' Both data sets hold row 5 again, so the restored files also feed the in-memory
                ' state.
                Assert.Single(CType(Novo.Campo("DsTCPIn"), DataSet).Tables("Conf").Select("ID = '5'"))
                Assert.NotEmpty(CType(Novo.Campo("DsChaveUV"), DataSet).Tables("Chaves").Select("ID = '5'"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConfigWithNoGoodCopyIsLoggedAndNothingStarts()
        ' A GET-HTTP row would enable tmrHTTP on a successful start, which makes the timer a
        ' witness.
        Using S As New Servico({"ID=2", "TipoColeta=GET-HTTP"})
            File.WriteAllText(S.Arquivo("TCPinConf.xml"), "<NewDataSet><Conf>")
            ' Both the config and its backup are unreadable, leaving no copy to recover from.
            File.WriteAllText(S.Arquivo("TCPInconf_bkp_tmp.xml"), "<NewDataSet>")
            ' The current log size is recorded so that LogDesde returns only what this start
            ' writes.
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            Assert.Contains("A Recuperação do backup da configuração falhou", Servico.LogDesde(Log))
            Assert.False(File.Exists(S.Arquivo("TCPChaves.xml")))
            Assert.False(CType(S.Campo("tmrHTTP"), Timers.Timer).Enabled)
        End Using
    End Sub

    ''' <summary>The stop file (deleted) or SIGTERM ends the hosted service and removes its lock file.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub StopFileOrSigtermStopsTheHostedServiceAndLeavesNoLockFile(ByVal PorArquivo As Boolean)
        Using S As New Servico({"ID=1", "TipoColeta=GET-HTTP", "GET-HTTP=http://127.0.0.1:1/"})
            ' In the file case, the stop file exists before the host starts.
            If PorArquivo Then File.WriteAllText(S.Arquivo("LANSARA-Coleta-TCP-OFF"), "")
            Using Host As Process = S.Hospedar()
                If Not PorArquivo Then S.Terminar(Host)
                ' On timeout, the host is killed before the assertion so that a hung process does
                ' not outlive the test.
                Dim Parou As Boolean = Host.WaitForExit(30000)
                If Not Parou Then Host.Kill()
                Assert.True(Parou)
            End Using
            Assert.False(File.Exists(S.Arquivo("LANSARA-Coleta-TCP-OFF")))
            Assert.False(File.Exists(S.Arquivo("lock")))
        End Using
    End Sub

    ''' <summary>A config of TCP/IP or serial rows alone has only these ticks: each sees the stop file first.</summary>
    <Theory>
    <InlineData("tmrTCP_Elapsed", "TCP/IP")>
    <InlineData("tmrSerial_Elapsed", "SERIAL")>
    Public Sub TcpAndSerialTicksDeleteTheStopFileAndWriteNothing(ByVal Handler As String, ByVal Tipo As String)
        Using S As New Servico({"ID=0", "TipoColeta=" & Tipo})
            S.Iniciar()
            ' A pending line in the buffer means that any tick that writes would produce an output
            ' file.
            S.Campo("strBuffer1") = "linha" & vbCrLf
            File.WriteAllText(S.Arquivo("LANSARA-Coleta-TCP-OFF"), "")
            S.Disparar(Handler)
            Assert.False(File.Exists(S.Arquivo("LANSARA-Coleta-TCP-OFF")))
            Assert.Empty(S.Saidas())
        End Using
    End Sub
End Class
