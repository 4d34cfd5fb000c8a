' Reads new rows from MySQL sources listed in the Conf table on a timer. Each source's rows are
' appended as semicolon-separated lines to its own .tmp file, which is handed to
' GravaArquivosBuffer once it passes a size limit. Table sources are read by a numeric key range,
' and stored-procedure sources by a procedure call. Per-source progress (last key read and last
' run time) lives in the Chaves table of DsChaveUV, which is saved to TCPChaves.xml whenever it
' changes. Each source assigns a new MySqlConnection to the shared field mSqlConn, so that field
' must be set before RetornaMax, RetornaTabela or RetornaProcedureMySql run through Consulta.
Imports System.Threading
Imports System.IO
Imports System.Xml

Imports System.Text
Imports MySql
Imports MySql.Data.MySqlClient
Imports System.ServiceProcess
Imports System.Management


Partial Public Class TCPin
    Inherits System.ServiceProcess.ServiceBase

#Region "Eventos do timers"

    ''' <summary>
    ''' One collection pass. The Finally block re-arms the timer as one-shot, so passes never
    ''' overlap. The two early exits below sit before the Try, so they skip that Finally and leave
    ''' the timer as it was.
    ''' </summary>
    Private Sub tmrMySql_Elapsed(sender As System.Object, e As System.Timers.ElapsedEventArgs) Handles tmrMySql.Elapsed
        Dim TabelaLeitura As String = ""
        ' Created up front so the Dispose in Finally always has an object, even when no source
        ' reads anything in this pass.
        Dim mdtbLeitura As New DataTable

        If Finalizar = True Then
            MyBase.Finalize()
            Exit Sub
        End If

        ' The marker file is deleted before stopping, so the next service start is not stopped
        ' straight away by the same file.
        If File.Exists(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") Then
            File.Delete(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF")
            Me.Stop()
            Exit Sub
        End If


        Try
            Dim mProximoHorario As New Date
            Dim mUltimaChave As Long
            Dim mdrwLeitura As DataRow
            Dim mEncoding As System.Text.Encoding

            ' Table sources. Each row has its own Try, so a failure in one source is logged and
            ' the loop moves on to the next.
            For Each mdrwConfiguracao As DataRow In DsTCPIn.Tables("Conf").Select("TipoColeta = 'MYSQL'")
                Try

                    TabelaLeitura = mdrwConfiguracao("DescricaoColeta")

                    mEncoding = EncodingColeta(mdrwConfiguracao("Encoding"))


                    ' The first time a source ID is seen, its progress row is seeded from the
                    ' configuration's MySqlChaveUV and UltimaExecucao. After that only the Chaves
                    ' row is used, so later edits to those configuration values do not reset
                    ' progress.
                    If DsChaveUV.Tables("Chaves").Select("ID = '" & mdrwConfiguracao("ID") & "'").Length = 0 Then
                        Dim mnewrow As DataRow
                        'Insere a linha na tabela de historico
                        mnewrow = DsChaveUV.Tables("Chaves").NewRow

                        mnewrow("ID") = mdrwConfiguracao("ID")
                        mnewrow("MySqlChaveUV") = mdrwConfiguracao("MySqlChaveUV")
                        mnewrow("UltimaExecucao") = mdrwConfiguracao("UltimaExecucao")
                        DsChaveUV.Tables("Chaves").Rows.Add(mnewrow)
                    End If

                    ' Cannot be empty, because the block above has just inserted the row if it was
                    ' missing.
                    Dim mrowChaveUV As DataRow = DsChaveUV.Tables("Chaves").Select("ID = '" & mdrwConfiguracao("ID") & "'")(0)

                    ' Runs when the last run time is not a date (for example DBNull on a fresh
                    ' row) or when IntervaloExcedido reports that the interval has passed. The run
                    ' time is stamped before reading, so a failed read still waits a full interval
                    ' before it is tried again.
                    If IsDate(mrowChaveUV("UltimaExecucao")) = False OrElse IntervaloExcedido(mdrwConfiguracao("Intervalo"), mrowChaveUV("UltimaExecucao")) = True OrElse IsDate(mrowChaveUV("UltimaExecucao")) = False Then
                        mrowChaveUV("UltimaExecucao") = Date.Now
                        TabelaLeitura = mdrwConfiguracao("DescricaoColeta")
                        Try
                            Dim mMySqlIP, mMySqlPorta, mMySqlUsuario, mMySqlSenha, mMySqlBanco As String
                            With mdrwConfiguracao
                                ' DBNull settings become empty strings, which leave an empty value
                                ' in the connection string, for example "Port=;".
                                mMySqlIP = IIf(IsDBNull(.Item("MySqlIP")) = True, "", .Item("MySqlIP"))
                                mMySqlPorta = IIf(IsDBNull(.Item("MySqlPorta")) = True, "", .Item("MySqlPorta"))
                                mMySqlUsuario = IIf(IsDBNull(.Item("MySqlUsuario")) = True, "", .Item("MySqlUsuario"))
                                mMySqlSenha = IIf(IsDBNull(.Item("MySqlSenha")) = True, "", .Item("MySqlSenha"))
                                mMySqlBanco = IIf(IsDBNull(.Item("MySqlBanco")) = True, "", .Item("MySqlBanco"))
                            End With

                            ' Stored in the shared field that RetornaMax and RetornaTabela read.
                            ' It is never opened here, because DataAdapter.Fill opens a closed
                            ' connection itself.
                            mSqlConn = New MySqlConnection("Server=" & mMySqlIP & ";Port=" & mMySqlPorta & ";Database=" & mMySqlBanco & ";Uid=" & mMySqlUsuario & ";Pwd=" & mMySqlSenha & ";Allow Zero Datetime=true;Connect Timeout=60")

                            ' A missing key counts as 0, so the first read starts at key 1.
                            If IsDBNull(mrowChaveUV("MySqlChaveUV")) Then
                                mrowChaveUV("MySqlChaveUV") = 0
                            End If
                            ' Verbose trace lines are passed to CriarEventoDeLog as Exception
                            ' objects, and only when blnFullLog is set.
                            If blnFullLog Then CriarEventoDeLog(New Exception(mdrwConfiguracao("DescricaoColeta") & " - " & mdrwConfiguracao("TipoColeta") & " última Leitura: " & mdrwConfiguracao("UltimaExecucao").ToString))
                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & "IP: " & mMySqlIP & " Usuário: " & mMySqlUsuario & " Banco: " & mMySqlBanco))

                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & vbTab & "Ultima Chave: " & mrowChaveUV("MySqlChaveUV").ToString))
                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & vbTab & "Intervalo : " & mdrwConfiguracao("Intervalo") & " Ultima Execução: " & mdrwConfiguracao("UltimaExecucao")))

                            mUltimaChave = RetornaMax(mdrwConfiguracao("MySqlTabela"), mdrwConfiguracao("MySqlChave"))

                            ' Reads only when the table's maximum key is above the stored key. If
                            ' the maximum is equal or lower, nothing is read and the stored key
                            ' stays as it is.
                            If mUltimaChave > mrowChaveUV("MySqlChaveUV") Then
                                Try

                                    Dim strArquivoTMPColeta As String = ""

                                    Dim strTMP = New StringBuilder()

                                    If blnFullLog Then CriarEventoDeLog(New Exception("Iniciando coleta " & mdrwConfiguracao("DescricaoColeta") & " - " & mdrwConfiguracao("TipoColeta") & " última Leitura: " & mdrwConfiguracao("UltimaExecucao").ToString))

                                    ' The range starts one past the stored key and ends at the
                                    ' value from RetornaMax. For example, a stored key of 100 and
                                    ' mUltimaChave of 250 passes 101 and 250.
                                    mdtbLeitura = RetornaTabela(mdrwConfiguracao("MySqlCampos"), mdrwConfiguracao("MySqlTabela"), mdrwConfiguracao("MySqlChave"), mrowChaveUV("MySqlChaveUV") + 1, mUltimaChave)


                                    ' Without filtering, every row read is written. Each field is
                                    ' followed by ";", so a row with values 7, "x" and DBNull
                                    ' becomes "7;x;;" and then a line break.
                                    If mdrwConfiguracao("FiltrarArquivos") = False Then

                                        For Each mrow As DataRow In mdtbLeitura.Rows

                                            For Each mColumn As DataColumn In mdtbLeitura.Columns
                                                Try
                                                    ' IIf evaluates both branches. If a value cannot be
                                                    ' joined with ";", the Catch writes an empty field,
                                                    ' so the column count per line is kept.
                                                    strTMP.Append(IIf(IsDBNull(mrow.Item(mColumn.ColumnName)), ";", mrow.Item(mColumn.ColumnName) & ";"))
                                                Catch ex As Exception
                                                    strTMP.Append(";")
                                                End Try

                                            Next
                                            strTMP.Append(vbNewLine)

                                        Next

                                    Else
                                        ' Each "|"-separated value becomes a DataTable.Select
                                        ' filter over the rows already read. The checks run in
                                        ' order: a value containing % becomes Like, even if it
                                        ' also contains "Not ". Otherwise a value containing "Not
                                        ' " becomes Not Like with "Not " removed, and anything
                                        ' else becomes an equality test. A row that matches
                                        ' several values is written once per match.
                                        For Each mValorParaFiltro As String In mdrwConfiguracao("FiltrarArquivosValores").ToString.Split("|")
                                            Dim strWhere As String

                                            If mValorParaFiltro.Contains("%") Then
                                                strWhere = mdrwConfiguracao("FiltrarArquivosColuna").ToString & " Like '" & mValorParaFiltro & "'"
                                            Else
                                                If mValorParaFiltro.Contains("Not ") Then
                                                    strWhere = mdrwConfiguracao("FiltrarArquivosColuna").ToString & " Not Like '" & mValorParaFiltro.Replace("Not ", "") & "'"
                                                Else
                                                    strWhere = mdrwConfiguracao("FiltrarArquivosColuna").ToString & " = '" & mValorParaFiltro & "'"
                                                End If
                                            End If

                                            For Each mrow As DataRow In mdtbLeitura.Select(strWhere)

                                                For Each mColumn As DataColumn In mdtbLeitura.Columns
                                                    Try
                                                        strTMP.Append(IIf(IsDBNull(mrow.Item(mColumn.ColumnName)), ";", mrow.Item(mColumn.ColumnName) & ";"))

                                                    Catch ex As Exception
                                                        strTMP.Append(";")
                                                    End Try

                                                Next
                                                strTMP.Append(vbNewLine)

                                            Next
                                        Next
                                    End If

                                    ' Target path is Destino plus a trailing backslash when
                                    ' missing, then IdentificacaoDeArquivo and ".tmp". For
                                    ' example, Destino "D:\saida" and identification "p1" give
                                    ' "D:\saida\p1.tmp".
                                    strArquivoTMPColeta = mdrwConfiguracao("Destino")

                                    If Not strArquivoTMPColeta.Trim.EndsWith("\") Then
                                        strArquivoTMPColeta = strArquivoTMPColeta.Trim & "\"
                                    End If
                                    strArquivoTMPColeta = strArquivoTMPColeta + (mdrwConfiguracao("IdentificacaoDeArquivo") & ".tmp")

                                    ' An existing .tmp file keeps growing across passes until the
                                    ' size check below hands it off.
                                    If File.Exists(strArquivoTMPColeta) Then
                                        File.AppendAllText(strArquivoTMPColeta, strTMP.ToString, mEncoding)
                                    Else
                                        ' The directory test uses Destino untrimmed, while the
                                        ' file path above uses the trimmed value.
                                        If Not Directory.Exists(mdrwConfiguracao("Destino")) Then
                                            Directory.CreateDirectory(mdrwConfiguracao("Destino"))
                                        End If

                                        ' An empty file is created and closed before the append,
                                        ' so the append below always targets an existing file.
                                        File.CreateText(strArquivoTMPColeta).Close()
                                        File.AppendAllText(strArquivoTMPColeta, strTMP.ToString, mEncoding)

                                    End If

                                    ' FileInfo.Length is in bytes, so the limit is
                                    ' LinhasPorArquivo times 1000 bytes. For example, 500 gives
                                    ' 500000 bytes, measured after this pass's append.
                                    If New FileInfo(strArquivoTMPColeta).Length > CLng(mdrwConfiguracao("LinhasPorArquivo")) * 1000 Then
                                        ' The handoff happens only when this pass's text ends in
                                        ' CR, LF or form feed. Rows end with vbNewLine, whose last
                                        ' character is LF.
                                        If New String(strTMP.ToString.ToCharArray(strTMP.ToString.Length - 1, 1)) = vbCr Or New String(strTMP.ToString.ToCharArray(strTMP.ToString.Length - 1, 1)) = vbLf Or New String(strTMP.ToString.ToCharArray(strTMP.ToString.Length - 1, 1)) = vbFormFeed Then

                                            ' An extra line break is appended to the file before
                                            ' it is handed to GravaArquivosBuffer.
                                            File.AppendAllText(strArquivoTMPColeta, vbNewLine, mEncoding)

                                            GravaArquivosBuffer(mdrwConfiguracao)

                                        End If

                                    End If

                                    ' The stored key advances only after the file write has
                                    ' succeeded. On an exception it stays put, so the same key
                                    ' range is read again on the next run.
                                    mrowChaveUV("MySqlChaveUV") = mUltimaChave

                                Catch ex As Exception
                                    ' On a read or write error, whatever is already in the .tmp
                                    ' file is still handed off. The log message is prefixed with
                                    ' the server IP when one is configured.
                                    GravaArquivosBuffer(mdrwConfiguracao)
                                    If Not IsDBNull(mdrwConfiguracao("MySqlIP")) Then
                                        CriarEventoDeLog(New Exception(mdrwConfiguracao("MySqlIP") & " - ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                                    Else
                                        CriarEventoDeLog(New Exception("ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                                    End If

                                End Try
                            End If

                        Catch ex As Exception
                            ' Catches errors from building the connection or from RetornaMax,
                            ' before any rows are read.
                            GravaArquivosBuffer(mdrwConfiguracao)

                            CriarEventoDeLog(New Exception(TabelaLeitura & " - " & ex.Message & " - STACK " & ex.StackTrace, ex))
                        End Try
                    End If
                    ' For "Horário" intervals the run time is replaced, on every pass, with
                    ' today's date in yyyy-MM-dd form followed by a space and the configured
                    ' Horario, whether or not a read happened.
                    If mdrwConfiguracao("Intervalo") = "Horário" Then mrowChaveUV("UltimaExecucao") = Date.Now.ToString("yyyy-MM-dd") & " " & mdrwConfiguracao("Horario")
                Catch ex As Exception
                    ' Catches errors outside the inner blocks, such as a missing configuration
                    ' column or a failed encoding lookup.
                    GravaArquivosBuffer(mdrwConfiguracao)
                    If Not IsDBNull(mdrwConfiguracao("MySqlIP")) Then
                        CriarEventoDeLog(New Exception(mdrwConfiguracao("MySqlIP") & " - ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                    Else
                        CriarEventoDeLog(New Exception("ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                    End If

                End Try
            Next

            ' Stored-procedure sources. Unlike the table loop, only IntervaloExcedido decides
            ' whether to run; there is no separate check that the last run time is a date.
            For Each mdrwConfiguracao As DataRow In DsTCPIn.Tables("Conf").Select("TipoColeta = 'MySQL Procedure'")
                Try
                    TabelaLeitura = mdrwConfiguracao("DescricaoColeta")
                    mEncoding = EncodingColeta(mdrwConfiguracao("Encoding"))


                    If DsChaveUV.Tables("Chaves").Select("ID = '" & mdrwConfiguracao("ID") & "'").Length = 0 Then
                        Dim mnewrow As DataRow
                        'Insere a linha na tabela de historico
                        mnewrow = DsChaveUV.Tables("Chaves").NewRow

                        mnewrow("ID") = mdrwConfiguracao("ID")
                        mnewrow("MySqlChaveUV") = mdrwConfiguracao("MySqlChaveUV")
                        mnewrow("UltimaExecucao") = mdrwConfiguracao("UltimaExecucao")
                        DsChaveUV.Tables("Chaves").Rows.Add(mnewrow)
                    End If

                    Dim mrowChaveUV As DataRow = DsChaveUV.Tables("Chaves").Select("ID = '" & mdrwConfiguracao("ID") & "'")(0)

                    ' The run time is stamped before the call, as in the table loop, so a failed
                    ' call waits a full interval before it is tried again.
                    If IntervaloExcedido(mdrwConfiguracao("Intervalo"), mrowChaveUV("UltimaExecucao")) = True Then
                        mrowChaveUV("UltimaExecucao") = Date.Now
                        TabelaLeitura = mdrwConfiguracao("DescricaoColeta")
                        Try
                            Dim mMySqlIP, mMySqlPorta, mMySqlUsuario, mMySqlSenha, mMySqlBanco As String
                            With mdrwConfiguracao
                                mMySqlIP = IIf(IsDBNull(.Item("MySqlIP")) = True, "", .Item("MySqlIP"))
                                mMySqlPorta = IIf(IsDBNull(.Item("MySqlPorta")) = True, "", .Item("MySqlPorta"))
                                mMySqlUsuario = IIf(IsDBNull(.Item("MySqlUsuario")) = True, "", .Item("MySqlUsuario"))
                                mMySqlSenha = IIf(IsDBNull(.Item("MySqlSenha")) = True, "", .Item("MySqlSenha"))
                                mMySqlBanco = IIf(IsDBNull(.Item("MySqlBanco")) = True, "", .Item("MySqlBanco"))
                            End With

                            mSqlConn = New MySqlConnection("Server=" & mMySqlIP & ";Port=" & mMySqlPorta & ";Database=" & mMySqlBanco & ";Uid=" & mMySqlUsuario & ";Pwd=" & mMySqlSenha & ";Allow Zero Datetime=true;Connect Timeout=60")

                            If IsDBNull(mrowChaveUV("MySqlChaveUV")) Then
                                mrowChaveUV("MySqlChaveUV") = 0
                            End If
                            ' A procedure's range ends at its own key, which therefore stays as it is.
                            mUltimaChave = mrowChaveUV("MySqlChaveUV")
                            If blnFullLog Then CriarEventoDeLog(New Exception(mdrwConfiguracao("DescricaoColeta") & " - " & mdrwConfiguracao("TipoColeta") & " última Leitura: " & mdrwConfiguracao("UltimaExecucao").ToString))
                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & "IP: " & mMySqlIP & " Usuário: " & mMySqlUsuario & " Banco: " & mMySqlBanco))

                            If blnFullLog Then CriarEventoDeLog(New Exception(vbTab & vbTab & "Intervalo : " & mdrwConfiguracao("Intervalo") & " Ultima Execução: " & mdrwConfiguracao("UltimaExecucao")))


                            Try

                                Dim strArquivoTMP As String = ""

                                Dim strTMP = New StringBuilder()

                                If blnFullLog Then CriarEventoDeLog(New Exception("Iniciando coleta " & mdrwConfiguracao("DescricaoColeta") & " - " & mdrwConfiguracao("TipoColeta") & " última Leitura: " & mdrwConfiguracao("UltimaExecucao").ToString))

                                ' MySqlTabela holds the procedure name here. Every row the
                                ' procedure returns is written.
                                mdtbLeitura = RetornaProcedureMySql(mdrwConfiguracao("MySqlTabela"), mdrwConfiguracao("MySqlCampos"), mdrwConfiguracao("MySqlChave"), mrowChaveUV("MySqlChaveUV") + 1, mUltimaChave)


                                For Each mrow As DataRow In mdtbLeitura.Rows
                                    For Each mColumn As DataColumn In mdtbLeitura.Columns

                                        Try
                                            ' Semicolons inside values are removed before the
                                            ' separator is added, so "a;b" becomes "ab;" and
                                            ' cannot add extra fields. The table branch does not
                                            ' do this.
                                            strTMP.Append(IIf(IsDBNull(mrow.Item(mColumn.ColumnName)), ";", mrow.Item(mColumn.ColumnName).ToString.Replace(";", "") & ";"))
                                        Catch ex As Exception
                                            strTMP.Append(";")
                                        End Try


                                    Next
                                    strTMP.Append(vbNewLine)
                                Next

                                strArquivoTMP = mdrwConfiguracao("Destino")

                                If Not strArquivoTMP.Trim.EndsWith("\") Then
                                    strArquivoTMP = strArquivoTMP.Trim & "\"
                                End If
                                strArquivoTMP = strArquivoTMP + (mdrwConfiguracao("IdentificacaoDeArquivo") & ".tmp")

                                ' An empty result writes nothing and skips the size check
                                ' entirely.
                                If strTMP.Length > 0 Then

                                    If File.Exists(strArquivoTMP) Then
                                        File.AppendAllText(strArquivoTMP, strTMP.ToString, mEncoding)
                                    Else
                                        If Not Directory.Exists(mdrwConfiguracao("Destino")) Then
                                            Directory.CreateDirectory(mdrwConfiguracao("Destino"))
                                        End If

                                        Dim arquivo As StreamWriter

                                        ' A new file is written through a StreamWriter with
                                        ' overwrite mode and the configured encoding, instead of
                                        ' the create-then-append steps used by the table branch.
                                        arquivo = New StreamWriter(strArquivoTMP, False, mEncoding)
                                        arquivo.Write(strTMP.ToString)
                                        arquivo.Close()

                                    End If

                                    ' Same size limit and line-break check as the table branch:
                                    ' LinhasPorArquivo times 1000 bytes.
                                    If New FileInfo(strArquivoTMP).Length > CLng(mdrwConfiguracao("LinhasPorArquivo")) * 1000 Then
                                        If New String(strTMP.ToString.ToCharArray(strTMP.ToString.Length - 1, 1)) = vbCr Or New String(strTMP.ToString.ToCharArray(strTMP.ToString.Length - 1, 1)) = vbLf Or New String(strTMP.ToString.ToCharArray(strTMP.ToString.Length - 1, 1)) = vbFormFeed Then

                                            File.AppendAllText(strArquivoTMP, vbNewLine, mEncoding)

                                            GravaArquivosBuffer(mdrwConfiguracao)

                                        End If
                                    End If
                                End If

                                mrowChaveUV("MySqlChaveUV") = mUltimaChave

                            Catch ex As Exception
                                ' On failure the current .tmp file is handed off and the error is
                                ' logged, with the IP prefix when one is configured.
                                GravaArquivosBuffer(mdrwConfiguracao)

                                If Not IsDBNull(mdrwConfiguracao("MySqlIP")) Then
                                    CriarEventoDeLog(New Exception(mdrwConfiguracao("MySqlIP") & " - ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                                Else
                                    CriarEventoDeLog(New Exception("ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                                End If

                            End Try

                        Catch ex As Exception
                            GravaArquivosBuffer(mdrwConfiguracao)

                            CriarEventoDeLog(New Exception(TabelaLeitura & " - " & ex.Message & " - STACK " & ex.StackTrace, ex))

                        End Try
                    End If
                    If mdrwConfiguracao("Intervalo") = "Horário" Then mrowChaveUV("UltimaExecucao") = Date.Now.ToString("yyyy-MM-dd") & " " & mdrwConfiguracao("Horario")

                Catch ex As Exception
                    GravaArquivosBuffer(mdrwConfiguracao)

                    If Not IsDBNull(mdrwConfiguracao("MySqlIP")) Then
                        CriarEventoDeLog(New Exception(mdrwConfiguracao("MySqlIP") & " - ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                    Else
                        CriarEventoDeLog(New Exception("ERRO:" & ex.Message & " - STACK " & ex.StackTrace, ex))
                    End If

                End Try
            Next

            ' Se tiver máquinas em HO então tem que ver o proximo horario
            mProximoHorario = Nothing

            ' Finds the earliest next scheduled time across both source kinds using
            ' ProximoHorario. A Date still equal to MinValue means no candidate has been taken
            ' yet.
            For Each mValorHO As DataRow In DsTCPIn.Tables("Conf").Select("TipoColeta = 'MYSQL' Or TipoColeta = 'MySQL Procedure'")
                mdrwLeitura = DsChaveUV.Tables("Chaves").Select("ID = '" & mValorHO("ID") & "'")(0)

                If mProximoHorario = Date.MinValue Then
                    mProximoHorario = ProximoHorario(mValorHO("Intervalo"), mdrwLeitura("UltimaExecucao"), mValorHO("Horario"))
                Else
                    ' Using >= keeps the smaller time, so after the loop mProximoHorario holds the
                    ' minimum over all sources.
                    If mProximoHorario >= ProximoHorario(mValorHO("Intervalo"), mdrwLeitura("UltimaExecucao"), mValorHO("Horario")) Then
                        mProximoHorario = ProximoHorario(mValorHO("Intervalo"), mdrwLeitura("UltimaExecucao"), mValorHO("Horario"))
                    End If
                End If
            Next

            ' Example: a next time 90 seconds away sets the interval to 90000 ms. A time that is
            ' now or already past falls back to 3000 ms.
            If DateDiff(DateInterval.Second, Date.Now, mProximoHorario) > 0 Then   ' Se proximo horario for inferior ao intervalo do timer muda o timer
                tmrMySql.Interval = DateDiff(DateInterval.Second, Date.Now, mProximoHorario) * 1000
            Else
                tmrMySql.Interval = 3000
            End If

        Catch ex As Exception
            ' Errors outside the per-source blocks, such as the scheduling code, are logged with
            ' the last source description that was read.
            CriarEventoDeLog(New Exception(TabelaLeitura & " - " & ex.Message))
        Finally
            ' The key file is written only when the progress table has changes.
            If DsChaveUV.HasChanges Then
                Try
                    ' Counts lines in the current file and stops once more than 5 have been seen.
                    ' Only a file past that count is copied to TCPChaves_bkp_tmp.xml before being
                    ' overwritten. A 3-line file, for example, is not copied.
                    Dim sr As StreamReader = New StreamReader(PastaDeArquivosDeConfiguracao & "\TCPChaves.xml", System.Text.Encoding.Default)
                    Dim LinhaNmXML As Integer = 0
                    Dim LinhaXML As String

                    LinhaXML = sr.ReadLine()
                    While Not LinhaXML Is Nothing
                        LinhaNmXML = LinhaNmXML + 1
                        LinhaXML = sr.ReadLine()

                        If LinhaNmXML > 5 Then
                            LinhaXML = Nothing
                        End If
                    End While

                    sr.Close()
                    If LinhaNmXML > 5 Then
                        System.IO.File.Copy(PastaDeArquivosDeConfiguracao & "\TCPChaves.xml", PastaDeArquivosDeConfiguracao & "\TCPChaves_bkp_tmp.xml", True)
                    End If


                    ' The lock on DsChaveUV is held while the table is written to the file.
                    SyncLock DsChaveUV
                        DsChaveUV.WriteXml(PastaDeArquivosDeConfiguracao & "\TCPChaves.xml")
                    End SyncLock


                Catch ex As Exception
                    CriarEventoDeLog(ex)
                End Try

            End If
            ' Disposes the table from the last source that was read, or the empty table created at
            ' the start.
            mdtbLeitura.Dispose()
            mdtbLeitura = Nothing
            GC.Collect()

            ' AutoReset False followed by Enabled True starts a single countdown of the interval
            ' chosen above, so the next pass begins only after this one ends.
            tmrMySql.AutoReset = False
            tmrMySql.Enabled = True

        End Try

    End Sub

#End Region

#Region "Consultas MySQL"

    ''' <summary>
    ''' The table's highest key; 0 for an empty table.
    ''' </summary>
    Private Function RetornaMax(ByVal MySqlTabela As String, ByVal MySqlChave As String) As Long
        ' Builds the SQL by joining the configured key and table names. On an empty table MAX
        ' returns DBNull, which is mapped to 0. Uses mSqlConn, so the caller must assign it first.
        Dim Resultado As DataTable = Consulta(New MySqlDataAdapter(New MySqlCommand("SELECT MAX(" & MySqlChave & ") FROM " & MySqlTabela, mSqlConn)))
        Return IIf(IsDBNull(Resultado.Rows(0)(0)), 0, Resultado.Rows(0)(0))
    End Function

    ''' <summary>
    ''' The configured fields of the rows whose key is from de to ate, in key order.
    ''' </summary>
    Private Function RetornaTabela(ByVal MySqlCampos As String, ByVal MySqlTabela As String, ByVal MySqlChave As String, ByVal de As Long, ByVal ate As Long) As DataTable
        ' BETWEEN includes both ends, so 101 and 250 return keys 101 through 250. The bounds are
        ' sent as parameters, while the field list, table and key names are inserted as text.
        Dim Comando As New MySqlCommand("SELECT " & MySqlCampos & " FROM " & MySqlTabela & " WHERE " & MySqlChave & " BETWEEN @de AND @ate ORDER BY " & MySqlChave, mSqlConn)
        Comando.Parameters.AddWithValue("@de", de)
        Comando.Parameters.AddWithValue("@ate", ate)
        Return Consulta(New MySqlDataAdapter(Comando))
    End Function

    ''' <summary>
    ''' The result of the stored procedure named in MySqlTabela, called with no arguments.
    ''' </summary>
    Private Function RetornaProcedureMySql(ByVal MySqlTabela As String, ByVal MySqlCampos As String, ByVal MySqlChave As String, ByVal de As Long, ByVal ate As Long) As DataTable
        Dim Comando As New MySqlCommand(MySqlTabela, mSqlConn)
        ' With StoredProcedure, the command text is taken as the procedure's name, not as a SQL
        ' statement.
        Comando.CommandType = CommandType.StoredProcedure
        Return Consulta(New MySqlDataAdapter(Comando))
    End Function

    ''' <summary>
    ''' The result of the adapter's command (MySQL or Microsoft SQL), run with CommandTimeout =
    ''' intSQLCmdTimeout.
    ''' </summary>
    Private Function Consulta(ByVal Adaptador As System.Data.Common.DbDataAdapter) As DataTable
        ' The function's return variable is filled directly. Fill opens the connection if it is
        ' closed and closes it again afterwards.
        Consulta = New DataTable
        ' The timeout is set before Fill so it applies to this command. The Using block disposes
        ' the adapter once the table is filled.
        Adaptador.SelectCommand.CommandTimeout = intSQLCmdTimeout
        Using Adaptador
            Adaptador.Fill(Consulta)
        End Using
    End Function

#End Region

End Class
