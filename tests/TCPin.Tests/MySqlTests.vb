Imports System.IO
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>
''' The MYSQL and "MySQL Procedure" rows, run by tmrMySql against the MariaDB of
''' tests/servers/10-mariadb.sh. Each test makes its own table or procedure.
''' </summary>
Public Class MySqlTests

    <Fact>
    Public Sub RowsAboveTheSavedKeyAreAppendedAndTheKeySaved()
        Dim T As String = Tabela("alfa", "beta", "gama")
        ' MySqlChaveUV=1, so only ids 2 and 3 are above the saved key.
        Using S As New Servico({"ID=1", "TipoColeta=MYSQL", "MySqlTabela=" & T, "MySqlCampos=id, nome", "MySqlChave=id", "MySqlChaveUV=1", "IdentificacaoDeArquivo=TAB"})
            Dim Tmp As String = Path.Combine(S.Pasta, "saida", "TAB.tmp")
            File.WriteAllText(Tmp, "0;antigo;" & vbCrLf)
            S.Iniciar()
            ' With one row per batch, both 2 and 3 are still expected, so the pass must read in
            ' more than one batch.
            S.Campo("intQtdeRegistrosPorVez") = 1 ' QtdeRegistrosPorVez below the two new rows
            Passar(S)
            Assert.Equal("0;antigo;" & vbCrLf & "2;beta;" & vbCrLf & "3;gama;" & vbCrLf, File.ReadAllText(Tmp))
            Dim Chaves As New DataSet
            Chaves.ReadXml(S.Arquivo("TCPChaves.xml"))
            ' The key advanced to 3, the last id read.
            Assert.Equal("3", Chaves.Tables("Chaves").Select("ID = '1'")(0)("MySqlChaveUV"))

            Dim Antes As Byte() = File.ReadAllBytes(Tmp)
            Vencer(S, "1")
            Passar(S)
            ' Nothing lies above 3, so a due pass leaves the bytes unchanged and hands nothing on.
            Assert.Equal(Antes, File.ReadAllBytes(Tmp))
            Assert.Empty(S.Saidas())
        End Using
    End Sub

    <Fact>
    Public Sub TmpPastTheLimitIsHandedOnAndTheNextRowsStartANewOne()
        ' 40 rows of 30 x's. Lines for ids 1 to 9 are 35 bytes and ids 10 to 40 are 36, which
        ' gives 9 x 35 + 31 x 36 = 1431 bytes, past 1000.
        Dim T As String = Tabela(Enumerable.Repeat(New String("x"c, 30), 40).ToArray())
        Using S As New Servico({"ID=1", "TipoColeta=MYSQL", "MySqlTabela=" & T, "MySqlCampos=id, nome", "MySqlChave=id", "LinhasPorArquivo=1", "IdentificacaoDeArquivo=TAB"})
            S.Iniciar()
            Passar(S)
            Dim Txt As String = Assert.Single(S.Saidas())
            ' All 40 lines are written, then a CRLF is added on hand-on.
            Assert.Equal(String.Concat(Enumerable.Range(1, 40).Select(Function(i) i & ";" & New String("x"c, 30) & ";" & vbCrLf)) & vbCrLf, File.ReadAllText(Txt))

            Inserir(T, 41, "y")
            Vencer(S, "1")
            Passar(S)
            ' The new row starts a fresh .tmp.
            Assert.Equal("41;y;" & vbCrLf, File.ReadAllText(Path.Combine(S.Pasta, "saida", "TAB.tmp")))
            ' Still just the one .txt; the new row stays in the .tmp.
            Assert.Single(S.Saidas())
        End Using
    End Sub

    ''' <summary>"|" separates the values; "%" matches by Like; "Not " by Not Like on the rest of the value.</summary>
    <Theory>
    <InlineData("beta", "2;beta;")>
    <InlineData("g%", "3;gama;")>
    <InlineData("Not beta", "1;alfa;|3;gama;")>
    <InlineData("gama|g%", "3;gama;|3;gama;")>
    Public Sub FiltrarArquivosWritesTheRowsEachValueMatches(ByVal Valores As String, ByVal Linhas As String)
        Dim T As String = Tabela("alfa", "beta", "gama")
        Using S As New Servico({"ID=1", "TipoColeta=MYSQL", "MySqlTabela=" & T, "MySqlCampos=id, nome", "MySqlChave=id", "IdentificacaoDeArquivo=TAB",
                                "FiltrarArquivos=True", "FiltrarArquivosColuna=nome", "FiltrarArquivosValores=" & Valores})
            S.Iniciar()
            Passar(S)
            ' ReadAllLines joined with "|" is compared with the expected lines.
            Assert.Equal(Linhas, String.Join("|", File.ReadAllLines(Path.Combine(S.Pasta, "saida", "TAB.tmp"))))
        End Using
    End Sub

    ''' <summary>In the row's Encoding; a procedure's key stays its own beside a MYSQL row's.</summary>
    <Fact>
    Public Sub ProcedureRowsAreWrittenWithoutSemicolonsAndAnEmptyResultWritesNothing()
        Dim P As String = "p" & Guid.NewGuid().ToString("N"), V As String = "v" & Guid.NewGuid().ToString("N")
        ' The ";" inside 'a;ç' is dropped, so the value is written "aç" and fields stay split on
        ' ";".
        Executar("CREATE PROCEDURE " & P & "() SELECT 'a;ç' AS x, 7 AS y UNION ALL SELECT 'c', NULL")
        ' A procedure that returns no rows.
        Executar("CREATE PROCEDURE " & V & "() SELECT 1 AS x FROM DUAL WHERE 1 = 0")
        Using S As New Servico({"ID=1", "TipoColeta=MySQL Procedure", "MySqlTabela=" & P, "IdentificacaoDeArquivo=PRC", "Encoding=ISO-8859-1"},
                               {"ID=2", "TipoColeta=MySQL Procedure", "MySqlTabela=" & V, "IdentificacaoDeArquivo=VAZ"},
                               {"ID=3", "TipoColeta=MYSQL", "MySqlTabela=" & Tabela("alfa", "beta"), "MySqlCampos=id", "MySqlChave=id", "IdentificacaoDeArquivo=TAB"})
            S.Iniciar()
            Passar(S)
            ' With ISO-8859-1, ç is one byte; code page 28591 reads it back.
            Assert.Equal("aç;7;" & vbCrLf & "c;;" & vbCrLf, File.ReadAllText(Path.Combine(S.Pasta, "saida", "PRC.tmp"), Text.Encoding.GetEncoding(28591)))
            ' An empty result creates no buffer.
            Assert.False(File.Exists(Path.Combine(S.Pasta, "saida", "VAZ.tmp")))
            ' Row 3, a MYSQL row, advanced its own key, while procedure row 1 kept 0.
            Assert.Equal("0", CType(S.Campo("DsChaveUV"), DataSet).Tables("Chaves").Select("ID = '1'")(0)("MySqlChaveUV").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLoginIsLoggedWithItsIpTheBufferHandedOnAndTheOtherRowsRun()
        Dim T As String = Tabela("alfa")
        Using S As New Servico({"ID=1", "TipoColeta=MYSQL", "DescricaoColeta=Recusado", "MySqlSenha=errada", "MySqlTabela=" & T, "MySqlCampos=id", "MySqlChave=id", "IdentificacaoDeArquivo=REC"},
                               {"ID=2", "TipoColeta=MYSQL", "MySqlTabela=" & T, "MySqlCampos=id, nome", "MySqlChave=id", "IdentificacaoDeArquivo=TAB"})
            File.WriteAllText(Path.Combine(S.Pasta, "saida", "REC.tmp"), "velho;" & vbCrLf)
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            Passar(S)
            ' Expected: the description, " - ", the quoted IP, then the server's "Access denied".
            Assert.Matches("Recusado - .*'127\.0\.0\.1'.*Access denied", Servico.LogDesde(Log))
            Assert.Equal("velho;" & vbCrLf, File.ReadAllText(Assert.Single(S.Saidas())))
            ' Row 2 uses the same table with the right password, so it still collected.
            Assert.Equal("1;alfa;" & vbCrLf, File.ReadAllText(Path.Combine(S.Pasta, "saida", "TAB.tmp")))
        End Using
    End Sub

    ''' <summary>Rows not yet due: the next tick is the earliest next run; text not known as an interval gives 3 s.</summary>
    <Theory>
    <InlineData("1 Hora", 10, "5 Minutos", 1, 240)>
    <InlineData("5 Minutos", 1, "1 Hora", 10, 240)>
    <InlineData("1 Hora", 10, "2 Dias", 0, 3)>
    Public Sub NextTickComesFromTheEarliestNextRun(ByVal Intervalo1 As String, ByVal Minutos1 As Integer, ByVal Intervalo2 As String, ByVal Minutos2 As Integer, ByVal Segundos As Integer)
        Using S As New Servico({"ID=1", "TipoColeta=MYSQL", "Intervalo=" & Intervalo1, "UltimaExecucao=" & Date.Now.AddMinutes(-Minutos1).ToString("yyyy-MM-dd HH:mm:ss")},
                               {"ID=2", "TipoColeta=MySQL Procedure", "Intervalo=" & Intervalo2, "UltimaExecucao=" & Date.Now.AddMinutes(-Minutos2).ToString("yyyy-MM-dd HH:mm:ss")})
            S.Iniciar()
            Passar(S)
            ' Case 1: a 1-hour row that ran 10 minutes ago is due in 50 minutes; a 5-minute row
            ' that ran 1 minute ago is due in 4 minutes, so the tick is 240 s. The range allows
            ' for time spent between the test's Date.Now and the handler.
            Assert.InRange(CType(S.Campo("tmrMySql"), Timers.Timer).Interval, Segundos * 1000 - 2000, Segundos * 1000 + 1000)
            ' Neither row is due yet, so nothing is queried or written.
            Assert.Empty(Directory.GetFiles(Path.Combine(S.Pasta, "saida")))
        End Using
    End Sub

    <Fact>
    Public Sub HorarioRowRunsOnceADayAtItsHorario()
        Dim T As String = Tabela("alfa")
        Using S As New Servico({"ID=1", "TipoColeta=MYSQL", "MySqlTabela=" & T, "MySqlCampos=id, nome", "MySqlChave=id", "IdentificacaoDeArquivo=TAB", "Intervalo=Horário", "Horario=00:00"})
            S.Iniciar()
            Passar(S)
            Inserir(T, 2, "beta")
            ' The row already ran today, so the new row 2 is not read.
            Passar(S)
            Assert.Equal("1;alfa;" & vbCrLf, File.ReadAllText(Path.Combine(S.Pasta, "saida", "TAB.tmp")))
            ' The next tick is the time left until the next 00:00.
            Assert.InRange(CType(S.Campo("tmrMySql"), Timers.Timer).Interval, (Date.Today.AddDays(1) - Date.Now).TotalMilliseconds - 2000, (Date.Today.AddDays(1) - Date.Now).TotalMilliseconds + 1000)
        End Using
    End Sub

    <Fact>
    Public Sub GravaArquivosBufferMovesOnlyAFilledTmpBytesUnchangedAndNeverThrows()
        ' A TipoColeta that no timer in these tests collects; GravaArquivosBuffer is called
        ' directly.
        Using S As New Servico({"ID=1", "TipoColeta=OUTRA", "IdentificacaoDeArquivo=BUF"})
            S.Iniciar()
            Dim Linha As DataRow = CType(S.Campo("DsTCPIn"), DataSet).Tables("Conf").Rows(0)
            Dim Tmp As String = Path.Combine(S.Pasta, "saida", "BUF.tmp")
            ' With no .tmp there, the call must do nothing and not throw.
            S.Chamar("GravaArquivosBuffer", Linha)
            File.WriteAllBytes(Tmp, {})
            ' An empty .tmp is left in place, not handed on.
            S.Chamar("GravaArquivosBuffer", Linha)
            Assert.Empty(S.Saidas())
            Assert.True(File.Exists(Tmp))

            Dim Bytes As Byte() = {&HFF, 0, 13, 65, &HE9, 10}
            File.WriteAllBytes(Tmp, Bytes)
            ' Blocks the timestamped names for now and the next two seconds, so the move finds its
            ' target taken.
            For i = 0 To 2 ' the names it may take in the next seconds are taken
                File.WriteAllText(Path.Combine(S.Pasta, "saida", "BUF" & Date.Now.AddSeconds(i).ToString("yyyyMMdd_HHmmss") & ".txt"), "")
            Next
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Chamar("GravaArquivosBuffer", Linha)
            ' Chamar rethrows, so reaching this line means the IOException was caught and only
            ' logged.
            Assert.Contains("already exists", Servico.LogDesde(Log))
            Assert.Equal(Bytes, File.ReadAllBytes(Tmp))
            For Each Txt In S.Saidas()
                File.Delete(Txt)
            Next
            ' With the blockers gone, the move succeeds.
            S.Chamar("GravaArquivosBuffer", Linha)
            Assert.Matches("BUF\d{8}_\d{6}\.txt$", Assert.Single(S.Saidas()))
            ' The file is moved byte for byte.
            Assert.Equal(Bytes, File.ReadAllBytes(S.Saidas()(0)))
            Assert.False(File.Exists(Tmp))
        End Using
    End Sub

    ''' <summary>One pass of tmrMySql, with the timer itself kept from firing.</summary>
    Private Shared Sub Passar(ByVal S As Servico)
        CType(S.Campo("tmrMySql"), Timers.Timer).Enabled = False
        S.Disparar("tmrMySql_Elapsed")
        ' The handler can leave the timer enabled, so it is switched off again.
        CType(S.Campo("tmrMySql"), Timers.Timer).Enabled = False
    End Sub

    ''' <summary>Makes a row due again.</summary>
    Private Shared Sub Vencer(ByVal S As Servico, ByVal ID As String)
        ' IDs are stored as text in the key table, hence the quoted literal.
        CType(S.Campo("DsChaveUV"), DataSet).Tables("Chaves").Select("ID = '" & ID & "'")(0)("UltimaExecucao") = "2000-01-01 00:00:00"
    End Sub

    ''' <summary>A new table (id INT key, nome) holding the names given as ids 1, 2, ...</summary>
    Private Shared Function Tabela(ByVal ParamArray Nomes() As String) As String
        Dim Nome As String = "t" & Guid.NewGuid().ToString("N")
        Executar("CREATE TABLE " & Nome & " (id INT PRIMARY KEY, nome VARCHAR(40))")
        Inserir(Nome, 1, Nomes)
        Return Nome
    End Function

    Private Shared Sub Inserir(ByVal Tabela As String, ByVal Primeiro As Integer, ByVal ParamArray Nomes() As String)
        For i = 0 To Nomes.Length - 1
            ' Values go in as @p0 and @p1 parameters through Executar.
            Executar("INSERT INTO " & Tabela & " VALUES (@p0, @p1)", Primeiro + i, Nomes(i))
        Next
    End Sub

    ''' <summary>
    ''' Friend so MsSqlTests can create its tables through the same connection.
    ''' </summary>
    Friend Shared Sub Executar(ByVal Sql As String, ByVal ParamArray Valores() As Object)
        Using Conexao As New MySqlConnection("Server=127.0.0.1;Port=3306;Database=tcpin;Uid=tcpin;Pwd=tcpin")
            Conexao.Open()
            Dim Comando As New MySqlCommand(Sql, Conexao)
            For i = 0 To Valores.Length - 1
                ' Names @p0, @p1, ... follow the order of Valores.
                Comando.Parameters.AddWithValue("@p" & i, Valores(i))
            Next
            Comando.ExecuteNonQuery()
        End Using
    End Sub
End Class
