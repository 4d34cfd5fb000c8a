Imports System.IO
Imports Xunit

''' <summary>
''' The "Microsoft SQL 2005/2008" and "Microsoft SQL Procedure" rows, run by tmrMsSql against the
''' SQL Server stand-in of tests/servers/30-tds.sh (TDS_PORT), which works on the MariaDB of
''' 10-mariadb.sh. Each test makes its own table or procedure there.
''' </summary>
Public Class MsSqlTests

    <Fact>
    Public Sub FirstPassStartsAtTheFirstKeyRowsAreAppendedFilteredAndTheKeySaved()
        ' Keys 101 to 103.
        Dim T As String = Tabela(3)
        Using S As New Servico(Linha(1, "Microsoft SQL 2005/2008", T, "TAB"),
                               Linha(2, "Microsoft SQL 2005/2008", T, "FIL").Concat({"FiltrarArquivos=True", "FiltrarArquivosColuna=nome", "FiltrarArquivosValores=n102|n10%|Not n101"}).ToArray())
            ' The existing buffer content must be kept, with new rows appended after it.
            File.WriteAllText(Saida(S, "TAB.tmp"), "0;antigo;" & vbCrLf)
            S.Iniciar()
            Passar(S)
            ' MySqlChaveUV defaults to 0, so the first pass reads every key from 101.
            Assert.Equal("0;antigo;" & vbCrLf & Linhas(101, 103), File.ReadAllText(Saida(S, "TAB.tmp")))
            ' Each "|" value writes its matches in turn. n102 gives 102; n10% gives 101, 102 and
            ' 103; Not n101 gives 102 and 103. A row that matches more than one value is written
            ' more than once.
            Assert.Equal("102;n102;|101;n101;|102;n102;|103;n103;|102;n102;|103;n103;", String.Join("|", File.ReadAllLines(Saida(S, "FIL.tmp"))))
            Dim Chaves As New DataSet
            Chaves.ReadXml(S.Arquivo("TCPChaves.xml"))
            ' The saved key is the highest one read, 103.
            Assert.Equal("103", Chaves.Tables("Chaves").Select("ID = '1'")(0)("MySqlChaveUV"))

            Dim Antes As String() = Directory.GetFiles(Saida(S, "")).Select(AddressOf File.ReadAllText).ToArray()
            Passar(S, True)
            ' With every row due again and no key above 103, no output file changes.
            Assert.Equal(Antes, Directory.GetFiles(Saida(S, "")).Select(AddressOf File.ReadAllText).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub EmptyTableWritesNothingWithoutErrorAndItsFirstRowsAreReadOnceThere()
        Dim T As String = Tabela(0)
        ' A unique description, so the log check cannot match another test's entry.
        Dim Nome As String = "Vazia" & Guid.NewGuid().ToString("N")
        Using S As New Servico(Linha(1, "Microsoft SQL 2005/2008", T, "TAB").Concat({"DescricaoColeta=" & Nome}).ToArray())
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            Passar(S)
            Assert.Empty(Directory.GetFiles(Saida(S, "")))
            Assert.DoesNotContain(Nome, Servico.LogDesde(Log))
            ' seq_101_to_102 is a MariaDB Sequence-engine table yielding 101 and 102.
            MySqlTests.Executar("INSERT INTO " & T & " SELECT seq, CONCAT('n', seq) FROM seq_101_to_102")
            Passar(S, True)
            ' The empty first pass left the key so that 101 is still read.
            Assert.Equal(Linhas(101, 102), File.ReadAllText(Saida(S, "TAB.tmp")))
        End Using
    End Sub

    <Fact>
    Public Sub TmpPastTheLimitIsHandedOnAsTxt()
        ' 100 rows, 101 to 200; each line, such as "101;n101;" with CRLF, is 11 bytes, 1100 in
        ' all, which is past 1000.
        Dim T As String = Tabela(100)
        Using S As New Servico(Linha(1, "Microsoft SQL 2005/2008", T, "TAB").Concat({"LinhasPorArquivo=1"}).ToArray())
            S.Iniciar()
            Passar(S)
            ' The pass writes all 100 lines, then hands the buffer on with a CRLF added.
            Assert.Equal(Linhas(101, 200) & vbCrLf, File.ReadAllText(Assert.Single(S.Saidas())))
            Assert.False(File.Exists(Saida(S, "TAB.tmp")))
        End Using
    End Sub

    <Fact>
    Public Sub ProcedureRowsAreWritten()
        Using S As New Servico(Linha(1, "Microsoft SQL Procedure", Procedimento(), "PRC"))
            S.Iniciar()
            Passar(S)
            ' NULL is written as an empty field.
            Assert.Equal("a;7;" & vbCrLf & "b;;" & vbCrLf, File.ReadAllText(Saida(S, "PRC.tmp")))
        End Using
    End Sub

    ''' <summary>Sources added after TCPChaves.xml was written have no key row there yet.</summary>
    <Fact>
    Public Sub NewSourcesWithoutAKeyRowAreCollected()
        Using S As New Servico(Linha(1, "Microsoft SQL 2005/2008", Tabela(2), "TAB"), Linha(2, "Microsoft SQL Procedure", Procedimento(), "PRC"))
            ' The key file has a row only for ID 9, so rows 1 and 2 have none.
            File.WriteAllText(S.Arquivo("TCPChaves.xml"), "<NewDataSet><Chaves><ID>9</ID><MySqlChaveUV>0</MySqlChaveUV><UltimaExecucao>2000-01-01 00:00:00</UltimaExecucao></Chaves></NewDataSet>")
            S.Iniciar()
            Passar(S)
            Assert.Equal(Linhas(101, 102), File.ReadAllText(Saida(S, "TAB.tmp")))
            Assert.True(File.Exists(Saida(S, "PRC.tmp")))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLoginIsLoggedWithNameAndIdTheBufferHandedOnAndTheOtherRowsRun()
        Using S As New Servico(Linha(1, "Microsoft SQL 2005/2008", Tabela(1), "REC").Concat({"DescricaoColeta=Recusado", "MySqlSenha=errada"}).ToArray(),
                               Linha(2, "Microsoft SQL Procedure", Procedimento(), "PRC"))
            File.WriteAllText(Saida(S, "REC.tmp"), "velho;" & vbCrLf)
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            Passar(S)
            ' The log line carries DescricaoColeta, the ID in parentheses, and the server's
            ' message.
            Assert.Contains("Recusado (1) Login failed for user 'tcpin'", Servico.LogDesde(Log))
            ' REC's old buffer is handed on unchanged.
            Assert.Equal("velho;" & vbCrLf, File.ReadAllText(Assert.Single(S.Saidas())))
            Assert.True(File.Exists(Saida(S, "PRC.tmp")))
        End Using
    End Sub

    ''' <summary>One pass of tmrMsSql (every row made due again first if asked), the timer kept from firing.</summary>
    Private Shared Sub Passar(ByVal S As Servico, Optional ByVal Vencer As Boolean = False)
        If Vencer Then
            ' Puts every UltimaExecucao in the in-memory DsChaveUV far in the past.
            For Each Chave As DataRow In CType(S.Campo("DsChaveUV"), DataSet).Tables("Chaves").Rows
                Chave("UltimaExecucao") = "2000-01-01 00:00:00"
            Next
        End If
        ' Off before the handler so the real timer cannot run it at the same time. Off again
        ' after, because the handler can leave the timer enabled.
        CType(S.Campo("tmrMsSql"), Timers.Timer).Enabled = False
        S.Disparar("tmrMsSql_Elapsed")
        CType(S.Campo("tmrMsSql"), Timers.Timer).Enabled = False
    End Sub

    Private Shared Function Linha(ByVal ID As Integer, ByVal Tipo As String, ByVal Tabela As String, ByVal Ident As String) As String()
        ' "host,port" is the SQL Server form of an address with a port.
        Return {"ID=" & ID, "TipoColeta=" & Tipo, "MySqlIP=127.0.0.1," & Environment.GetEnvironmentVariable("TDS_PORT"), "MySqlTabela=" & Tabela,
                "MySqlCampos=id, nome", "MySqlChave=id", "IdentificacaoDeArquivo=" & Ident}
    End Function

    Private Shared Function Saida(ByVal S As Servico, ByVal Nome As String) As String
        Return Path.Combine(S.Pasta, "saida", Nome)
    End Function

    ''' <summary>The lines rows De to Ate of a Tabela give: "101;n101;" and so on.</summary>
    Private Shared Function Linhas(ByVal De As Integer, ByVal Ate As Integer) As String
        ' Count = Ate - De + 1; Linhas(101, 103) gives three lines.
        Return String.Concat(Enumerable.Range(De, Ate - De + 1).Select(Function(i) i & ";n" & i & ";" & vbCrLf))
    End Function

    ''' <summary>A new table (id INT key, nome) with Quantas rows, keys from 101, nome "n" &amp; id.</summary>
    Private Shared Function Tabela(ByVal Quantas As Integer) As String
        Dim Nome As String = "m" & Guid.NewGuid().ToString("N")
        ' CREATE TABLE ... SELECT creates and fills the table in one statement; LIMIT 0 leaves it
        ' empty.
        MySqlTests.Executar("CREATE TABLE " & Nome & " (id INT PRIMARY KEY, nome VARCHAR(40)) SELECT seq AS id, CONCAT('n', seq) AS nome FROM seq_101_to_1000 LIMIT " & Quantas)
        Return Nome
    End Function

    Private Shared Function Procedimento() As String
        Dim Nome As String = "q" & Guid.NewGuid().ToString("N")
        ' Two rows, the second with a NULL y.
        MySqlTests.Executar("CREATE PROCEDURE " & Nome & "() SELECT 'a' AS x, 7 AS y UNION ALL SELECT 'b', NULL")
        Return Nome
    End Function

End Class
