' Polls Microsoft SQL Server sources listed in the "Conf" table of DsTCPIn on a timer, and appends
' their rows as semicolon-separated text to a .tmp file for each source. Table sources are read
' incrementally by a numeric key. Their last downloaded key and last run time are kept per source
' ID in the "Chaves" table of DsChaveUV and saved to TCPChaves.xml. Procedure sources run a stored
' procedure and write its whole result on each run. All query helpers use the shared SqlConn
' field, which the handler rebuilds from the source's connection fields before calling them. After
' each pass the handler sets the timer to the earliest next run and re-enables it.
Imports System.IO
Imports System.IO.File
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Management
Imports System.Xml
Imports System.Web
Imports Newtonsoft.Json

Imports MySql.Data.MySqlClient
Imports System.Data.Odbc


Partial Public Class TCPin
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Handles one tick of tmrMsSql. It processes table sources, then procedure sources, then
    ''' schedules the next tick, and saves the key table in Finally whatever happened before.
    ''' </summary>
    Private Sub tmrMsSql_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)

        ' Declared outside the loops so that the outer Catch can still name the last source being
        ' processed when it logs.
        Dim intID As Integer = 1
        Dim drUV As DataRow
        Dim strNomeColeta As String = ""
        ' Starts as an empty table so the Dispose in Finally has an object even when no batch was
        ' read.
        Dim dtUV As New DataTable
        Dim intUltimoID As Long

        ' This exit happens before the Try, so Finally does not run and the timer is not
        ' re-enabled; the handler stops scheduling itself.
        If Finalizar = True Then MyBase.Finalize() : Exit Sub
        Try
            ' The flag file acts as an off switch. Deleting it before stopping means the next
            ' start is not stopped again. The Exit Sub is inside the Try, so Finally still saves
            ' the keys.
            If File.Exists(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") = True Then
                File.Delete(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF")
                Me.Stop()
                Exit Sub
            End If

            ' Columns added by name alone are String-typed, so keys and dates are stored as text
            ' and converted each time they are compared or added to.
            If DsChaveUV.Tables.Contains("Chaves") = False Then
                DsChaveUV.Tables.Add("Chaves")
                DsChaveUV.Tables("Chaves").Columns.Add("ID")
                DsChaveUV.Tables("Chaves").Columns.Add("MySqlChaveUV")
                DsChaveUV.Tables("Chaves").Columns.Add("UltimaExecucao")

            End If

            ' The match is on the exact TipoColeta text, so a source with any other spelling is
            ' skipped by this loop.
            For Each drTcpIn As DataRow In DsTCPIn.Tables("Conf").Select("TipoColeta = 'Microsoft SQL 2005/2008'")
                Try
                    intID = drTcpIn.Item("ID")
                    strNomeColeta = drTcpIn.Item("DescricaoColeta")
                    'Cria no XML de Chaves caso não exista
                    'Verifica quais arquivos estão com intervalo a executar.
                    Dim enCodColeta As Encoding = EncodingColeta(drTcpIn.Item("Encoding"))
                    ' Taking (0) needs a Chaves row for this ID; a new source gets one here.
                    If DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'").Length = 0 Then DsChaveUV.Tables("Chaves").Rows.Add(drTcpIn.Item("ID"), drTcpIn.Item("MySqlChaveUV"), drTcpIn.Item("UltimaExecucao"))
                    drUV = DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'")(0)

                    ' AndAlso binds tighter than Or, so this reads as (a date and its interval
                    ' exceeded) or not a date. A blank or unparsable UltimaExecucao makes the
                    ' source run at once.
                    If IsDate(drUV("UltimaExecucao")) AndAlso IntervaloExcedido(drTcpIn.Item("Intervalo"), drUV("UltimaExecucao")) = True Or Not IsDate(drUV("UltimaExecucao")) Then
                        ' The run is stamped before any query, so a failure further down still
                        ' counts as a run and the source waits a full interval.
                        drUV("UltimaExecucao") = Date.Now
                        If blnFullLog Then CriarEventoDeLog(New Exception(drTcpIn.Item("DescricaoColeta") & " - " & _
                                                                         drTcpIn.Item("TipoColeta") & _
                                                                         " última Leitura: " & drTcpIn.Item("UltimaExecucao").ToString))
                        With drTcpIn
                            Dim strServer As String = IIf(IsDBNull(.Item("MySqlIP")), "", .Item("MySqlIP"))
                            Dim strPorta As String = IIf(IsDBNull(.Item("MySqlPorta")), "", .Item("MySqlPorta"))
                            Dim strUser As String = IIf(IsDBNull(.Item("MySqlUsuario")), "", .Item("MySqlUsuario"))
                            Dim strPass As String = IIf(IsDBNull(.Item("MySqlSenha")), "", .Item("MySqlSenha"))
                            Dim strDB As String = IIf(IsDBNull(.Item("MySqlBanco")), "", .Item("MySqlBanco"))
                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & "IP: " & strServer & " Usuário: " & strUser & " Banco: " & strDB))

                            ' SqlConn is shared by RetornaMinMSSql, RetornaMaxMSSql and
                            ' RetornaTabelaMSSql, so it must be replaced here for each source
                            ' before they are called.
                            SqlConn = New SqlClient.SqlConnection("Data Source=" & strServer & ";" _
                              & "Initial Catalog=" & strDB & ";" _
                              & "User ID=" & strUser & ";" _
                              & "Password=" & strPass & ";" _
                               & "Connection Timeout=30" _
                              )


                        End With

                        'Grava no Arquivo XML as informações
                        If DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'").Length = 0 Then
                            Dim drNovaChaveUV As DataRow = DsChaveUV.Tables("Chaves").NewRow()
                            drNovaChaveUV.Item("ID") = drTcpIn.Item("ID")
                            drNovaChaveUV.Item("MySqlChaveUV") = drTcpIn.Item("MySqlChaveUV")
                            drNovaChaveUV.Item("UltimaExecucao") = drTcpIn.Item("UltimaExecucao")
                            DsChaveUV.Tables("Chaves").Rows.Add(drNovaChaveUV)
                            drUV = DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'")(0)

                        Else
                            ' Fetches the same Chaves row again, so the logged key is the one
                            ' stored for this ID.
                            drUV = DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'")(0)
                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & vbTab & "Ultima Chave: " & drUV.Item("MySqlChaveUV").ToString))

                        End If


                        'Inicia a geração do arquivo. 
                        If drUV.Item("MySqlChaveUV") = 0 Then
                            If blnFullLog Then CriarEventoDeLog(New Exception("Retorna o Mínimo ID da tabela"))
                            ' A stored key of 0 means nothing has been downloaded yet. Seeding
                            ' with MIN-1 makes the first range start on the table's first key: MIN
                            ' 500 stores 499, and the first fetch begins at 500.
                            drUV.Item("MySqlChaveUV") = RetornaMinMSSql(drTcpIn.Item("MySqlTabela"), drTcpIn.Item("MySqlChave"))
                        End If


                        If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & vbTab & "Intervalo : " & drTcpIn.Item("Intervalo") & " Ultima Execução: " & drTcpIn.Item("UltimaExecucao")))

                        ' This stamps the Conf row in DsTCPIn as well, separately from the Chaves
                        ' row stamped earlier.
                        drTcpIn.Item("UltimaExecucao") = Date.Now
                        If blnFullLog Then CriarEventoDeLog(New Exception("Iniciando coleta " & drTcpIn.Item("DescricaoColeta") & " - " & _
                                                                         drTcpIn.Item("TipoColeta") & " última Leitura: " & drTcpIn.Item("UltimaExecucao").ToString))


                        ' MAX is read once per run. Rows inserted after this point are picked up
                        ' on a later run.
                        intUltimoID = RetornaMaxMSSql(drTcpIn.Item("MySqlTabela"), drTcpIn.Item("MySqlChave"))
                        If blnFullLog Then CriarEventoDeLog(New Exception("Chave Atual " & intUltimoID.ToString & " - Última Baixada: " & drUV.Item("MySqlChaveUV").ToString))

                        ' Example: stored key 499 and MAX 750 gives 750 >= 500, so a fetch
                        ' happens. If MAX equals the stored key, there are no new rows and nothing
                        ' is written.
                        If intUltimoID >= drUV.Item("MySqlChaveUV") + 1 Then


                            ' This snapshot of MAX fixes the upper bound for every pass of the
                            ' loop below.
                            Dim intUltimoIDAtual As Long = intUltimoID
                            Try
                                'Cria o arquivo
                                '------------------------------
                                Dim sbArquivoLinha As New StringBuilder
                                ' The counter starts at 1 and is incremented before the test, so
                                ' at most nine passes can run (values 2 through 10).
                                Dim intContador As Int16 = 1

                                'Até o Último ID conhecido criar as linhas e incrementa o último ID
                                While drUV.Item("MySqlChaveUV") + 1 <= intUltimoIDAtual

                                    intContador = intContador + 1
                                    If intContador > 10 Then Exit While
                                    ' Each pass ends by setting the key to intUltimoID, which
                                    ' equals the snapshot, so the loop condition fails after one
                                    ' pass. Key 499 with snapshot 750 gives one pass over
                                    ' 500..750, and the key becomes 750.
                                    intUltimoID = intUltimoIDAtual
                                    'Seleciona os próximos registros até o último.
                                    'Caso exista mais registros o próximo será executado no próximo ciclo
                                    If blnFullLog Then CriarEventoDeLog(New Exception("Consulta Tabela " & drTcpIn.Item("DescricaoColeta") & " - " & _
                                                                        drTcpIn.Item("TipoColeta") & _
                                                                        " última Leitura: " & drTcpIn.Item("UltimaExecucao").ToString & _
                                                                        " Campo:" & drTcpIn.Item("MySqlChave") & " Chave: " & _
                                                                        drUV.Item("MySqlChaveUV")))
                                    sbArquivoLinha = New StringBuilder
                                    ' Both ends of the range are included, and at most 100000 rows
                                    ' come back, in key order.
                                    dtUV = RetornaTabelaMSSql(drTcpIn.Item("MySqlTabela"), drTcpIn.Item("MySqlCampos"), drTcpIn.Item("MySqlChave"), drUV.Item("MySqlChaveUV") + 1, intUltimoID, 100000)


                                    'Percorre a tabela de Alarmes
                                    If drTcpIn.Item("FiltrarArquivos") = False Then
                                        For Each drUv2 As DataRow In dtUV.Rows
                                            For Each dtcUv As DataColumn In dtUV.Columns
                                                ' Every field, the last one included, is followed by
                                                ' ';', and a null field writes only ';'. A row (7,
                                                ' null, A) becomes "7;;A;" followed by CRLF.
                                                sbArquivoLinha.Append(IIf(IsDBNull(drUv2.Item(dtcUv.ColumnName)), ";", drUv2.Item(dtcUv.ColumnName) & ";"))
                                            Next
                                            sbArquivoLinha.Append(vbCrLf)
                                        Next
                                    Else
                                        ' Filtering happens in memory after the fetch, so rows
                                        ' that match no filter are still covered when the key
                                        ' advances and are never written. Each piece between "|"
                                        ' is its own Select, appended in filter order, so a row
                                        ' matching two pieces is written twice.
                                        For Each strFiltro As String In drTcpIn.Item("FiltrarArquivosValores").ToString.Split("|")

                                            Dim strFiltrar As String
                                            ' A piece containing "%" always takes the Like branch,
                                            ' even when it starts with "Not ". "AL%|Not B|C"
                                            ' becomes Like 'AL%', Not Like 'B' and = 'C' on
                                            ' FiltrarArquivosColuna.
                                            If strFiltro.Contains("%") Then
                                                strFiltrar = drTcpIn.Item("FiltrarArquivosColuna").ToString & " Like '" & strFiltro & "'"
                                            ElseIf strFiltro.Contains("Not ") Then
                                                strFiltrar = drTcpIn.Item("FiltrarArquivosColuna").ToString & " Not Like '" & strFiltro.Replace("Not ", "") & "'"
                                            Else
                                                strFiltrar = drTcpIn.Item("FiltrarArquivosColuna").ToString & " = '" & strFiltro & "'"
                                            End If

                                            For Each drUv2 As DataRow In dtUV.Select(strFiltrar)
                                                For Each dtcUv As DataColumn In dtUV.Columns
                                                    sbArquivoLinha.Append(IIf(IsDBNull(drUv2.Item(dtcUv.ColumnName)), ";", drUv2.Item(dtcUv.ColumnName) & ";"))
                                                Next
                                                sbArquivoLinha.Append(vbCrLf)
                                            Next
                                        Next
                                    End If

                                    ' The path is Destino with a trailing backslash ensured, then
                                    ' IdentificacaoDeArquivo plus ".tmp". For example, "out" and
                                    ' "CP1" give "out\CP1.tmp".
                                    Dim strArquivoDestino As String = drTcpIn.Item("Destino")

                                    If Not strArquivoDestino.Trim.EndsWith("\") Then strArquivoDestino = strArquivoDestino.Trim & "\"
                                    strArquivoDestino = strArquivoDestino + (drTcpIn.Item("IdentificacaoDeArquivo") & ".tmp")

                                    If File.Exists(strArquivoDestino) = True Then
                                        ' Appends with the encoding configured for this source, so
                                        ' every batch in one file shares that encoding.
                                        File.AppendAllText(strArquivoDestino, sbArquivoLinha.ToString, enCodColeta)
                                    Else
                                        File.CreateText(strArquivoDestino).Close()
                                        File.AppendAllText(strArquivoDestino, sbArquivoLinha.ToString, enCodColeta)
                                    End If

                                    If Not IsDBNull(drTcpIn.Item("LinhasPorArquivo")) Then
                                        If Not (IsNumeric(drTcpIn.Item("LinhasPorArquivo"))) Then
                                            ' A non-numeric value is replaced with 1 in the Conf
                                            ' row itself. DBNull is left unchanged.
                                            drTcpIn.Item("LinhasPorArquivo") = 1
                                        End If
                                    End If

                                    ' The limit is a byte size, LinhasPorArquivo × 1000, checked
                                    ' against the .tmp file after the append. A value of 50 hands
                                    ' the file over once it passes 50000 bytes.
                                    If New FileInfo(strArquivoDestino).Length > CLng(drTcpIn.Item("LinhasPorArquivo")) * 1000 Then
                                        ' The hand-over happens only when the buffer's last
                                        ' character is CR, LF or form feed, meaning the last row
                                        ' written is complete. Rows end in CRLF, so this holds
                                        ' whenever the batch produced output.
                                        If New String(sbArquivoLinha.ToString.ToCharArray(sbArquivoLinha.ToString.Length - 1, 1)) = vbCr Or _
                                        New String(sbArquivoLinha.ToString.ToCharArray(sbArquivoLinha.ToString.Length - 1, 1)) = vbLf Or _
                                        New String(sbArquivoLinha.ToString.ToCharArray(sbArquivoLinha.ToString.Length - 1, 1)) = vbFormFeed Then
                                            ' Gravar o Buffer como Arquivo de acordo com o layout RPA-001
                                            File.AppendAllText(strArquivoDestino, vbCrLf, enCodColeta)

                                            GravaArquivosBuffer(drTcpIn)
                                        End If
                                    End If

                                    ' The key advances only after the batch is on disk. If
                                    ' anything above throws, the key stays put and the same range
                                    ' is fetched again on the next run.
                                    drUV.Item("MySqlChaveUV") = intUltimoID
                                    '------------------------------
                                End While
                            Catch ex As Exception
                                ' On a failed pass, GravaArquivosBuffer is still called with this
                                ' source's row before the error is logged.
                                GravaArquivosBuffer(drTcpIn)
                                CriarEventoDeLog(New Exception(strNomeColeta & " (" & intID.ToString & ") " & ex.Message, ex))
                            End Try
                        End If
                    End If
                    ' For "Horário" sources, the stored time becomes today's date followed by the
                    ' configured Horario text, so the saved value is the scheduled time rather
                    ' than the moment the run happened.
                    If drTcpIn.Item("Intervalo") = "Horário" Then
                        drUV.Item("UltimaExecucao") = (Date.Now.ToString("yyyy-MM-dd") & " ") & drTcpIn.Item("Horario")
                    End If

                Catch ex As Exception
                    ' A failure is confined to this source; the loop goes on with the next one.
                    ' GC.Collect runs after every source.
                    CriarEventoDeLog(New Exception(strNomeColeta & " (" & intID.ToString & ") " & ex.Message, ex))
                    GravaArquivosBuffer(drTcpIn)
                Finally
                    GC.Collect()
                End Try
            Next



            'Stored Procedure MSSql
            For Each drTcpIn As DataRow In DsTCPIn.Tables("Conf").Select("TipoColeta = 'Microsoft SQL Procedure'")
                Try
                    intID = drTcpIn.Item("ID")
                    strNomeColeta = drTcpIn.Item("DescricaoColeta")
                    Dim enCodColeta As Encoding = EncodingColeta(drTcpIn.Item("Encoding"))
                    If DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'").Length = 0 Then DsChaveUV.Tables("Chaves").Rows.Add(drTcpIn.Item("ID"), drTcpIn.Item("MySqlChaveUV"), drTcpIn.Item("UltimaExecucao"))
                    drUV = DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'")(0)
                    ' Unlike the table loop, there is no IsDate guard here; the stored value goes
                    ' straight to IntervaloExcedido.
                    If IntervaloExcedido(drTcpIn.Item("Intervalo"), drUV("UltimaExecucao")) = True Then


                        drUV("UltimaExecucao") = Date.Now
                        If blnFullLog Then CriarEventoDeLog(New Exception(drTcpIn.Item("DescricaoColeta") & " - " & _
                                                             drTcpIn.Item("TipoColeta") & _
                                                             " última Leitura: " & drTcpIn.Item("UltimaExecucao").ToString))


                        With drTcpIn
                            Dim strServer As String = IIf(IsDBNull(.Item("MySqlIP")), "", .Item("MySqlIP"))
                            Dim strPorta As String = IIf(IsDBNull(.Item("MySqlPorta")), "", .Item("MySqlPorta"))
                            Dim strUser As String = IIf(IsDBNull(.Item("MySqlUsuario")), "", .Item("MySqlUsuario"))
                            Dim strPass As String = IIf(IsDBNull(.Item("MySqlSenha")), "", .Item("MySqlSenha"))
                            Dim strDB As String = IIf(IsDBNull(.Item("MySqlBanco")), "", .Item("MySqlBanco"))


                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & "IP: " & strServer & " Usuário: " & strUser & " Banco: " & strDB))

                            SqlConn = New SqlClient.SqlConnection("Data Source=" & strServer & ";" _
                              & "Initial Catalog=" & strDB & ";" _
                              & "User ID=" & strUser & ";" _
                              & "Password=" & strPass & ";" _
                               & "Connection Timeout=30" _
                              )

                        End With

                        If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & vbTab & "Intervalo : " & drTcpIn.Item("Intervalo") & " Ultima Execução: " & drTcpIn.Item("UltimaExecucao")))
                        ' This stamps the Conf row as well as the Chaves row stamped earlier.
                        drTcpIn.Item("UltimaExecucao") = Date.Now

                        Try
                            Dim sbArquivoLinha As New StringBuilder

                            ' Only the procedure name is used, so the full result set is appended
                            ' on each run and the stored MySqlChaveUV of these sources never
                            ' changes.
                            dtUV = RetornaProcedureMSSql(drTcpIn.Item("MySqlTabela"), drTcpIn.Item("MySqlCampos"), drTcpIn.Item("MySqlChave"), drUV.Item("MySqlChaveUV") + 1, intUltimoID)

                            'Percorre a tabela de Alarmes
                            For Each drUv2 As DataRow In dtUV.Rows
                                For Each dtcUv As DataColumn In dtUV.Columns
                                    ' IsDBNull on a String is False, so every field takes the
                                    ' second branch. DBNull.ToString gives an empty string, so a
                                    ' null field still writes just ';'.
                                    sbArquivoLinha.Append(IIf(IsDBNull(drUv2.Item(dtcUv.ColumnName).ToString), ";", drUv2.Item(dtcUv.ColumnName).ToString & ";"))

                                Next
                                sbArquivoLinha.Append(vbCrLf)
                            Next

                            Dim strArquivoDestino As String = drTcpIn.Item("Destino")
                            If Not strArquivoDestino.Trim.EndsWith("\") Then strArquivoDestino = strArquivoDestino.Trim & "\"
                            strArquivoDestino = strArquivoDestino + (drTcpIn.Item("IdentificacaoDeArquivo") & ".tmp")

                            If File.Exists(strArquivoDestino) = True Then
                                File.AppendAllText(strArquivoDestino, sbArquivoLinha.ToString, enCodColeta)
                            Else
                                File.CreateText(strArquivoDestino).Close()
                                File.AppendAllText(strArquivoDestino, sbArquivoLinha.ToString, enCodColeta)
                            End If

                            If Not IsDBNull(drTcpIn.Item("LinhasPorArquivo")) Then
                                If Not (IsNumeric(drTcpIn.Item("LinhasPorArquivo"))) Then
                                    drTcpIn.Item("LinhasPorArquivo") = 1
                                End If
                            End If

                            ' This uses the same byte limit as table sources: LinhasPorArquivo ×
                            ' 1000 bytes of the .tmp file.
                            If New FileInfo(strArquivoDestino).Length > CLng(drTcpIn.Item("LinhasPorArquivo")) * 1000 Then
                                If New String(sbArquivoLinha.ToString.ToCharArray(sbArquivoLinha.ToString.Length - 1, 1)) = vbCr Or _
                                New String(sbArquivoLinha.ToString.ToCharArray(sbArquivoLinha.ToString.Length - 1, 1)) = vbLf Or _
                                New String(sbArquivoLinha.ToString.ToCharArray(sbArquivoLinha.ToString.Length - 1, 1)) = vbFormFeed Then
                                    ' Gravar o Buffer como Arquivo de acordo com o layout RPA-001
                                    File.AppendAllText(strArquivoDestino, vbCrLf, enCodColeta)
                                    GravaArquivosBuffer(drTcpIn)


                                End If
                            End If

                        Catch ex As Exception
                            GravaArquivosBuffer(drTcpIn)
                            CriarEventoDeLog(New Exception(strNomeColeta & " (" & intID.ToString & ") " & ex.Message, ex))
                        End Try
                    End If
                    If drTcpIn.Item("Intervalo") = "Horário" Then
                        drUV.Item("UltimaExecucao") = (Date.Now.ToString("yyyy-MM-dd") & " ") & drTcpIn.Item("Horario")
                    End If

                Catch ex As Exception
                    CriarEventoDeLog(New Exception(strNomeColeta & " (" & intID.ToString & ") " & ex.Message, ex))
                    GravaArquivosBuffer(drTcpIn)
                Finally
                    GC.Collect()
                End Try
            Next


            'Descobre o próximo horário de execução
            Dim datProximoHorario As New DateTime
            ' Picks the earliest next run over both kinds of source. Each lookup takes (0), which
            ' relies on the Chaves rows the loops above created.
            For Each drTcpIn As DataRow In DsTCPIn.Tables("Conf").Select("TipoColeta = 'Microsoft SQL 2005/2008' Or TipoColeta = 'Microsoft SQL Procedure'")
                drUV = DsChaveUV.Tables("Chaves").Select("ID = '" & drTcpIn.Item("ID") & "'")(0)
                ' A DateTime compared with Nothing is compared with DateTime.MinValue, which here
                ' means no candidate has been taken yet.
                If datProximoHorario = Nothing Then
                    datProximoHorario = ProximoHorario(drTcpIn.Item("Intervalo"), drUV("UltimaExecucao"), drTcpIn.Item("Horario"))
                ElseIf datProximoHorario >= ProximoHorario(drTcpIn.Item("Intervalo"), drUV("UltimaExecucao"), drTcpIn.Item("Horario")) Then
                    datProximoHorario = ProximoHorario(drTcpIn.Item("Intervalo"), drUV("UltimaExecucao"), drTcpIn.Item("Horario"))
                End If
            Next

            ' Example: an earliest run 90 seconds away gives an interval of 90000 ms. A time
            ' already past, or no sources at all, gives a retry after 3000 ms.
            If DateDiff(DateInterval.Second, Date.Now, datProximoHorario) > 0 Then
                tmrMsSql.Interval = DateDiff(DateInterval.Second, Date.Now, datProximoHorario) * 1000
            Else
                tmrMsSql.Interval = 3000
            End If
        Catch ex As Exception
            ' This uses the Conf row at index intInstanciaMSSql, not the source that was being
            ' processed when the error occurred.
            GravaArquivosBuffer(DsTCPIn.Tables("Conf").Rows(intInstanciaMSSql))
            CriarEventoDeLog(New Exception(strNomeColeta & " (" & intID.ToString & ") " & ex.Message, ex))
        Finally
            ' TCPChaves.xml is rewritten only when the key table has changed.
            If DsChaveUV.HasChanges Then
                Try
                    Try
                        ' Up to six lines are read. The backup copy is made only if the current
                        ' file has more than five lines, so a nearly empty file does not overwrite
                        ' the backup. Read errors are ignored so they cannot block the save.
                        Dim fiStream As New StreamReader(PastaDeArquivosDeConfiguracao & "\TCPChaves.xml", System.Text.Encoding.Default)
                        Dim intConta As Integer = 0
                        Dim strLinha As String = fiStream.ReadLine
                        While Not strLinha Is Nothing
                            intConta = intConta + 1
                            strLinha = fiStream.ReadLine
                            If intConta > 5 Then strLinha = Nothing
                        End While
                        fiStream.Close()
                        If intConta > 5 Then File.Copy(PastaDeArquivosDeConfiguracao & "\TCPChaves.xml", PastaDeArquivosDeConfiguracao & "\TCPChaves_bkp_tmp.xml", True)
                    Catch ex As Exception

                    End Try
                    ' The lock is held on DsChaveUV while it is serialized, so other code locking
                    ' the same object waits until the write ends.
                    SyncLock DsChaveUV
                        DsChaveUV.WriteXml(PastaDeArquivosDeConfiguracao & "\TCPChaves.xml")
                    End SyncLock
                Catch ex As Exception
                    CriarEventoDeLog(New Exception(strNomeColeta & " (" & intID.ToString & ") " & ex.Message, ex))

                End Try
            End If
            ' Releases the last batch table before the collection.
            dtUV.Dispose()
            dtUV = Nothing
            GC.Collect()
            ' Re-enabling in Finally keeps ticks coming after errors and uses the interval set
            ' above; if no interval was set, the previous one is kept.
            tmrMsSql.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' The key just before the table's first row, MIN(key) - 1; 0 for an empty table.
    ''' </summary>
    Private Function RetornaMinMSSql(ByVal MySqlTabela As String, ByVal MySqlChave As String) As Long
        ' Subtracting 1 on the server means the caller's key + 1 lands on the first row. MIN 1
        ' gives 0, which keeps the "not started" value, so seeding repeats on the next run.
        Dim Resultado As DataTable = Consulta(New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand("SELECT MIN(" & MySqlChave & ") - 1 FROM " & MySqlTabela, SqlConn)))
        ' MIN of an empty table is NULL, which becomes 0 here, so the stored key stays at its "not
        ' started" value.
        Return IIf(IsDBNull(Resultado.Rows(0)(0)), 0, Resultado.Rows(0)(0))
    End Function

    ''' <summary>
    ''' MAX(key); 0 for an empty table.
    ''' </summary>
    Private Function RetornaMaxMSSql(ByVal MySqlTabela As String, ByVal MySqlChave As String) As Long
        ' Runs on the SqlConn the caller has just set for this source.
        Dim Resultado As DataTable = Consulta(New SqlClient.SqlDataAdapter(New SqlClient.SqlCommand("SELECT MAX(" & MySqlChave & ") FROM " & MySqlTabela, SqlConn)))
        ' For an empty table, MAX is NULL and the result is 0, so the caller's ≥ key + 1 test
        ' fails and nothing is fetched.
        Return IIf(IsDBNull(Resultado.Rows(0)(0)), 0, Resultado.Rows(0)(0))
    End Function

    ''' <summary>
    ''' TOP (qtde) of the configured fields of the rows whose key is from de to ate, in key order.
    ''' </summary>
    Private Function RetornaTabelaMSSql(ByVal MySqlTabela As String, ByVal MySqlCampos As String, ByVal MySqlChave As String, ByVal de As Long, ByVal ate As Long, ByVal qtde As Integer) As DataTable
        ' The table, field list and key column are inserted as text from the configuration; only
        ' the row count and the range bounds are passed as parameters. BETWEEN includes both
        ' bounds.
        Dim Comando As New SqlClient.SqlCommand("SELECT TOP (@qtde) " & MySqlCampos & " FROM " & MySqlTabela & " WHERE " & MySqlChave & " BETWEEN @de AND @ate ORDER BY " & MySqlChave, SqlConn)
        Comando.Parameters.AddWithValue("@qtde", qtde)
        Comando.Parameters.AddWithValue("@de", de)
        Comando.Parameters.AddWithValue("@ate", ate)
        Return Consulta(New SqlClient.SqlDataAdapter(Comando))
    End Function

    ''' <summary>
    ''' The result of the stored procedure named in MySqlTabela, called with no arguments.
    ''' </summary>
    Private Function RetornaProcedureMSSql(ByVal MySqlTabela As String, ByVal MySqlCampos As String, ByVal MySqlChave As String, ByVal de As Long, ByVal ate As Long) As DataTable
        ' MySqlTabela holds the procedure name. The field list, key and range arguments are not
        ' used, and nothing is passed to the procedure.
        Dim Comando As New SqlClient.SqlCommand(MySqlTabela, SqlConn)
        Comando.CommandType = CommandType.StoredProcedure
        Return Consulta(New SqlClient.SqlDataAdapter(Comando))
    End Function
End Class
