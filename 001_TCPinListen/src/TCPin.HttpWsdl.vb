' Polls configured remote sources on two timers of the TCPin service and appends what they return
' to per-source .tmp files, which GravaArquivosBuffer takes over once they grow past a size limit.
' Both handlers read their sources from the Conf table of DsTCPIn, one filtered to GET-HTTP rows
' and the other to WSDL rows. Each row supplies the URL, target folder, file name, encoding and
' size limit. tmrHTTP reschedules itself to the shortest interval among its rows through
' IntervaloEmMilisegundos, while tmrWSDL fetches the previous day's data and then waits 24 hours.
' In either handler a marker file in PastaDeArquivosDeConfiguracao is deleted and the service
' stopped, and an error on one row is logged without halting the remaining rows.
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Timers
Imports System.Management
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Public Class TCPin
    Inherits System.ServiceProcess.ServiceBase

#Region "tmrHTTP"
    ''' <summary>
    ''' Returns True once UltimaExecucao plus the named interval lies before now; for example "15
    ''' Minutos" with a last run at 10:00 gives True from just after 10:15. Horário and Horario
    ''' count as one day, and any other string leaves the result at its default False.
    ''' </summary>
    Private Function IntervaloExcedido(ByVal Intervalo As String, ByVal UltimaExecucao As Date) As Boolean
        Try
            Select Case Intervalo
                Case "1 Minuto" : If DateAdd(DateInterval.Minute, 1, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "5 Minutos" : If DateAdd(DateInterval.Minute, 5, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "15 Minutos" : If DateAdd(DateInterval.Minute, 15, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "30 Minutos" : If DateAdd(DateInterval.Minute, 30, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "1 Hora" : If DateAdd(DateInterval.Hour, 1, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "2 Horas" : If DateAdd(DateInterval.Hour, 2, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "3 Horas" : If DateAdd(DateInterval.Hour, 3, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "6 Horas" : If DateAdd(DateInterval.Hour, 6, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "12 Horas" : If DateAdd(DateInterval.Hour, 12, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "1 Dia" : If DateAdd(DateInterval.Day, 1, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
                Case "Horário", "Horario" : If DateAdd(DateInterval.Day, 1, UltimaExecucao) < Date.Now Then IntervaloExcedido = True
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns when the next run is due, which is UltimaExecucao plus the named interval. For
    ''' Horário or Horario the date part of UltimaExecucao is joined with the Horario time text,
    ''' parsed with CDate and moved one day on, so Horario "06:30" gives 06:30 of the day after the
    ''' last run. An unrecognised interval returns the current time.
    ''' </summary>
    Private Function ProximoHorario(ByVal Intervalo As String, ByVal UltimaExecucao As Date, ByVal Horario As String) As Date
        Try
            ProximoHorario = Date.Now
            Select Case Intervalo
                Case "1 Minuto" : ProximoHorario = DateAdd(DateInterval.Minute, 1, UltimaExecucao)
                Case "5 Minutos" : ProximoHorario = DateAdd(DateInterval.Minute, 5, UltimaExecucao)
                Case "15 Minutos" : ProximoHorario = DateAdd(DateInterval.Minute, 15, UltimaExecucao)
                Case "30 Minutos" : ProximoHorario = DateAdd(DateInterval.Minute, 30, UltimaExecucao)
                Case "1 Hora" : ProximoHorario = DateAdd(DateInterval.Hour, 1, UltimaExecucao)
                Case "2 Horas" : ProximoHorario = DateAdd(DateInterval.Hour, 2, UltimaExecucao)
                Case "3 Horas" : ProximoHorario = DateAdd(DateInterval.Hour, 3, UltimaExecucao)
                Case "6 Horas" : ProximoHorario = DateAdd(DateInterval.Hour, 6, UltimaExecucao)
                Case "12 Horas" : ProximoHorario = DateAdd(DateInterval.Hour, 12, UltimaExecucao)
                Case "1 Dia" : ProximoHorario = DateAdd(DateInterval.Day, 1, UltimaExecucao)
                ' A Horario text that CDate cannot parse together with the date makes this line
                ' throw, and the error is rethrown to the caller.
                Case "Horário", "Horario" : ProximoHorario = DateAdd(DateInterval.Day, 1, CDate(UltimaExecucao.ToString("yyyy-MM-dd") & " " & Horario))
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Converts an interval name to timer milliseconds; for example "2 Horas" is 60000 × 120 =
    ''' 7,200,000, and Horário or Horario maps to a full day, 86,400,000.
    ''' </summary>
    Private Function IntervaloEmMilisegundos(ByVal Intervalo As String) As Long
        Try
            Select Case Intervalo
                Case "1 Minuto" : Return 60000
                Case "5 Minutos" : Return 60000 * 5
                Case "15 Minutos" : Return 60000 * 15
                Case "30 Minutos" : Return 60000 * 30
                Case "1 Hora" : Return 60000 * 60
                Case "2 Horas" : Return 60000 * 120
                Case "3 Horas" : Return 60000 * 180
                Case "6 Horas" : Return 60000 * 360
                Case "12 Horas" : Return 60000 * 720
                Case "1 Dia" : Return 60000 * 1440
                Case "Horário", "Horario" : Return 60000 * 1440
            End Select
            ' Any name not listed above falls through to 6000 ms.
            Return 6000
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Handles each tick of tmrHTTP by downloading every GET-HTTP source once, appending it to its
    ''' .tmp file and then setting the next interval.
    ''' </summary>
    Private Sub tmrHTTP_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmrHTTP.Elapsed
        Dim web As New Net.WebClient
        Dim intervaloMinimo As Long = 0
        Try
            ' The timer is halted while sources are fetched, so no further Elapsed event is raised
            ' during a slow download; the Finally block turns it back on, even after the early
            ' Exit Sub below.
            tmrHTTP.Stop()
            ' The marker is deleted before Me.Stop, so it acts once and does not stop the service
            ' again at its next start.
            If File.Exists(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") Then File.Delete(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") : Me.Stop() : Exit Sub
            ' Clearing this process-wide callback puts HTTPS requests from the process back on
            ' default certificate validation.
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            For Each rowConf In DsTCPIn.Tables("Conf").Select("TipoColeta = 'GET-HTTP'")

                Try
                    Dim responseTxt As String = ""
                    Dim responseByt As Object
                    Dim textEncoding As Encoding
                    Dim dest As String
                    dest = rowConf("Destino")
                    ' Across all GET-HTTP rows this keeps the smallest interval. The next tick is
                    ' scheduled from it.
                    If intervaloMinimo = 0 Then
                        intervaloMinimo = IntervaloEmMilisegundos(rowConf("Intervalo"))
                    ElseIf intervaloMinimo > IntervaloEmMilisegundos(rowConf("Intervalo")) Then
                        intervaloMinimo = IntervaloEmMilisegundos(rowConf("Intervalo"))
                    End If
                    ' web.ResponseHeaders, read just below, holds the headers of this request.
                    responseByt = web.DownloadData(rowConf("GET-HTTP"))
                    ' The configured name picks the encoding handed with the response headers to
                    ' WebUtils.GetEncodingFrom; an unlisted name uses Encoding.Default.
                    Select Case rowConf("ENCODING")
                        Case "Default" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.Default)
                        Case "ASCII" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.ASCII)
                        Case "BigEndianUnicode" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.BigEndianUnicode)
                        Case "Unicode" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.Unicode)
                        Case "UTF32" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.UTF32)
                        Case "UTF7" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.UTF7)
                        Case "UTF8" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.UTF8)
                        Case "windows-1252 superset of ISO-8859-1" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.GetEncoding(1252))
                        Case "ISO-8859-1" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.GetEncoding(28591)) 'Single byte character encoding, Western European
                        Case "ISO-8859-3" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.GetEncoding(28593)) 'Single byte character encoding, Italian and recently also Spanish
                        Case "ISO-8859-15" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.GetEncoding(28605)) 'Single byte character encoding covering all Celtic languages, Western European languages and Finnish
                        Case Else : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.Default)
                    End Select
                    ' The body is decoded with the chosen encoding and written back with the same
                    ' one, so the file keeps that encoding.
                    responseTxt = textEncoding.GetString(responseByt)

                    ' A trailing backslash is added when Destino lacks one, so D:\dados with
                    ' IdentificacaoDeArquivo ABC becomes D:\dados\ABC.tmp.
                    If Not dest.Trim.EndsWith("\") Then dest = dest.Trim & "\"
                    dest += rowConf("IdentificacaoDeArquivo") & ".tmp"
                    ' Create or open the file
                    If File.Exists(dest) Then
                        File.AppendAllText(dest, responseTxt, textEncoding)
                    Else
                        File.CreateText(dest).Close()
                        File.AppendAllText(dest, responseTxt, textEncoding)
                    End If
                    'Verifica o tamanho do arquivo e coloca em buffer para envio se for > LinhasPorArquivo * 1000
                    ' The limit is in bytes of the file, not in lines. For example,
                    ' LinhasPorArquivo = 50 hands the file on once it exceeds 50,000 bytes.
                    If New FileInfo(dest).Length > (CLng(rowConf("LinhasPorArquivo")) * 1000) Then
                        ' The file is handed on only when this response ends in CR, LF or form
                        ' feed, so a file is cut at a line end; an oversized file whose latest
                        ' response ends mid-line keeps growing until a later one does. An empty
                        ' response makes ToCharArray(-1, 1) throw, which lands in the Catch below.
                        If New String(responseTxt.ToCharArray(responseTxt.Length - 1, 1)) = vbCr Or New String(responseTxt.ToCharArray(responseTxt.Length - 1, 1)) = vbLf Or New String(responseTxt.ToCharArray(responseTxt.Length - 1, 1)) = vbFormFeed Then
                            ' A line break is appended before the handoff so the file's content
                            ' ends on a complete line.
                            File.AppendAllText(dest, vbNewLine)
                            GravaArquivosBuffer(rowConf)
                        End If
                    End If
                    ' A fresh WebClient makes the SET-HTTP call and also serves the next row's
                    ' download and headers. Only the request is made; its response is not read.
                    web = New Net.WebClient
                    If rowConf("SET-HTTP") <> "" Then web.DownloadData(rowConf("SET-HTTP"))
                Catch ex As Exception
                    ' On any failure in this row, including the download or the SET-HTTP call, the
                    ' current .tmp file is still handed to GravaArquivosBuffer and the loop
                    ' continues. The row's interval was already counted before the download.
                    GravaArquivosBuffer(rowConf)
                    CriarEventoDeLog(ex)
                End Try

            Next
            ' With no GET-HTTP rows the tick repeats every minute; otherwise the shortest interval
            ' wins, so rows of "5 Minutos" and "1 Hora" give 300,000 ms.
            If intervaloMinimo = 0 Then
                tmrHTTP.Interval = 60000
            Else
                tmrHTTP.Interval = intervaloMinimo
            End If
        Catch ex As Exception
            CriarEventoDeLog(ex)
        Finally
            ' Restarts the timer with the interval just set, or with the previous one if the loop
            ' itself failed.
            tmrHTTP.Enabled = True
        End Try
    End Sub
#End Region
#Region "tmrWSDL"
    ''' <summary>
    ''' Handles each tick of tmrWSDL: for every WSDL row it fetches the previous calendar day
    ''' through SoapGardeVo and appends the result to the row's .tmp file, with the same size
    ''' handoff as the HTTP handler. Unlike that handler, the timer is not stopped first.
    ''' </summary>
    Private Sub tmrWSDL_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmrWSDL.Elapsed
        Dim web As New Net.WebClient
        Try

            ' The same one-shot stop marker as in the HTTP handler.
            If File.Exists(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") Then File.Delete(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") : Me.Stop() : Exit Sub
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            For Each rowConf In DsTCPIn.Tables("Conf").Select("TipoColeta = 'WSDL'")
                Try
                    Dim responseTxt As String = ""
                    Dim textEncoding As Encoding
                    Dim dest As String
                    Dim dataInicio As String
                    Dim dataFim As String
                    dest = rowConf("Destino")
                    ' Here "Default" means ISO-8859-1 (code page 28591), not Encoding.Default as
                    ' in the HTTP handler.
                    Select Case rowConf("ENCODING")
                        Case "Default" : textEncoding = Encoding.GetEncoding(28591) 'Encoding.ISO-8859-1
                        Case "ASCII" : textEncoding = Encoding.ASCII
                        Case "BigEndianUnicode" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.BigEndianUnicode)
                        Case "Unicode" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.Unicode)
                        Case "UTF32" : textEncoding = Encoding.UTF32
                        Case "UTF7" : textEncoding = Encoding.UTF7
                        Case "UTF8" : textEncoding = Encoding.UTF8
                        Case "windows-1252 superset of ISO-8859-1" : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.GetEncoding(1252))
                        Case "ISO-8859-1" : textEncoding = Encoding.GetEncoding(28591) 'Single byte character encoding, Western European
                        Case "ISO-8859-3" : textEncoding = Encoding.GetEncoding(28593) 'Single byte character encoding, Italian and recently also Spanish
                        Case "ISO-8859-15" : textEncoding = Encoding.GetEncoding(28605) 'Single byte character encoding covering all Celtic languages, Western European languages and Finnish
                        Case Else : textEncoding = WebUtils.GetEncodingFrom(web.ResponseHeaders, Encoding.Default)
                    End Select
                    ' The range covers all of yesterday as text, from 00:00:00 to 23:59:59.
                    ' Because the timer fires once a day, each run fetches the whole previous day.
                    dataInicio = (Date.Now.AddDays(-1)).ToString("yyyy-MM-dd 00:00:00")
                    dataFim = (Date.Now.AddDays(-1)).ToString("yyyy-MM-dd 23:59:59")
                    ' For this row type GET-HTTP holds the service URL, passed with the row's
                    ' Token, the date range and Nothing as the last argument.
                    responseTxt = SoapGardeVo(rowConf("GET-HTTP"), rowConf("Token"), dataInicio, dataFim, Nothing)
                    If Not dest.Trim.EndsWith("\") Then dest = dest.Trim & "\"
                    dest += rowConf("IdentificacaoDeArquivo") & ".tmp"
                    ' Create or open the file
                    If File.Exists(dest) Then
                        File.AppendAllText(dest, responseTxt, textEncoding)
                    Else
                        File.CreateText(dest).Close()
                        File.AppendAllText(dest, responseTxt, textEncoding)
                    End If
                    'Verifica o tamanho do arquivo e coloca em buffer para envio se for > LinhasPorArquivo * 1000
                    If New FileInfo(dest).Length > (CLng(rowConf("LinhasPorArquivo")) * 1000) Then
                        ' This follows the same rule as the HTTP handler: the file is handed on
                        ' only when the response ends in CR, LF or form feed. An empty response
                        ' throws here and goes to the Catch.
                        If New String(responseTxt.ToCharArray(responseTxt.Length - 1, 1)) = vbCr Or New String(responseTxt.ToCharArray(responseTxt.Length - 1, 1)) = vbLf Or New String(responseTxt.ToCharArray(responseTxt.Length - 1, 1)) = vbFormFeed Then
                            File.AppendAllText(dest, vbNewLine)
                            GravaArquivosBuffer(rowConf)
                        End If
                    End If

                Catch ex As Exception
                    ' A failing row still hands on its current file and logs the error, and the
                    ' loop moves to the next row.
                    GravaArquivosBuffer(rowConf)
                    CriarEventoDeLog(ex)
                End Try

            Next
            ' 3,600,000 ms × 24 = 86,400,000 ms, so after the first tick the WSDL fetch repeats
            ' once a day.
            tmrWSDL.Interval = (3600000 * 24)

        Catch ex As Exception
            CriarEventoDeLog(ex)
        Finally
            ' Runs on every exit path, so the timer keeps firing after an outer error as well.
            tmrWSDL.Enabled = True
        End Try
    End Sub
#End Region
End Class
