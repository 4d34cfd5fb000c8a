Imports System.ServiceProcess
Imports System.IO
Imports System.Threading
Imports System.Data
Imports KCommon.Net.FTP
Imports System.IO.Compression
Imports FTPClient
Imports WinSCP
Imports Starksoft.Net.Ftp
Imports Starksoft.Net.Ftp.FtpClient
Imports System.Timers.Timer
Imports System.Configuration

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class srvFTPSend
    Inherits System.ServiceProcess.ServiceBase

#Region " Designer Generated Code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' The process hosts exactly one service, an instance of this class.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New srvFTPSend}

        ' Run blocks the main thread while the service is running; OnStart and the timer handlers
        ' do the work on other threads.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Dim FTPK As New KCommon.Net.FTP.Session
    ''' <summary>
    ''' WithEvents is what lets the Handles clause on stFtp_ValidateServerCertificate follow each
    ''' new client, because every Starksoft upload or download branch assigns a fresh FtpClient to
    ''' this one shared field. The error handlers test it for Nothing because it may still hold a
    ''' client from an earlier row, or none at all.
    ''' </summary>
    Private WithEvents stFtp As Starksoft.Net.Ftp.FtpClient
    ''' <summary>
    ''' Connection used only by the "APENAS ENVIO" branch, which replaces it with a new instance for
    ''' each file it sends.
    ''' </summary>
    Dim Fc As New FTPClient.FTPConnection

    ''' <summary>
    ''' Job configuration read from TCPinConf.xml; each row of its "Conf" table is one job.
    ''' Enviararquivos adds missing columns, stamps UltimaExecucao and normalises Destino in place.
    ''' These changes are what make the DataSet report HasChanges and be written back to the file.
    ''' </summary>
    Dim dsFTP As New DataSet
    ''' <summary>
    ''' Ledger of files already fetched, keyed by job ID and file name (plus DataInclusao in the FTP
    ''' Sync branch). It is read at start, appended during downloads and rewritten to
    ''' FTPSendSync.xml after every timer pass.
    ''' </summary>
    Dim dsSync As New DataSet

    ''' <summary>
    ''' One-shot pass timer; TmrEnvio_Elapsed replaces it after each pass with a new timer whose
    ''' interval is the wait until the next job is due.
    ''' </summary>
    Dim TmrEnvio As System.Timers.Timer
    ''' <summary>
    ''' One-shot 30 second timer whose handler re-enables it, used to look for the stop-marker file
    ''' outside a pass.
    ''' </summary>
    Dim TmrSleepStop As System.Timers.Timer


    ''' <summary>
    ''' When True, every milestone of a pass is written through CriarEventoDeLog; otherwise only
    ''' errors are logged.
    ''' </summary>
    Dim blnFullLog As Boolean = False

    ' Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'srvFTPSend
        '
        Me.ServiceName = "FTPSend"

    End Sub

#End Region

    ''' <summary>
    ''' Timeout in milliseconds taken from the TimeoutConexaoFTP setting in OnStart, 60000 when the
    ''' setting is absent.
    ''' </summary>
    Dim intTimeoutConexao As Integer = 60000
    ''' <summary>
    ''' Timeout in milliseconds taken from the TimeoutComandoFTP setting in OnStart, which defaults
    ''' it to 3600000 (one hour) rather than the 60000 given here.
    ''' </summary>
    Dim intTimeoutTransmissao As Integer = 60000
    ''' <summary>
    ''' Folder holding TCPinConf.xml, FTPSendSync.xml, their backups and the stop marker; the
    ''' PastaDeArquivosDeConfiguracao app setting replaces the system directory used by default.
    ''' </summary>
    Dim PastaDeArquivosDeConfiguracao As String = Environment.SystemDirectory


    ''' <summary>
    ''' Start-up runs in a fixed order: read app settings, optionally wait, load the job file and
    ''' the ledger (each with one recovery attempt from its backup), and only then create the two
    ''' timers. Any exception reaching the outer catch is logged and the service is stopped, so a
    ''' bad setting value such as a non-numeric timeout keeps the service from running.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            If Not (System.Configuration.ConfigurationManager.AppSettings("PastaDeArquivosDeConfiguracao") Is Nothing) Then
                PastaDeArquivosDeConfiguracao = System.Configuration.ConfigurationManager.AppSettings("PastaDeArquivosDeConfiguracao")
            End If
            ' Every path below is built as folder & "\name", so a trailing backslash is removed
            ' first: "C:\cfg\" becomes "C:\cfg" and yields "C:\cfg\TCPinConf.xml" without a
            ' doubled separator.
            If Me.PastaDeArquivosDeConfiguracao.EndsWith("\") Then
                Me.PastaDeArquivosDeConfiguracao = Left(Me.PastaDeArquivosDeConfiguracao, Me.PastaDeArquivosDeConfiguracao.Length - 1)
            End If

            ' CInt throws on text that is not a number, which lands in the outer catch and stops
            ' the service.
            If Not (System.Configuration.ConfigurationManager.AppSettings("TimeoutConexaoFTP") Is Nothing) Then
                Me.intTimeoutConexao = CInt(System.Configuration.ConfigurationManager.AppSettings("TimeoutConexaoFTP"))
            Else
                Me.intTimeoutConexao = 60000
            End If

            If Not (System.Configuration.ConfigurationManager.AppSettings("TimeoutComandoFTP") Is Nothing) Then
                Me.intTimeoutTransmissao = CInt(System.Configuration.ConfigurationManager.AppSettings("TimeoutComandoFTP"))
            Else
                Me.intTimeoutTransmissao = 3600000
            End If


            ' Sleeps on the start-up thread for the given number of milliseconds before any file
            ' is read.
            If Not (System.Configuration.ConfigurationManager.AppSettings("DelayToStart") Is Nothing) Then
                System.Threading.Thread.Sleep(CInt(System.Configuration.ConfigurationManager.AppSettings("DelayToStart")))
            End If

            ' CBool accepts "True"/"False" and numeric text; anything else throws and stops the
            ' service.
            If Not (System.Configuration.ConfigurationManager.AppSettings("FullLog") Is Nothing) Then
                blnFullLog = CBool(System.Configuration.ConfigurationManager.AppSettings("FullLog"))
            End If

            ' Without the job file nothing can run, so the Else branch throws and the outer catch
            ' stops the service.
            If File.Exists(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml") Then

                Try
                    ' With an empty DataSet, ReadXml infers tables and columns from the file; all
                    ' later code relies on a table named "Conf".
                    dsFTP.ReadXml(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml")
                Catch ex As Exception
                    CriarEventoDeLog(New Exception("Não foi possivel carregar o arquivo de configuração " & PastaDeArquivosDeConfiguracao & "\TCPInconf.xml do serviço !LANSARA FTPSend, mesmo após tentativa de recuperação do backup automático" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace))

                    ' Recovery runs at most once per calendar day: if a TCPInconf_tentativa_ copy
                    ' stamped with today's date already exists, the unreadable file is neither
                    ' copied aside nor overwritten from the backup, and the second read below is
                    ' attempted on it unchanged.
                    If Directory.GetFiles(PastaDeArquivosDeConfiguracao, "TCPInconf_tentativa_" & DateTime.Now.ToString("yyyy-MM-dd") & "*").Length = 0 Then
                        ' The unreadable file is kept under a timestamped name before being
                        ' overwritten, so its content can still be inspected.
                        File.Copy(Me.PastaDeArquivosDeConfiguracao + "\TCPInconf.xml", PastaDeArquivosDeConfiguracao & "\TCPInconf_tentativa_" & DateTime.Now.ToString("yyyy-MM-dd_HH'h'mm's'ss") & ". xml", True)
                        CriarEventoDeLog(New Exception("Foi salva uma cópia do arquivo " & PastaDeArquivosDeConfiguracao & "\TCPInconf.xml na mesma pasta para recuperação do arquivo de configuração Backup"))
                        ' The backup restored here is the copy taken before each rewrite of the
                        ' job file in Enviararquivos and VerificarArquivoDeStop.
                        File.Copy(Me.PastaDeArquivosDeConfiguracao + "\TCPInconf_bkp_tmp.xml", PastaDeArquivosDeConfiguracao & "\TCPinConf.xml", True)
                    End If

                    Try
                        ' Second and last attempt on the job file; failing it stops the service.
                        dsFTP.ReadXml(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml")
                    Catch exx As Exception
                        CriarEventoDeLog(New Exception("Não foi possivel carregar o arquivo de configuração " & PastaDeArquivosDeConfiguracao & "\TCPInconf_bkp_tmp.xml do serviço !LANSARA FTPSend, mesmo após tentativa de recuperação do backup automático" & vbNewLine & exx.Message & vbNewLine & exx.StackTrace))
                        Me.Stop()
                    End Try

                End Try

                Try

                    ' When neither the ledger nor its backup exists, CriarDsSync builds the ledger
                    ' and writes a seed file so the ReadXml that follows has something to read. If
                    ' only the backup exists, that ReadXml fails and the catch restores from the
                    ' backup.
                    If Not File.Exists(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml") And Not File.Exists(PastaDeArquivosDeConfiguracao & "\FTPSendSync_bkp_tmp.xml") Then
                        CriarDsSync()
                    End If

                    dsSync.ReadXml(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml")

                Catch ex As Exception

                    CriarEventoDeLog(New Exception("Não foi possivel carregar o arquivo de configuração " & PastaDeArquivosDeConfiguracao & "\FTPSendSync_bkp_tmp.xml do serviço !LANSARA FTPSend, Iniciada tentativa de recuperação do backup"))

                    ' GetFiles with the exact backup name returns one entry when the backup exists
                    ' and none otherwise.
                    If Directory.GetFiles(PastaDeArquivosDeConfiguracao, "FTPSendSync_bkp_tmp.xml").Length = 1 Then
                        ' The current unreadable ledger is kept under a timestamped name before
                        ' the backup overwrites it.
                        If File.Exists(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml") Then
                            File.Copy(Me.PastaDeArquivosDeConfiguracao + "\FTPSendSync.xml", PastaDeArquivosDeConfiguracao & "\FTPSendSync_tentativa_" & DateTime.Now.ToString("yyyy-MM-dd_HH'h'mm's'ss") & ". xml", True)
                            CriarEventoDeLog(New Exception("Foi salva uma cópia do arquivo " & PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml na mesma pasta para recuperação do arquivo de configuração Backup"))
                        End If
                        File.Copy(Me.PastaDeArquivosDeConfiguracao + "\FTPSendSync_bkp_tmp.xml", PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml", True)
                    End If

                    Try

                        ' Second and last attempt on the ledger; failing it stops the service.
                        dsSync.ReadXml(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml")

                    Catch exx As Exception
                        CriarEventoDeLog(New Exception("Não foi possivel carregar o arquivo de configuração " & PastaDeArquivosDeConfiguracao & "\FTPSendSync_bkp_tmp.xml do serviço !LANSARA FTPSend, mesmo após tentativa de recuperação do backup automático"))
                        Me.Stop()

                    End Try

                End Try

            Else

                Throw New Exception("Não foi possivel encontrar o arquivo de configuração do serviço !LANSARA FTPSend")

            End If

            ' The first stop-marker check comes 30 seconds after start; its handler re-arms the
            ' timer.
            Me.TmrSleepStop = New System.Timers.Timer(30000)
            Me.TmrSleepStop.AutoReset = False
            Me.TmrSleepStop.Enabled = True
            AddHandler Me.TmrSleepStop.Elapsed, AddressOf TmrSleepStop_Elapsed

            ' The first pass begins 10 seconds after start. With AutoReset False the timer fires
            ' once, so passes do not overlap; TmrEnvio_Elapsed creates and enables the following
            ' timer only when a pass is done.
            Me.TmrEnvio = New Timers.Timer(10000)
            AddHandler Me.TmrEnvio.Elapsed, AddressOf TmrEnvio_Elapsed
            Me.TmrEnvio.AutoReset = False
            Me.TmrEnvio.Enabled = True


        Catch ex As Exception
            CriarEventoDeLog(ex)
            Me.Stop()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the ledger schema (table ArquivosCDR with ID, NomeArquivo and DataInclusao) with one
    ''' seed row and writes it to FTPSendSync.xml. At its call in OnStart the ledger file does not
    ''' exist yet, so the backup step in Finally is skipped there and only the write happens.
    ''' </summary>
    Private Sub CriarDsSync()

        Try

            With Me.dsSync
                .Tables.Add("ArquivosCDR")
                .Tables("ArquivosCDR").Columns.Add("ID")
                .Tables("ArquivosCDR").Columns.Add("NomeArquivo")
                .Tables("ArquivosCDR").Columns.Add("DataInclusao")
            End With

            ' Adicionando Primeira Linha do DataTable
            Dim rw As DataRow = Me.dsSync.Tables("ArquivosCDR").NewRow
            ' The seed row gives the written file a record from which ReadXml can infer the table;
            ' its ID "0" matches a job only if some job row has ID 0.
            rw("ID") = "0"
            rw("NomeArquivo") = "Arquivo.Extensao"
            rw("DataInclusao") = DateTime.Now
            Me.dsSync.Tables("ArquivosCDR").Rows.Add(rw)
            ' DataSetName becomes the root element of the XML written below.
            Me.dsSync.DataSetName = "FTPSync"

        Catch ex As Exception
            Throw ex
        Finally
            ' Before the ledger is overwritten, the existing file is copied to
            ' FTPSendSync_bkp_tmp.xml only when it has more than 10 lines, so a short or truncated
            ' file does not replace an earlier backup.
            If System.IO.File.Exists(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml") Then
                Dim filereader As New System.IO.StreamReader(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml", System.Text.Encoding.Default)
                Dim intLine As Integer = 0
                Dim line As String = filereader.ReadLine()

                ' Counts lines, stopping once the count passes 20: a 5-line file gives intLine 5
                ' (no backup), while a 500-line file stops at 21 (backup taken), so a large file
                ' costs about 22 reads.
                While Not line Is Nothing
                    intLine += 1
                    line = filereader.ReadLine()
                    If intLine > 20 Then
                        line = Nothing
                    End If
                End While

                filereader.Close()
                If intLine > 10 Then
                    System.IO.File.Copy(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml", PastaDeArquivosDeConfiguracao & "\FTPSendSync_bkp_tmp.xml", True)
                End If
            End If

            ' The lock on dsSync serialises this write with the ledger write in TmrEnvio_Elapsed.
            SyncLock Me.dsSync
                Me.dsSync.WriteXml(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml")
            End SyncLock
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        ' mono-service calls OnStop on SIGTERM, and Stop calls it when the service stops itself;
        ' either way its process ends here, and the -l: lock file that mono-service would remove
        ' on its way out goes first, so that the same command starts the service again.
        If Environment.GetCommandLineArgs()(0).EndsWith("mono-service.exe") Then
            ' Substring(3) strips the "-l:" prefix, so "-l:/tmp/ftpsend.lock" deletes
            ' "/tmp/ftpsend.lock". Under any other host the method does nothing.
            For Each Argumento As String In Environment.GetCommandLineArgs()
                If Argumento.StartsWith("-l:") Then File.Delete(Argumento.Substring(3))
            Next
            ' Exit(0) ends the process at once, so under mono-service a Stop call made during a
            ' pass ends that pass along with the process.
            Environment.Exit(0)
        End If
    End Sub

#Region "Inicio do Envio"

    ''' <summary>
    ''' One pass over all jobs, called from TmrEnvio_Elapsed while it holds the lock on dsFTP. It
    ''' first adds optional columns with their defaults, then takes the rows whose TipoColeta is not
    ''' 'DESATIVADA', ordered by ID, and for each row whose interval has elapsed stamps
    ''' UltimaExecucao and runs the branch for its TipoColeta. Errors inside a branch are logged per
    ''' file or per row; anything else ends the pass, and Finally rewrites the job file when any
    ''' cell changed.
    ''' </summary>
    Private Sub Enviararquivos()

        ' Holds the description of the job being processed so the outer catch can name it; before
        ' the first job runs it is Nothing.
        Dim Descricao As String

        Try
            Dim blnFalha As Boolean = False

            If blnFullLog Then CriarEventoDeLog(New Exception("Iniciando Envio"))

            ' FingerPrint is read by both SFTP branches, so the column must exist even when the
            ' file has none; the new cells are DBNull.
            If Me.dsFTP.Tables("Conf").Columns.Contains("FingerPrint") = False Then
                Me.dsFTP.Tables("Conf").Columns.Add("FingerPrint")
            End If

            ' When the column is first added, every existing row gets True, so existing jobs keep
            ' passive mode. Setting those cells marks the rows changed, and the Finally block then
            ' writes the defaults into the job file.
            If Me.dsFTP.Tables("Conf").Columns.Contains("FTPPassivo") = False Then
                Me.dsFTP.Tables("Conf").Columns.Add("FTPPassivo")
                For Each r As DataRow In Me.dsFTP.Tables("Conf").Rows
                    r("FTPPassivo") = True
                Next

            End If

            ' Existing jobs default to binary transfers when the column is first added.
            If Me.dsFTP.Tables("Conf").Columns.Contains("FTPBinario") = False Then
                Me.dsFTP.Tables("Conf").Columns.Add("FTPBinario")
                For Each r As DataRow In Me.dsFTP.Tables("Conf").Rows
                    r("FTPBinario") = True
                Next
            End If

            ' Existing jobs default to plain FTP without TLS when the column is first added.
            If Me.dsFTP.Tables("Conf").Columns.Contains("UtilizaTLS") = False Then
                Me.dsFTP.Tables("Conf").Columns.Add("UtilizaTLS")
                For Each r As DataRow In Me.dsFTP.Tables("Conf").Rows
                    r("UtilizaTLS") = False
                Next
            End If

            Dim dr() As DataRow
            ' Disabled jobs are dropped here, before any interval check; the remaining rows run in
            ' ascending ID order within one pass.
            dr = Me.dsFTP.Tables("Conf").Select("TipoColeta <> 'DESATIVADA'", "ID Asc")

            For intRow As Integer = 0 To dr.Length - 1
                Dim r As DataRow = dr(intRow)

                blnFalha = False

                ' Checked before each job so a stop request is honoured between jobs; under
                ' mono-service it can end the process here.
                VerificarArquivoDeStop()
                If blnFullLog Then CriarEventoDeLog(New Exception("For nas Coletas - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                ' DataTable column lookup falls back to a case-insensitive match, so
                ' "Ultimaexecucao" reads UltimaExecucao. A value there that cannot convert to Date
                ' throws, and the outer catch then ends the whole pass.
                If IntervaloExcedido(r("Intervalo"), r("Ultimaexecucao")) Then

                    'Atualizando Ultima Execução
                    r("UltimaExecucao") = DateTime.Now
                    If blnFullLog Then CriarEventoDeLog(New Exception("Inicio da Coleta  - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                    ' Catch-all branch: any TipoColeta not named in this list (the log text calls
                    ' it serial/TCP) uploads every eligible file of Destino into PastaRemota over
                    ' FTP or FTPS and moves each sent file into Destino\bkp.
                    If (r("TipoColeta") <> "GET-HTTP") And (r("TipoColeta") <> "sFTP") And (r("TipoColeta") <> "sFTP Sync") And (r("TipoColeta") <> "FTP Sync") And (r("TipoColeta") <> "FTP") And (r("TipoColeta") <> "DESATIVADA") And (r("TipoColeta") <> "APENAS ENVIO") And (r("TipoColeta") <> "APENAS ENVIO (LIMITADO)") And (r("TipoColeta") <> "Microsoft SQL 2005/2008") And (r("TipoColeta") <> "MySQL") Then


                        If blnFullLog Then CriarEventoDeLog(New Exception("Envio Simples (Serial/TCP)  - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                        ' Destino is the local folder whose files are sent; a missing folder, a
                        ' DBNull FTPServer or an empty FTPServer skips the job without a log
                        ' entry.
                        If Directory.Exists(r("Destino")) Then

                            If Not IsDBNull(r("FTPServer")) Then
                                If r("FTPServer") <> "" Then

                                    Descricao = r("DescricaoColeta").ToString

                                    Try

                                        'Abertura do FTP Corrente
                                        Dim intArquivosEnviados As Short = 0
                                        Dim blnDeOntem As Boolean

                                        ' When the column does not exist it is added (so later
                                        ' rows read it as DBNull) and this row uses True; a DBNull
                                        ' cell also counts as True.
                                        If Not Me.dsFTP.Tables("Conf").Columns.Contains("DeOntem") Then
                                            Me.dsFTP.Tables("Conf").Columns.Add("DeOntem")
                                            blnDeOntem = True
                                        Else
                                            blnDeOntem = IsDBNull(r("DeOntem")) OrElse r("DeOntem")
                                        End If

                                        If intArquivosEnviados = 200 Then
                                            Exit For
                                        Else
                                            intArquivosEnviados = intArquivosEnviados + 1
                                        End If

                                        ' FTPServer may carry a port after a colon: "host:2121"
                                        ' gives server "host" and port 2121, while "host" alone
                                        ' uses 21. A non-numeric port fails the conversion and the
                                        ' row's catch logs it.
                                        Dim FTPClientPort As Integer = 21
                                        Dim FTPClientServer As String = r("FTPServer").ToString

                                        If r("FTPServer").ToString.Contains(":") Then
                                            FTPClientServer = r("FTPServer").ToString.Split(":")(0)
                                            FTPClientPort = r("FTPServer").ToString.Split(":")(1)
                                        End If


                                        ' Explicit TLS is used only when UtilizaTLS is True; the
                                        ' server certificate is then judged by
                                        ' stFtp_ValidateServerCertificate.
                                        If Not IsDBNull(r("UtilizaTLS")) Then
                                            If r("UtilizaTLS") = True Then
                                                stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort, Starksoft.Net.Ftp.FtpSecurityProtocol.Tls1OrSsl3Explicit)
                                            Else
                                                stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)
                                            End If
                                        Else
                                            stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)
                                        End If

                                        ' A DBNull cell leaves the client library's own default
                                        ' transfer type; the same holds for the mode below.
                                        If Not IsDBNull(r("FTPBinario")) Then
                                            If r("FTPBinario") Then
                                                stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.Binary
                                            Else
                                                stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.ASCII
                                            End If
                                        End If

                                        If Not IsDBNull(r("FTPPassivo")) Then
                                            If r("FTPPassivo") Then
                                                stFtp.DataTransferMode = Starksoft.Net.Ftp.TransferMode.Passive
                                            Else
                                                stFtp.DataTransferMode = Starksoft.Net.Ftp.TransferMode.Active
                                            End If
                                        End If

                                        ' The connection timeout setting feeds CommandTimeout, and
                                        ' the TimeoutComandoFTP value feeds TransferTimeout.
                                        stFtp.CommandTimeout = intTimeoutConexao
                                        stFtp.TransferTimeout = intTimeoutTransmissao

                                        stFtp.Open(r("Usuario"), r("Senha"))

                                        ' Uploads below use the bare file name, so they land in
                                        ' this remote working directory.
                                        stFtp.ChangeDirectory(r("PastaRemota"))

                                        ' With no Bandwidth value the limit is the text "700",
                                        ' converted to the property's numeric type; the same limit
                                        ' applies to both directions.
                                        stFtp.MaxDownloadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))
                                        stFtp.MaxUploadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))

                                        If Not System.IO.Directory.GetFiles(r("Destino")) Is Nothing Then

                                            For Each Arquivo As String In System.IO.Directory.GetFiles(r("Destino"))

                                                ' Files ending in .tmp and files another process
                                                ' holds open (see FileInUse) are left for a later
                                                ' pass.
                                                If Not Arquivo.EndsWith(".tmp") Then
                                                    If Not FileInUse(Arquivo) Then

                                                        ' The trailing backslash is written back into the
                                                        ' row, which keeps the later Destino & "bkp" paths
                                                        ' correct and is saved with the job file.
                                                        If Not r("Destino").ToString.Trim.EndsWith("\") Then r("Destino") = r("Destino").ToString.Trim + "\"
                                                        Dim PastaCorrente As String = r("Destino")

                                                        Try
                                                            Dim Caminho As String = (PastaCorrente & Arquivo)

                                                            ' Uploads under the local file name into the current
                                                            ' remote directory.
                                                            stFtp.PutFile(Arquivo, Path.GetFileName(Arquivo), Starksoft.Net.Ftp.FileAction.Create)

                                                            If blnFullLog Then CriarEventoDeLog(New Exception("Enviado Arquivo " & Caminho & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                                                            If Not r("Destino").ToString.Trim.EndsWith("\") Then r("Destino") = r("Destino").ToString.Trim + "\"

                                                            ' Sent files are moved into Destino\bkp so the next
                                                            ' pass does not send them again. If a file of that
                                                            ' name is already there, the Move throws, the error
                                                            ' is logged, and the file stays in Destino to be
                                                            ' sent again next time.
                                                            If Not Directory.Exists(r("Destino") & "bkp") Then
                                                                Directory.CreateDirectory(r("Destino") & "bkp")
                                                            End If

                                                            PastaCorrente = r("Destino") & "bkp\" & Path.GetFileName(Arquivo)

                                                            System.IO.File.Move(Arquivo, PastaCorrente)

                                                            ' The stop marker is checked after each sent file as
                                                            ' well as between jobs.
                                                            VerificarArquivoDeStop()

                                                        Catch Ex As Exception

                                                            CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " | " & Arquivo & " | " & Ex.Message, Ex))
                                                            blnFalha = True

                                                        End Try
                                                    End If
                                                End If
                                            Next
                                            ' Close is reached only when the loop finishes; an
                                            ' exception outside the per-file catch goes to the row
                                            ' catch, which disposes the client instead.
                                            stFtp.Close()
                                        End If
                                    Catch Ex As Exception

                                        ' Row-level failures (connection, login, directory change,
                                        ' listing) are logged with an empty file field, and the
                                        ' pass moves on to the next job.
                                        CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " |  | " & Ex.Message, Ex))
                                        stFtp.Dispose()
                                        GC.Collect()
                                        blnFalha = True
                                        VerificarArquivoDeStop()

                                    End Try
                                End If
                            End If
                        End If

                    ElseIf (r("TipoColeta") = "FTP Sync") Then

                        ' Download job: lists PastaRemota (deep when Recursivo is set), fetches
                        ' each new matching file into Destino\Tmp_download, checks it, moves it
                        ' into Destino or a mirrored subfolder and records it in the ledger, so
                        ' the same file with the same modification time is not fetched again.
                        Descricao = r("DescricaoColeta").ToString

                        If Directory.Exists(r("Destino")) Then
                            If Not IsDBNull(r("FTPServer")) Then
                                If r("FTPServer") <> "" Then

                                    Try
                                        Dim blnDeOntem As Boolean

                                        If Not Me.dsFTP.Tables("Conf").Columns.Contains("DeOntem") Then
                                            Me.dsFTP.Tables("Conf").Columns.Add("DeOntem")
                                            blnDeOntem = True
                                        Else
                                            blnDeOntem = IsDBNull(r("DeOntem")) OrElse r("DeOntem")
                                        End If

                                        Dim FTPClientPort As Integer = 21
                                        Dim FTPClientServer As String = r("FTPServer").ToString

                                        If r("FTPServer").ToString.Contains(":") Then
                                            FTPClientServer = r("FTPServer").ToString.Split(":")(0)
                                            FTPClientPort = r("FTPServer").ToString.Split(":")(1)
                                        End If

                                        stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)

                                        If Not IsDBNull(r("UtilizaTLS")) Then
                                            If r("UtilizaTLS") = True Then
                                                stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort, Starksoft.Net.Ftp.FtpSecurityProtocol.Tls1OrSsl3Explicit)
                                            Else
                                                stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)
                                            End If
                                        Else
                                            stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)
                                        End If

                                        If Not IsDBNull(r("FTPBinario")) Then
                                            If r("FTPBinario") Then
                                                stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.Binary
                                            Else
                                                stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.ASCII
                                            End If
                                        End If

                                        If Not IsDBNull(r("FTPPassivo")) Then
                                            If r("FTPPassivo") Then
                                                stFtp.DataTransferMode = Starksoft.Net.Ftp.TransferMode.Passive
                                            Else
                                                stFtp.DataTransferMode = Starksoft.Net.Ftp.TransferMode.Active
                                            End If
                                        End If

                                        stFtp.CommandTimeout = intTimeoutConexao
                                        stFtp.TransferTimeout = intTimeoutTransmissao

                                        ' These two timeouts, 10 minutes and 2 minutes, are set
                                        ' only in this branch.
                                        stFtp.FxpTransferTimeout = 600000
                                        stFtp.TcpTimeout = 120000

                                        stFtp.Open(r("Usuario"), r("Senha"))

                                        stFtp.MaxDownloadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))
                                        stFtp.MaxUploadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))

                                        stFtp.ChangeDirectory(r("PastaRemota"))

                                        ' Normalising Destino first makes the staging folder
                                        ' Destino\Tmp_download\ rather than a sibling of Destino.
                                        If Not r("Destino").ToString.Trim.EndsWith("\") Then r("Destino") = r("Destino").ToString.Trim + "\"
                                        Dim CaminhoProvisorio As String = r("Destino") & "Tmp_download\"

                                        If Not Directory.Exists(CaminhoProvisorio) Then
                                            Directory.CreateDirectory(CaminhoProvisorio)
                                        End If

                                        ' Staging is emptied before listing because downloads use
                                        ' FileAction.CreateNew, which fails when a file of the
                                        ' same name is left over from an interrupted pass.
                                        For Each Arquivo As String In System.IO.Directory.GetFiles(CaminhoProvisorio)
                                            System.IO.File.Delete(Arquivo)
                                        Next

                                        Dim DataInicial As Date

                                        ' Cut-off for remote files: ten years back when
                                        ' IgnorarArquivos is DBNull, otherwise the date
                                        ' IgnorarDesdeQuando gives, so "7 Dias" means seven days
                                        ' before now.
                                        If IsDBNull(r("IgnorarArquivos")) Then
                                            DataInicial = DateTime.Now.AddYears(-10)
                                        Else
                                            DataInicial = IgnorarDesdeQuando(r("IgnorarArquivos"))
                                        End If

                                        If Not stFtp.IsConnected Then
                                            stFtp.Open(r("Usuario"), r("Senha"))
                                        End If

                                        ' Recursivo selects the deep listing, which returns the
                                        ' entries of every subfolder as well as their directories.
                                        If r("Recursivo") Then

                                            For Each item As Starksoft.Net.Ftp.FtpItem In stFtp.GetDirListDeep(r("PastaRemota"))

                                                ' The connection can drop during a long loop; Reopen
                                                ' reconnects before the item is used.
                                                If Not stFtp.IsConnected Then stFtp.Reopen()

                                                VerificarArquivoDeStop()

                                                ' With CopiarEstrutura set, each remote directory in
                                                ' the deep listing gets a matching local folder
                                                ' under Destino, with "/" turned into "\", so a name
                                                ' "a/b" becomes Destino & "a\b".
                                                If item.ItemType = Starksoft.Net.Ftp.FtpItemType.Directory Then

                                                    Dim sub_destino As String = r("Destino")

                                                    If Not IsDBNull(r("CopiarEstrutura")) AndAlso r("CopiarEstrutura") = True Then
                                                        sub_destino &= item.Name.Replace("/", "\")
                                                        If Not Directory.Exists(sub_destino) Then
                                                            Directory.CreateDirectory(sub_destino)
                                                        End If
                                                    End If

                                                End If

                                                ' A file qualifies when modified on or after the
                                                ' cut-off, or when its modification date reads
                                                ' 0001-01-01, the default DateTime.MinValue; such
                                                ' files are not excluded by age.
                                                If (item.ItemType = Starksoft.Net.Ftp.FtpItemType.File) And ((item.Modified >= DataInicial) Or (item.Modified.ToString("yyyy-MM-dd") = "0001-01-01")) Then

                                                    Dim baixarArquivo As Integer = 0

                                                    ' With DeOntem on, only files whose modification
                                                    ' date (date part only) is yesterday or earlier are
                                                    ' taken: if today is the 10th, a file modified on
                                                    ' the 9th at 23:59 is fetched and one modified on
                                                    ' the 10th waits until the next day. With DeOntem
                                                    ' off the date does not matter.
                                                    If blnDeOntem Then
                                                        If CDate(item.Modified.ToString("yyyy-MM-dd")) <= CDate(Date.Now.AddDays(-1).ToString("yyyy-MM-dd")) Then
                                                            baixarArquivo = 1
                                                        End If
                                                    End If

                                                    If baixarArquivo = 1 Or blnDeOntem = False Then

                                                        ' Ledger lookup by job ID, file name and
                                                        ' modification time in the same "yyyy-MM-dd
                                                        ' HH:mm:ss" text stored below, so a file changed on
                                                        ' the server counts as new. Single quotes are
                                                        ' doubled for the DataTable expression syntax, so a
                                                        ' name a'b.txt is matched as 'a''b.txt'.
                                                        If dsSync.Tables(0).Select("ID = '" & r("ID").ToString.Replace("'", "''") & "' And NomeArquivo = '" & item.Name.Replace("'", "''") & "' And DataInclusao = '" & item.Modified.ToString("yyyy-MM-dd HH:mm:ss") & "'").Length = 0 Then


                                                            ' FiltroDeTipos must contain a "*": the text before
                                                            ' the first star must start the name and the text
                                                            ' after it must end it, case-insensitively.
                                                            ' "CDR*.csv" accepts "cdr_01.CSV"; "*" alone accepts
                                                            ' every name; a filter without a star downloads
                                                            ' nothing in this branch.
                                                            If r("FiltroDeTipos").ToString.IndexOf("*") >= 0 Then

                                                                If item.Name.ToLower.StartsWith(Split(r("FiltroDeTipos"), "*")(0).ToLower) And item.Name.ToLower.EndsWith(Split(r("FiltroDeTipos"), "*")(1).ToLower) Then

                                                                    Try
                                                                        If Not stFtp.IsConnected Then stFtp.Reopen()

                                                                        'Start Download and Copy the file to local Folder
                                                                        stFtp.GetFile(item.FullPath, (CaminhoProvisorio & item.Name), Starksoft.Net.Ftp.FileAction.CreateNew)

                                                                        If blnFullLog Then CriarEventoDeLog(New Exception("Baixado Arquivo " & item.Name & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                                                                        ' With CopiarEstrutura the file goes into the local
                                                                        ' mirror of its remote parent folder, created on
                                                                        ' demand; otherwise it goes straight into Destino.
                                                                        Dim sub_destino As String = r("Destino")

                                                                        If Not IsDBNull(r("CopiarEstrutura")) AndAlso r("CopiarEstrutura") = True Then

                                                                            sub_destino &= item.ParentPath.Replace("/", "\")
                                                                            If Not Directory.Exists(sub_destino) Then
                                                                                Directory.CreateDirectory(sub_destino)
                                                                            End If

                                                                        End If

                                                                        ' Only binary transfers are checked against the
                                                                        ' listed size, since ASCII mode can change line
                                                                        ' endings and so the byte count. On a mismatch the
                                                                        ' staged copy is deleted and no ledger row is added,
                                                                        ' so the file is tried again next pass.
                                                                        If stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.Binary Then
                                                                            If item.Size = New IO.FileInfo(CaminhoProvisorio & item.Name).Length Then
                                                                                ' File.Move throws when the target exists, so an
                                                                                ' older local copy is deleted first and the new
                                                                                ' download takes its place.
                                                                                If System.IO.File.Exists(sub_destino & item.Name) Then System.IO.File.Delete(sub_destino & item.Name)
                                                                                System.IO.File.Move(CaminhoProvisorio & item.Name, sub_destino & item.Name)

                                                                                ' This ledger row is what keeps the file, with this
                                                                                ' modification time, from being fetched again.
                                                                                Dim rw As DataRow = Me.dsSync.Tables(0).NewRow
                                                                                rw("NomeArquivo") = item.Name
                                                                                rw("DataInclusao") = item.Modified.ToString("yyyy-MM-dd HH:mm:ss")
                                                                                rw("ID") = r("ID")

                                                                                Me.dsSync.Tables(0).Rows.Add(rw)


                                                                            Else
                                                                                System.IO.File.Delete(CaminhoProvisorio & item.Name)
                                                                            End If

                                                                        Else

                                                                            If System.IO.File.Exists(sub_destino & item.Name) Then System.IO.File.Delete(sub_destino & item.Name)
                                                                            System.IO.File.Move(CaminhoProvisorio & item.Name, sub_destino & item.Name)

                                                                            Dim rw As DataRow = Me.dsSync.Tables(0).NewRow
                                                                            rw("NomeArquivo") = item.Name
                                                                            rw("DataInclusao") = item.Modified.ToString("yyyy-MM-dd HH:mm:ss")
                                                                            rw("ID") = r("ID")

                                                                            Me.dsSync.Tables(0).Rows.Add(rw)

                                                                        End If

                                                                    Catch Ex As Exception

                                                                        ' A failed file is logged and skipped; the loop
                                                                        ' continues, and with no ledger row the file is
                                                                        ' tried again next pass.
                                                                        CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " | " & item.Name & " | " & Ex.Message, Ex))

                                                                    End Try


                                                                End If
                                                            End If

                                                        End If

                                                    End If

                                                End If

                                            Next

                                        Else

                                            ' Non-recursive listing of PastaRemota only; files go
                                            ' straight into Destino, since CopiarEstrutura is not
                                            ' used on this path.
                                            For Each item As Starksoft.Net.Ftp.FtpItem In stFtp.GetDirList(r("PastaRemota"))

                                                If Not stFtp.IsConnected Then stFtp.Reopen()

                                                VerificarArquivoDeStop()

                                                If ((item.ItemType = Starksoft.Net.Ftp.FtpItemType.File) And ((item.Modified >= DataInicial) Or (item.Modified.ToString("yyyy-MM-dd") = "0001-01-01"))) Then

                                                    Dim baixarArquivo As Integer = 0

                                                    If blnDeOntem Then
                                                        If CDate(item.Modified.ToString("yyyy-MM-dd")) <= CDate(Date.Now.AddDays(-1).ToString("yyyy-MM-dd")) Then
                                                            baixarArquivo = 1
                                                        End If
                                                    End If

                                                    If baixarArquivo = 1 Or blnDeOntem = False Then

                                                        If dsSync.Tables(0).Select("ID = '" & r("ID").ToString.Replace("'", "''") & "' And NomeArquivo = '" & item.Name.Replace("'", "''") & "' And DataInclusao = '" & item.Modified.ToString("yyyy-MM-dd HH:mm:ss") & "'").Length = 0 Then

                                                            Try
                                                                If r("FiltroDeTipos").ToString.IndexOf("*") >= 0 Then

                                                                    If item.Name.ToLower.StartsWith(Split(r("FiltroDeTipos"), "*")(0).ToLower) And item.Name.ToLower.EndsWith(Split(r("FiltroDeTipos"), "*")(1).ToLower) Then

                                                                        If Not stFtp.IsConnected Then stFtp.Reopen()

                                                                        ' Whether or not a local file of that name exists,
                                                                        ' and whatever its size, the file is downloaded into
                                                                        ' staging with CreateNew.
                                                                        Dim ArquivoLocal As System.IO.FileInfo = New System.IO.FileInfo(r("Destino") & item.Name)

                                                                        If Not System.IO.File.Exists(r("Destino") & item.Name) Then
                                                                            stFtp.GetFile(item.FullPath, (CaminhoProvisorio & item.Name), Starksoft.Net.Ftp.FileAction.CreateNew)
                                                                        ElseIf System.IO.File.Exists(r("Destino") & item.Name) And item.Size > ArquivoLocal.Length Then
                                                                            stFtp.GetFile(item.FullPath, (CaminhoProvisorio & item.Name), Starksoft.Net.Ftp.FileAction.CreateNew)
                                                                        Else
                                                                            stFtp.GetFile(item.FullPath, (CaminhoProvisorio & item.Name), Starksoft.Net.Ftp.FileAction.CreateNew)

                                                                        End If

                                                                        If blnFullLog Then CriarEventoDeLog(New Exception("Baixado Arquivo " & item.Name & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))


                                                                        ' Same size check and ledger recording as the
                                                                        ' recursive path: binary downloads must match the
                                                                        ' listed size, ASCII downloads are accepted as they
                                                                        ' are.
                                                                        If stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.Binary Then

                                                                            If item.Size = New IO.FileInfo(CaminhoProvisorio & item.Name).Length Then
                                                                                If System.IO.File.Exists(r("Destino") & item.Name) Then System.IO.File.Delete(r("Destino") & item.Name)
                                                                                System.IO.File.Move(CaminhoProvisorio & item.Name, r("Destino") & item.Name)

                                                                                Dim rw As DataRow = Me.dsSync.Tables(0).NewRow
                                                                                rw("NomeArquivo") = item.Name
                                                                                rw("DataInclusao") = item.Modified.ToString("yyyy-MM-dd HH:mm:ss")
                                                                                rw("ID") = r("ID")

                                                                                Me.dsSync.Tables(0).Rows.Add(rw)
                                                                            Else
                                                                                System.IO.File.Delete(CaminhoProvisorio & item.Name)
                                                                            End If
                                                                        Else
                                                                            If System.IO.File.Exists(r("Destino") & item.Name) Then System.IO.File.Delete(r("Destino") & item.Name)
                                                                            System.IO.File.Move(CaminhoProvisorio & item.Name, r("Destino") & item.Name)

                                                                            Dim rw As DataRow = Me.dsSync.Tables(0).NewRow
                                                                            rw("NomeArquivo") = item.Name
                                                                            rw("DataInclusao") = item.Modified.ToString("yyyy-MM-dd HH:mm:ss")
                                                                            rw("ID") = r("ID")

                                                                            Me.dsSync.Tables(0).Rows.Add(rw)


                                                                        End If
                                                                    End If
                                                                End If

                                                            Catch Ex As Exception
                                                                CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " | " & item.Name & " | " & Ex.Message, Ex))
                                                            End Try
                                                        End If
                                                    End If
                                                End If


                                            Next


                                        End If
                                        ' Close after the full listing; when anything at row level
                                        ' fails, the catch below disposes the client instead.
                                        stFtp.Close()

                                    Catch Ex As Exception

                                        ' The client is disposed and a collection forced before
                                        ' the failure is logged with its stack trace; the pass
                                        ' then goes on with the next job.
                                        stFtp.Dispose()
                                        GC.Collect()
                                        CriarEventoDeLog(New Exception(r("DescricaoColeta") & " | " & " | " & Ex.Message & Ex.StackTrace, Ex))
                                        blnFalha = True
                                    End Try
                                End If
                            End If
                        End If

                    ElseIf (r("TipoColeta") = "sFTP Sync") Then

                        ' SFTP download job through WinSCP: opens a session with the row's
                        ' credentials, lists PastaRemota and hands the listing to
                        ' BaixarArquivosWinSCP, which walks it (into subfolders when Recursivo is
                        ' set), filters, downloads through Tmp_download and records each file in
                        ' the ledger.
                        Descricao = r("DescricaoColeta").ToString

                        If Directory.Exists(r("Destino")) Then
                            If Not IsDBNull(r("FTPServer")) Then
                                If r("FTPServer") <> "" Then

                                    Try
                                        Dim blnDeOntem As Boolean

                                        If Not Me.dsFTP.Tables("Conf").Columns.Contains("DeOntem") Then
                                            Me.dsFTP.Tables("Conf").Columns.Add("DeOntem")
                                            blnDeOntem = True
                                        Else
                                            blnDeOntem = IsDBNull(r("DeOntem")) OrElse r("DeOntem")
                                        End If

                                        ' SFTP defaults to port 22; "host:2222" gives server
                                        ' "host" and port 2222.
                                        Dim sFTPClientPort As Integer = 22
                                        Dim sFTPClientServer As String = r("FTPServer").ToString

                                        If r("FTPServer").ToString.Contains(":") Then
                                            sFTPClientServer = r("FTPServer").ToString.Split(":")(0)
                                            sFTPClientPort = r("FTPServer").ToString.Split(":")(1)
                                        End If

                                        Dim options As WinSCP.SessionOptions = New WinSCP.SessionOptions

                                        With options
                                            .Protocol = WinSCP.Protocol.Sftp
                                            .HostName = sFTPClientServer
                                            .UserName = r("Usuario")
                                            .Password = r("Senha")
                                            .PortNumber = sFTPClientPort
                                            ' A fingerprint in the row becomes the expected SSH
                                            ' host key, which WinSCP compares with the server's
                                            ' key when the session opens.
                                            If r("FingerPrint") <> "" Then
                                                .SshHostKeyFingerprint = r("FingerPrint")
                                            Else
                                                .GiveUpSecurityAndAcceptAnySshHostKey = False
                                            End If

                                            ' The connection timeout, in milliseconds, applies to
                                            ' the WinSCP session.
                                            .TimeoutInMilliseconds = intTimeoutConexao

                                        End With


                                        ' Staging folder for this job, emptied below as in the FTP
                                        ' Sync branch so leftovers do not collide with new
                                        ' downloads.
                                        Dim CaminhoProvisorio As String = r("Destino") & "Tmp_download\"

                                        If Not Directory.Exists(CaminhoProvisorio) Then
                                            Directory.CreateDirectory(CaminhoProvisorio)
                                        End If

                                        For Each Arquivo As String In System.IO.Directory.GetFiles(CaminhoProvisorio)
                                            System.IO.File.Delete(Arquivo)
                                        Next

                                        Dim DataInicial As Date

                                        ' Cut-off handed to BaixarArquivosWinSCP, which skips
                                        ' files last written before it.
                                        If IsDBNull(r("IgnorarArquivos")) Then
                                            DataInicial = DateTime.Now.AddYears(-10)
                                        Else
                                            DataInicial = IgnorarDesdeQuando(r("IgnorarArquivos"))
                                        End If

                                        ' The Using block ends the WinSCP session even when
                                        ' listing or downloading throws; the exception then
                                        ' reaches the row catch.
                                        Using session As New WinSCP.Session

                                            'Connecting Target FTP via WinSCP
                                            session.Open(options)

                                            ' Only the top remote folder is listed here;
                                            ' subfolders are listed inside BaixarArquivosWinSCP
                                            ' when Recursivo is set.
                                            Dim pastaDeLeitura As WinSCP.RemoteDirectoryInfo = session.ListDirectory(r("PastaRemota"))

                                            BaixarArquivosWinSCP(r("Destino"), CaminhoProvisorio, r("PastaRemota"), pastaDeLeitura, DataInicial, r, blnDeOntem, session)

                                            session.Abort()
                                            session.Dispose()

                                        End Using

                                    Catch Ex As Exception

                                        ' Logged with the message only, without the inner
                                        ' exception or stack trace.
                                        CriarEventoDeLog(New Exception(r("DescricaoColeta") & " | " & " | " & Ex.Message))
                                        blnFalha = True

                                    End Try
                                End If
                            End If
                        End If

                    ElseIf r("TipoColeta") = "FTP" Then

                        ' FTP download job that marks files on the server instead of using the
                        ' ledger: each matching file is renamed to BAIXANDO_<date>_name,
                        ' downloaded, size-checked, renamed to BAIXADO_<date_time>_name and moved
                        ' locally under its original name. Names starting with BAIXADO are skipped
                        ' in later listings, so a remote file that completes is fetched once.
                        Descricao = r("DescricaoColeta").ToString

                        If Directory.Exists(r("Destino")) Then

                            If Not IsDBNull(r("FTPServer")) Then
                                If r("FTPServer") <> "" Then

                                    Try

                                        Dim FTPClientPort As Integer = 21
                                        Dim FTPClientServer As String = r("FTPServer").ToString

                                        If r("FTPServer").ToString.Contains(":") Then
                                            FTPClientServer = r("FTPServer").ToString.Split(":")(0)
                                            FTPClientPort = r("FTPServer").ToString.Split(":")(1)
                                        End If

                                        ' UtilizaTLS is read here without a DBNull test, and
                                        ' FTPPassivo and FTPBinario are not consulted; passive
                                        ' mode is set below regardless of the row.
                                        If r("UtilizaTLS") = True Then
                                            stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort, Starksoft.Net.Ftp.FtpSecurityProtocol.Tls1OrSsl3Explicit)
                                        Else
                                            stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)
                                        End If

                                        ' Only the command timeout is set in this branch; the
                                        ' transfer timeout keeps the library's value.
                                        stFtp.CommandTimeout = intTimeoutConexao

                                        stFtp.Open(r("Usuario"), r("Senha"))

                                        stFtp.MaxDownloadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))
                                        stFtp.MaxUploadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))

                                        stFtp.ChangeDirectory(r("PastaRemota"))

                                        stFtp.DataTransferMode = Starksoft.Net.Ftp.TransferMode.Passive

                                        If Not r("Destino").ToString.EndsWith("\") Then r("Destino") = r("Destino").ToString & "\"

                                        Dim CaminhoProvisorio As String = r("Destino") & "Tmp_download\"

                                        If Not Directory.Exists(CaminhoProvisorio) Then
                                            Directory.CreateDirectory(CaminhoProvisorio)
                                        End If

                                        Dim DataInicial As Date

                                        If IsDBNull(r("IgnorarArquivos")) Then
                                            DataInicial = DateTime.Now.AddYears(-10)
                                        Else
                                            DataInicial = IgnorarDesdeQuando(r("IgnorarArquivos"))
                                        End If

                                        For Each item As Starksoft.Net.Ftp.FtpItem In stFtp.GetDirList(r("PastaRemota"))
                                            ' There is no exception for an unset modification date
                                            ' here: an entry whose date reads 0001-01-01 is older
                                            ' than any cut-off and is skipped.
                                            If (item.Modified >= DataInicial) Then
                                                If r("FiltroDeTipos").ToString.IndexOf("*") >= 0 Then
                                                    ' Same prefix/suffix filter as FTP Sync, and names
                                                    ' starting with "BAIXADO" (already fetched) are
                                                    ' excluded.
                                                    If item.Name.ToLower.StartsWith(Split(r("FiltroDeTipos"), "*")(0).ToLower) And item.Name.ToLower.EndsWith(Split(r("FiltroDeTipos"), "*")(1).ToLower) And Not item.Name.StartsWith("BAIXADO") Then


                                                        If (System.IO.File.Exists(CaminhoProvisorio & item.Name)) Then System.IO.File.Delete(CaminhoProvisorio & item.Name)

                                                        Dim strNomeOriginal As String = item.Name
                                                        ' For "data.csv" the in-progress name is "BAIXANDO_"
                                                        ' + yyyy-MM-dd + "_data.csv" and the finished name
                                                        ' "BAIXADO_" + yyyy-MM-dd_HHmmss + "_data.csv"; the
                                                        ' time part keeps finished names apart within one
                                                        ' day.
                                                        Dim strNomeTemporarioBaixando As String = "BAIXANDO_" & Date.Now.ToString("yyyy-MM-dd") & "_" & item.Name
                                                        Dim strNomeTemporarioBaixado As String = "BAIXADO_" & Date.Now.ToString("yyyy-MM-dd_HHmmss") & "_" & strNomeOriginal

                                                        'Renomear para indicar em progresso
                                                        stFtp.Rename(item.Name, strNomeTemporarioBaixando)
                                                        ' Remote path of the renamed file: the listed full
                                                        ' path with the original name replaced by the
                                                        ' in-progress name.
                                                        Dim caminhoRemotoTmp As String = item.FullPath.Replace(item.Name, strNomeTemporarioBaixando)

                                                        'Iniciar download
                                                        stFtp.GetFile(caminhoRemotoTmp, CaminhoProvisorio & strNomeTemporarioBaixando)

                                                        If (blnFullLog) Then CriarEventoDeLog(New Exception("Baixado Arquivo " & item.Name & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                                                        ' On a size mismatch the local copy is deleted and
                                                        ' the remote file keeps its BAIXANDO_ name.
                                                        If item.Size = New IO.FileInfo(CaminhoProvisorio & strNomeTemporarioBaixando).Length Then

                                                            'Nomear como baixado
                                                            stFtp.Rename(strNomeTemporarioBaixando, strNomeTemporarioBaixado)

                                                            ' The local copy gets the original name; if a file
                                                            ' of that name is already in Destino the Move throws
                                                            ' and the row's catch ends this job's loop for the
                                                            ' pass.
                                                            System.IO.File.Move(CaminhoProvisorio & strNomeTemporarioBaixando, r("Destino") & strNomeOriginal)

                                                        Else

                                                            System.IO.File.Delete(CaminhoProvisorio & strNomeTemporarioBaixando)
                                                        End If
                                                    End If

                                                End If
                                            End If

                                        Next

                                        stFtp.Close()

                                    Catch Ex As Exception

                                        ' The connection is closed before logging; the pass
                                        ' continues with the next job.
                                        If stFtp.IsConnected Then stFtp.Close()

                                        CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " | " & " | " & Ex.Message, Ex))
                                        blnFalha = True

                                    End Try
                                End If
                            End If
                        End If

                    ElseIf r("TipoColeta") = "sFTP" Then

                        ' SFTP download job that, like the FTP branch, claims files on the server
                        ' by renaming them: each matching top-level file becomes
                        ' BAIXADO_<date_time>_name remotely, is downloaded under that name into
                        ' staging and moved into Destino keeping the BAIXADO_ name. Only
                        ' PastaRemota itself is read and no ledger row is written.
                        Descricao = r("DescricaoColeta").ToString

                        ' Kept as text for building remote paths with "/".
                        Dim PastaRemota As String = r("PastaRemota")

                        If Directory.Exists(r("Destino")) Then
                            If Not IsDBNull(r("FTPServer")) Then
                                If r("FTPServer") <> "" Then

                                    Try

                                        Dim sFTPClientPort As Integer = 22
                                        Dim sFTPClientServer As String = r("FTPServer").ToString

                                        If r("FTPServer").ToString.Contains(":") Then
                                            sFTPClientServer = r("FTPServer").ToString.Split(":")(0)
                                            sFTPClientPort = r("FTPServer").ToString.Split(":")(1)
                                        End If

                                        Dim options As WinSCP.SessionOptions = New WinSCP.SessionOptions

                                        With options
                                            .Protocol = WinSCP.Protocol.Sftp
                                            .HostName = sFTPClientServer
                                            .UserName = r("Usuario")
                                            .Password = r("Senha")
                                            .PortNumber = sFTPClientPort
                                            If r("FingerPrint") <> "" Then
                                                .SshHostKeyFingerprint = r("FingerPrint")
                                            Else
                                                .GiveUpSecurityAndAcceptAnySshHostKey = False
                                            End If

                                            .TimeoutInMilliseconds = intTimeoutConexao

                                        End With

                                        ' Destino is normalised so the staging and destination
                                        ' paths below get a single separator.
                                        If Not r("Destino").ToString.EndsWith("\") Then r("Destino") = r("Destino").ToString & "\"

                                        Dim CaminhoProvisorio As String = r("Destino") & "Tmp_download\"

                                        If Not Directory.Exists(CaminhoProvisorio) Then
                                            Directory.CreateDirectory(CaminhoProvisorio)
                                        End If

                                        Dim DataInicial As Date

                                        If IsDBNull(r("IgnorarArquivos")) Then
                                            DataInicial = DateTime.Now.AddYears(-10)
                                        Else
                                            DataInicial = IgnorarDesdeQuando(r("IgnorarArquivos"))
                                        End If

                                        Dim transferOptions As New WinSCP.TransferOptions()

                                        Using session As New WinSCP.Session

                                            session.Open(options)

                                            Dim pastaDeLeitura As WinSCP.RemoteDirectoryInfo = session.ListDirectory(r("PastaRemota"))

                                            For Each fileInfo As WinSCP.RemoteFileInfo In pastaDeLeitura.Files

                                                ' Entries already claimed (BAIXADO prefix),
                                                ' directories and the "." and ".." entries are
                                                ' skipped.
                                                If Not fileInfo.Name.StartsWith("BAIXADO") And Not fileInfo.IsDirectory And Not fileInfo.Name = "." And Not fileInfo.Name = ".." Then

                                                    ' Here the prefix and suffix are matched
                                                    ' case-sensitively: "CDR*.csv" accepts "CDR_01.csv"
                                                    ' but not "cdr_01.csv".
                                                    If r("FiltroDeTipos").ToString.IndexOf("*") >= 0 AndAlso fileInfo.Name.StartsWith(r("FiltroDeTipos").ToString.Split("*"c)(0)) AndAlso fileInfo.Name.EndsWith(r("FiltroDeTipos").ToString.Split("*"c)(1)) Then

                                                        Dim strNomeTemporarioBaixado As String = "BAIXADO_" & Date.Now.ToString("yyyy-MM-dd_HHmmss") & "_" & fileInfo.Name

                                                        ' The rename happens before the download; if the
                                                        ' download then fails, the remote file keeps its
                                                        ' BAIXADO_ name and this branch does not pick it up
                                                        ' again.
                                                        session.MoveFile(PastaRemota & "/" & fileInfo.Name, PastaRemota & "/" & strNomeTemporarioBaixado)

                                                        Dim transfer As WinSCP.TransferOperationResult
                                                        ' With remove set to False the remote file stays in
                                                        ' place after the transfer.
                                                        transfer = session.GetFiles(PastaRemota & "/" & strNomeTemporarioBaixado, CaminhoProvisorio & strNomeTemporarioBaixado, False, transferOptions)
                                                        ' Check throws when the transfer reports a failure,
                                                        ' which ends this job's loop in the row catch.
                                                        transfer.Check()

                                                        Dim caminhoDestino As String = r("Destino").ToString
                                                        caminhoDestino = IIf(caminhoDestino.EndsWith("\"), caminhoDestino, caminhoDestino & "\") + strNomeTemporarioBaixado

                                                        System.IO.File.Move(CaminhoProvisorio & strNomeTemporarioBaixado, caminhoDestino)

                                                    End If

                                                End If

                                            Next

                                            session.Abort()
                                            session.Dispose()

                                        End Using

                                    Catch Ex As Exception

                                        ' stFtp may still hold a client from an earlier row; it is
                                        ' closed here if still connected. This branch's own WinSCP
                                        ' session is ended by the Using block.
                                        If Not stFtp Is Nothing AndAlso stFtp.IsConnected Then stFtp.Close()

                                        CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " |  | " & Ex.Message, Ex))
                                        blnFalha = True

                                    End Try
                                End If
                            End If
                        End If

                    ElseIf r("TipoColeta") = "APENAS ENVIO" Then

                        ' Upload job over the FTPClient library: each matching file in Destino is
                        ' renamed locally to IdentificacaoDeArquivo plus a timestamp and ".txt",
                        ' sent in ASCII mode over its own connection, and moved into Destino\bkp.
                        Descricao = r("DescricaoColeta").ToString

                        If Directory.Exists(r("Destino")) Then
                            If Not IsDBNull(r("FTPServer")) Then
                                If r("FTPServer") <> "" Then

                                    ' Here FiltroDeTipos is a file-system search pattern for
                                    ' Directory.GetFiles, such as "*.csv", applied to Destino
                                    ' only.
                                    For Each Arquivo As String In System.IO.Directory.GetFiles(r("Destino"), r("FiltroDeTipos").ToString, SearchOption.TopDirectoryOnly)

                                        Try
                                            If Not FileInUse(Arquivo) Then
                                                ' A fresh connection is opened for each file and
                                                ' closed in Finally.
                                                Fc = New FTPClient.FTPConnection

                                                Dim Porta As Integer = 21
                                                Dim Servidor As String = r("FTPServer").ToString

                                                If r("FTPServer").ToString.Contains(":") Then
                                                    Servidor = r("FTPServer").ToString.Split(":")(0)
                                                    Porta = r("FTPServer").ToString.Split(":")(1)
                                                End If

                                                Fc.Open(Servidor, Porta, r("Usuario"), r("Senha"))

                                                If Not r("Destino").ToString.Trim.EndsWith("\") Then r("Destino") = r("Destino").ToString.Trim + "\"
                                                Dim PastaDeEnvio As String = r("Destino")
                                                ' The new name is IdentificacaoDeArquivo, day and
                                                ' month padded to two digits, the year, "_", then
                                                ' hour, minute and second padded to two digits, and
                                                ' ".txt": day 5, month 3 at 14:03:05 gives the
                                                ' prefix + "0503" + year + "_140305.txt". Two files
                                                ' handled in the same second get the same name, and
                                                ' the second Move throws and is logged.
                                                Dim NomeDoArquivoParaEnvio As String = PastaDeEnvio & r("IdentificacaoDeArquivo") & Date.Now.Day.ToString.PadLeft(2, "0") & Date.Now.Month.ToString.PadLeft(2, "0") & Date.Now.Year.ToString.PadLeft(2, "0") & "_" & Date.Now.Hour.ToString.PadLeft(2, "0") & Date.Now.Minute.ToString.PadLeft(2, "0") & Date.Now.Second.ToString.PadLeft(2, "0") & ".txt"

                                                ' The file is renamed before sending, so what is
                                                ' sent is the timestamped file.
                                                File.Move(Arquivo, NomeDoArquivoParaEnvio)

                                                Fc.SendFile(NomeDoArquivoParaEnvio, FTPClient.FTPFileTransferType.Ascii)

                                                If blnFullLog Then CriarEventoDeLog(New Exception("Enviado Arquivo " & NomeDoArquivoParaEnvio & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                                                If Not Directory.Exists(r("Destino") & "bkp") Then
                                                    Directory.CreateDirectory(r("Destino") & "bkp")
                                                End If

                                                ' The tail of the new name from its last backslash
                                                ' is appended to Destino\bkp to form the backup
                                                ' path.
                                                PastaDeEnvio = r("Destino") & "bkp\" & NomeDoArquivoParaEnvio.Substring(NomeDoArquivoParaEnvio.LastIndexOf("\"), (NomeDoArquivoParaEnvio.Length - NomeDoArquivoParaEnvio.LastIndexOf("\")))

                                                File.Move(NomeDoArquivoParaEnvio, PastaDeEnvio)

                                            End If

                                        Catch Ex As Exception

                                            CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " | " & Arquivo & " | " & Ex.Message, Ex))
                                        Finally
                                            Fc.Close()
                                        End Try

                                    Next
                                End If
                            End If
                        End If

                    ElseIf r("TipoColeta") = "APENAS ENVIO (LIMITADO)" Then

                        ' Upload job over the Starksoft client that hands the folder walk to
                        ' EnviarParaFTP, which applies FiltroDeTipos as a search pattern, the
                        ' 200-file cap, the DeOntem rule and, when Recursivo is set, subfolders.
                        Descricao = r("DescricaoColeta").ToString

                        Try

                            If Directory.Exists(r("Destino")) Then
                                If Not IsDBNull(r("FTPServer")) Then
                                    If r("FTPServer") <> "" Then
                                        ' The cap count starts at zero for each run of this job.
                                        Dim intArquivosEnviados As Short = 0
                                        Dim blnDeOntem As Boolean

                                        If Not Me.dsFTP.Tables("Conf").Columns.Contains("DeOntem") Then
                                            Me.dsFTP.Tables("Conf").Columns.Add("DeOntem")
                                            blnDeOntem = True
                                        Else
                                            blnDeOntem = IsDBNull(r("DeOntem")) OrElse r("DeOntem")
                                        End If

                                        Dim FTPClientPort As Integer = 21
                                        Dim FTPClientServer As String = r("FTPServer").ToString

                                        If r("FTPServer").ToString.Contains(":") Then
                                            FTPClientServer = r("FTPServer").ToString.Split(":")(0)
                                            FTPClientPort = r("FTPServer").ToString.Split(":")(1)
                                        End If

                                        If Not IsDBNull(r("UtilizaTLS")) Then
                                            If r("UtilizaTLS") = True Then
                                                stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort, Starksoft.Net.Ftp.FtpSecurityProtocol.Tls1OrSsl3Explicit)
                                            Else
                                                stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)
                                            End If
                                        Else
                                            stFtp = New Starksoft.Net.Ftp.FtpClient(FTPClientServer, FTPClientPort)
                                        End If

                                        If Not IsDBNull(r("FTPBinario")) Then
                                            If r("FTPBinario") Then
                                                stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.Binary
                                            Else
                                                stFtp.FileTransferType = Starksoft.Net.Ftp.TransferType.ASCII
                                            End If
                                        End If

                                        If Not IsDBNull(r("FTPPassivo")) Then
                                            If r("FTPPassivo") Then
                                                stFtp.DataTransferMode = Starksoft.Net.Ftp.TransferMode.Passive
                                            Else
                                                stFtp.DataTransferMode = Starksoft.Net.Ftp.TransferMode.Active
                                            End If
                                        End If

                                        ' In this branch CommandTimeout takes the transfer timeout
                                        ' rather than the connection timeout.
                                        stFtp.CommandTimeout = intTimeoutTransmissao

                                        stFtp.Open(r("Usuario"), r("Senha"))

                                        stFtp.ChangeDirectory(r("PastaRemota"))

                                        stFtp.MaxDownloadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))
                                        stFtp.MaxUploadSpeed = IIf(IsDBNull(r("Bandwidth")), "700", r("Bandwidth"))

                                        ' Only the recursive case closes the connection here; in
                                        ' both cases the Finally below closes it if it is still
                                        ' connected.
                                        If r("Recursivo") = False Then
                                            EnviarParaFTP(r("Destino"), r, intArquivosEnviados, blnDeOntem, blnFalha, False)
                                        Else
                                            EnviarParaFTP(r("Destino"), r, intArquivosEnviados, blnDeOntem, blnFalha, True)
                                            stFtp.Close()
                                        End If

                                    End If
                                End If
                            End If

                        Catch ex As Exception
                            CriarEventoDeLog(New Exception(Descricao & " |  | " & ex.Message & ex.StackTrace, ex))
                            stFtp.Dispose()
                            GC.Collect()

                        Finally
                            ' Also runs when Destino or FTPServer is missing and no client was
                            ' created for this row, hence the Nothing test.
                            If Not stFtp Is Nothing AndAlso stFtp.IsConnected Then stFtp.Close()
                        End Try

                    End If
                End If
            Next

        Catch Ex As Exception
            ' Reaching here ends the pass early; the remaining jobs wait for the next timer pass.
            If Not stFtp Is Nothing AndAlso stFtp.IsConnected Then stFtp.Close()
            CriarEventoDeLog(New Exception(Descricao & " |  | " & Ex.Message & Ex.StackTrace, Ex))
            ' Only an exception whose message text contains "System.OutOfMemoryException" ends the
            ' process, with exit code 1.
            If Ex.Message.Contains("System.OutOfMemoryException") Then System.Environment.Exit(1)
        Finally

            ' HasChanges is true when any job ran (UltimaExecucao was stamped) or a default was
            ' filled in. Before the rewrite the current file is copied to TCPinConf_bkp_tmp.xml
            ' only if it has more than 10 lines, by the same count as in CriarDsSync; an error
            ' while taking that backup is ignored so the rewrite still happens.
            If Me.dsFTP.HasChanges Then

                Try
                    Dim filereader As New System.IO.StreamReader(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml", System.Text.Encoding.Default)
                    Dim intLine As Integer = 0
                    Dim line As String = filereader.ReadLine()

                    While Not line Is Nothing
                        intLine += 1
                        line = filereader.ReadLine()
                        If intLine > 20 Then
                            line = Nothing
                        End If
                    End While

                    filereader.Close()

                    If intLine > 10 Then
                        System.IO.File.Copy(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml", PastaDeArquivosDeConfiguracao & "\TCPinConf_bkp_tmp.xml", True)
                    End If


                Catch ex As Exception
                End Try

                ' This thread already holds the lock on dsFTP from TmrEnvio_Elapsed; SyncLock is
                ' re-entrant, so this does not block. AcceptChanges clears the change flags, so
                ' the next pass writes only if something changes again.
                SyncLock Me.dsFTP
                    Me.dsFTP.WriteXml(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml")
                    Me.dsFTP.AcceptChanges()
                End SyncLock
            End If

            ' A full collection after every pass.
            GC.Collect()

        End Try

    End Sub

    ''' <summary>
    ''' Walks one remote folder level of an sFTP Sync job. Directories are listed and walked
    ''' recursively when Recursivo is set, optionally mirrored locally; files pass the age, filter
    ''' and ledger checks, are downloaded into the shared staging folder, size-checked and moved to
    ''' the local target. The session, staging folder, cut-off and row are passed down unchanged to
    ''' every level.
    ''' </summary>
    Private Sub BaixarArquivosWinSCP(ByVal strDestinoDinamico As String, ByRef strCaminhoProvisorio As String, ByVal strPastaRemota As String, ByRef directory As WinSCP.RemoteDirectoryInfo, ByRef IgnorarDesde As Date, ByRef r As DataRow, ByRef blnDeOntem As Boolean, ByRef session As WinSCP.Session)

        Try

            ' Local target for the current entry, starting from this level's destination.
            Dim destinoDeMomento As String = strDestinoDinamico
            For Each fileInfo As WinSCP.RemoteFileInfo In directory.Files

                ' Reset for each entry so a subfolder path added for one directory does not carry
                ' over to the entries after it.
                destinoDeMomento = strDestinoDinamico

                ' The stop marker is checked before each entry.
                VerificarArquivoDeStop()

                'Verifica se o item é um diretório e se o diretório não deve ser ignorado
                If (fileInfo.IsDirectory And r("Recursivo") = True) And (Not fileInfo.Name = ".") And (Not fileInfo.Name = "..") Then

                    'Verifica se o item é um diretório mas que será recursivo
                    Dim vSubDirectory As WinSCP.RemoteDirectoryInfo = session.ListDirectory(strPastaRemota & "/" & fileInfo.Name)

                    ' With CopiarEstrutura the local target gains the folder name: destination
                    ' "D:\in" and folder "sub" give "D:\in\sub", created on demand. Without it,
                    ' files from every level land in the same destination folder.
                    If Not IsDBNull(r("CopiarEstrutura")) AndAlso r("CopiarEstrutura") = True Then
                        destinoDeMomento &= IIf(destinoDeMomento.EndsWith("\"), "", "\") & fileInfo.Name.Replace("/", "\")
                        If Not System.IO.Directory.Exists(destinoDeMomento) Then
                            System.IO.Directory.CreateDirectory(destinoDeMomento)
                        End If


                    End If

                    ' Recursion extends the remote path with "/" and the folder name and reuses
                    ' the same session, staging folder and cut-off.
                    BaixarArquivosWinSCP(destinoDeMomento, strCaminhoProvisorio, strPastaRemota & "/" & fileInfo.Name, vSubDirectory, IgnorarDesde, r, blnDeOntem, session)

                    ' Logged after the whole subfolder has been processed, naming the folder.
                    If blnFullLog Then CriarEventoDeLog(New Exception("Baixado Arquivo " & fileInfo.Name & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))


                Else

                    If (Not fileInfo.IsDirectory) And (Not fileInfo.Name = ".") And (Not fileInfo.Name = "..") Then

                        ' Files last written within the past five minutes are left for a later
                        ' pass, as are files older than the cut-off: at 15:00 a file written at
                        ' 14:58 is skipped this time.
                        If (fileInfo.LastWriteTime <= Date.Now.AddMinutes(-5)) AndAlso fileInfo.LastWriteTime >= IgnorarDesde Then

                            If (r("FiltroDeTipos").ToString.IndexOf("*") >= 0) Then

                                ' And binds tighter than Or, so a filter of exactly "*" accepts
                                ' every name; otherwise the case-insensitive prefix and suffix
                                ' around the first star must both match.
                                If fileInfo.Name.ToLower.StartsWith(Split(r("FiltroDeTipos"), "*")(0).ToLower) And fileInfo.Name.ToLower.EndsWith(Split(r("FiltroDeTipos"), "*")(1).ToLower) Or r("FiltroDeTipos").ToString.Trim = "*" Then

                                    'Adapado para ainda obter da execução de hoje
                                    If dsSync.Tables(0).Select("ID = '" & r("ID").ToString.Replace("'", "''") & "' And NomeArquivo = '" & fileInfo.Name.Replace("'", "''") & "'").Length = 0 Then

                                        ' The ledger check above uses only job ID and file name,
                                        ' not the modification time, so once a name is recorded
                                        ' for a job that file is not downloaded again even if it
                                        ' changes on the server.
                                        Try

                                            ' With DeOntem on, files last written today (date
                                            ' part) are skipped; with it off, every file passes.
                                            If blnDeOntem And CDate(fileInfo.LastWriteTime.ToString("yyyy-MM-dd")) <> CDate(Date.Now.ToString("yyyy-MM-dd")) Or Not blnDeOntem Then
                                                Dim options As New WinSCP.TransferOptions()
                                                ' PreserveTimestamp copies the remote modification
                                                ' time onto the local file.
                                                options.PreserveTimestamp = True
                                                If Not fileInfo.Name = "." And Not fileInfo.Name = ".." Then
                                                    Dim transfer As WinSCP.TransferOperationResult

                                                    transfer = session.GetFiles(strPastaRemota & "/" & fileInfo.Name, strCaminhoProvisorio & fileInfo.Name, False, options)
                                                    ' Check throws when the transfer failed; the catch
                                                    ' below logs it and the loop moves to the next
                                                    ' entry.
                                                    transfer.Check()

                                                    If blnFullLog Then CriarEventoDeLog(New Exception("Baixado Arquivo " & fileInfo.Name & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                                                End If

                                                ' The staged file must have the remote file's
                                                ' length; only then is it recorded in the ledger and
                                                ' delivered. Otherwise the staged copy is deleted
                                                ' and, with no ledger row, the file is tried again
                                                ' next pass.
                                                If (Not fileInfo.Name = ".") And (Not fileInfo.Name = "..") AndAlso fileInfo.Length = New System.IO.FileInfo(strCaminhoProvisorio & fileInfo.Name).Length Then
                                                    Dim rw As DataRow = Me.dsSync.Tables(0).NewRow
                                                    rw("NomeArquivo") = fileInfo.Name
                                                    ' Unlike FTP Sync, the ledger stores the local time
                                                    ' of the download, not the remote modification time.
                                                    rw("DataInclusao") = DateTime.Now
                                                    rw("ID") = r("ID")

                                                    dsSync.Tables(0).Rows.Add(rw)

                                                    ' When the destination already holds the file, the
                                                    ' larger copy wins: an existing 1000-byte file is
                                                    ' replaced by a 1200-byte download, while an
                                                    ' 800-byte download is discarded. The ledger row is
                                                    ' already added, so either way the file is not
                                                    ' fetched again.
                                                    If System.IO.File.Exists(destinoDeMomento & IIf(destinoDeMomento.EndsWith("\"), "", "\") & fileInfo.Name) Then

                                                        Dim objArquivoBin As New System.IO.FileInfo(destinoDeMomento & IIf(destinoDeMomento.EndsWith("\"), "", "\") & fileInfo.Name)
                                                        Dim TamanhoNoDestino As Long = objArquivoBin.Length

                                                        objArquivoBin = New System.IO.FileInfo(strCaminhoProvisorio & fileInfo.Name)
                                                        Dim TamanhoBaixado As Long = objArquivoBin.Length

                                                        If TamanhoBaixado > TamanhoNoDestino Then
                                                            System.IO.File.Delete(destinoDeMomento & IIf(destinoDeMomento.EndsWith("\"), "", "\") & fileInfo.Name)
                                                            System.IO.File.Move(strCaminhoProvisorio & fileInfo.Name, destinoDeMomento & IIf(destinoDeMomento.EndsWith("\"), "", "\") & fileInfo.Name)
                                                        Else
                                                            System.IO.File.Delete(strCaminhoProvisorio & fileInfo.Name)
                                                        End If

                                                    Else

                                                        System.IO.File.Move(strCaminhoProvisorio & fileInfo.Name, destinoDeMomento & IIf(destinoDeMomento.EndsWith("\"), "", "\") & fileInfo.Name)

                                                    End If

                                                Else

                                                    If System.IO.File.Exists((strCaminhoProvisorio & fileInfo.Name)) Then System.IO.File.Delete(strCaminhoProvisorio & fileInfo.Name)

                                                End If

                                            End If

                                        Catch ex As Exception
                                            CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " | " & fileInfo.Name & " | " & ex.Message, ex))

                                            ' When the session has closed, this folder's loop
                                            ' stops; the exception is not rethrown, so the caller
                                            ' goes on with its next entry.
                                            If Not session.Opened Then Exit For

                                        End Try

                                    End If

                                End If

                            End If


                        End If

                    End If

                End If

            Next

        Catch Ex As Exception
            ' Errors outside the per-file handler propagate to the caller, and at the top level to
            ' the sFTP Sync row catch.
            Throw Ex
        End Try


    End Sub

    ''' <summary>
    ''' Uploads the files of one local folder, after those of its subfolders when Recursivo is True,
    ''' over the already-open stFtp connection into its current remote directory, then moves each
    ''' sent file into a month folder under Destino\bkp. All arguments are passed by value, so
    ''' counts changed here do not reach the caller.
    ''' </summary>
    Private Sub EnviarParaFTP(ByVal Pasta As String, _
    ByVal r As DataRow, _
    ByVal intArquivosEnviados As Integer, _
    ByVal blnDeOntem As Boolean, _
    ByVal blnFalha As Boolean, _
    ByVal Recursivo As Boolean _
    )
        Try
            ' Subfolders are handled before the folder's own files; any folder whose path ends in
            ' "bkp" is skipped so backups are not sent again.
            If Recursivo = True Then
                For Each Diretorio As String In System.IO.Directory.GetDirectories(Pasta)
                    If Not Diretorio.EndsWith("bkp") Then
                        ' Each recursive call receives the caller's current count and keeps its
                        ' own copy, so the 200-file limit applies to each folder separately.
                        EnviarParaFTP(Diretorio, r, intArquivosEnviados, blnDeOntem, blnFalha, Recursivo)
                    End If
                Next
            End If

            ' FiltroDeTipos is used as a file-system search pattern here, such as "*.txt".
            For Each Arquivo As String In System.IO.Directory.GetFiles(Pasta, r("FiltroDeTipos"), SearchOption.TopDirectoryOnly)
                Try
                    ' The count is raised before the in-use test, so locked files also count
                    ' towards the 200 of this folder.
                    If intArquivosEnviados = 200 Then Exit For
                    Dim PastaCorrente As String = r("Destino")
                    Dim Caminho As String = PastaCorrente & Arquivo
                    intArquivosEnviados = intArquivosEnviados + 1
                    If Not FileInUse(Arquivo) Then
                        Try
                            Dim objArquivo As System.IO.FileInfo = New System.IO.FileInfo(Arquivo)
                            ' With DeOntem on, only files whose creation date is yesterday or
                            ' earlier are sent; with it off every file is sent. And binds tighter
                            ' than Or here.
                            If blnDeOntem And CDate(objArquivo.CreationTime.ToString("yyyy-MM-dd")) <= CDate(Date.Now.AddDays(-1).ToString("yyyy-MM-dd")) Or Not blnDeOntem Then

                                If Not r("Destino").ToString.Trim.EndsWith("\") Then r("Destino") = r("Destino").ToString.Trim + "\"

                                ' Files from subfolders are sent into the same remote directory,
                                ' under their bare names.
                                stFtp.PutFile(Arquivo, Path.GetFileName(Arquivo), Starksoft.Net.Ftp.FileAction.Create)
                                If blnFullLog Then CriarEventoDeLog(New Exception("Enviado Arquivo " & Arquivo & " - " & r("DescricaoColeta") & " - " & r("TipoColeta") & " última Leitura: " & r("UltimaExecucao").ToString))

                                If Not Directory.Exists(r("Destino") & "bkp") Then
                                    Directory.CreateDirectory(r("Destino") & "bkp")
                                End If

                                ' The backup goes under the job's root Destino, not the subfolder,
                                ' in a folder named after the file's creation year and month in
                                ' yyyyMM form.
                                If Not Directory.Exists(r("Destino") & "bkp\" & objArquivo.CreationTime.ToString("yyyyMM")) Then
                                    Directory.CreateDirectory(r("Destino") & "bkp\" & objArquivo.CreationTime.ToString("yyyyMM"))
                                End If
                                PastaCorrente = r("Destino") & "bkp\" & objArquivo.CreationTime.ToString("yyyyMM") & "\" & Path.GetFileName(Arquivo)
                                'then move the file to another folder
                                If System.IO.File.Exists(PastaCorrente) Then
                                    ' When the backup name is taken, "_" and the current time
                                    ' (yyyyMMddHmmss, hour not padded) are inserted four
                                    ' characters before the end: "a.csv" becomes "a_<time>.csv",
                                    ' while "a.xlsx" becomes "a._<time>xlsx".
                                    PastaCorrente = PastaCorrente.Insert(PastaCorrente.Length - 4, "_" & DateTime.Now.ToString("yyyyMMddHmmss"))
                                    System.IO.File.Move(Arquivo, PastaCorrente)
                                Else
                                    System.IO.File.Move(Arquivo, PastaCorrente)
                                End If

                            End If

                        Catch Ex As Exception
                            ' A failure here is logged and the loop continues; the file stays in
                            ' place to be sent on a later pass.
                            CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " | " & Caminho & " | " & Ex.Message & " " & Ex.StackTrace, Ex))
                            blnFalha = True
                        End Try
                    End If

                Catch Ex As Exception
                    ' Errors outside the send, such as in FileInUse, are logged and the loop goes
                    ' on.
                    CriarEventoDeLog(New Exception(r("DescricaoColeta").ToString & " |  | " & Ex.Message & " " & Ex.StackTrace, Ex))

                End Try

            Next

        Catch Ex As Exception
            ' Errors in the listing itself propagate to the catch of the LIMITADO branch.
            Throw Ex

        End Try

    End Sub

#End Region

#Region "Loggin e Tratamento de erros"

    ''' <summary>
    ''' Appends one line, "yyyy-MM-dd H:mm:ss: message", to a fixed log file at the root of the
    ''' current drive; only the message is written, which is why callers fold stack traces into it.
    ''' If the file cannot be written, the message goes to the Windows Application event log as an
    ''' error with event ID 2310, registering the event source first if needed, which needs
    ''' administrative rights.
    ''' </summary>
    Private Shared Sub CriarEventoDeLog(ByVal ex As System.Exception)

        Dim writer As StreamWriter

        Try
            If File.Exists("\LANSARA_FTPSend_Log.txt") Then
                writer = File.AppendText("\LANSARA_FTPSend_Log.txt")
            Else
                writer = File.CreateText("\LANSARA_FTPSend_Log.txt")
            End If
            writer.Write(DateTime.Now.ToString("yyyy-MM-dd H:mm:ss") & ": " & ex.Message & vbCrLf)
            writer.Close()

        Catch ErrLog As Exception
            If Not System.Diagnostics.EventLog.SourceExists("LANSARA FTP Send", ".") Then System.Diagnostics.EventLog.CreateEventSource("LANSARA FTP Send", "Application")

            'define os nomes dos logs de erro e de aplicação
            Dim MeuLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application", ".", "LANSARA FTP Send")

            'Força uma entrada de erro nos logs com a mensagem passada 
            MeuLog.WriteEntry(ex.Message, EventLogEntryType.Error, 2310)
        End Try

    End Sub

    ''' <summary>
    ''' Runs one pass and schedules the next. Under the dsFTP lock it calls Enviararquivos, then
    ''' finds the earliest next due time of the scheduled job types and creates a new one-shot
    ''' TmrEnvio: 10 minutes when that time is more than 10 minutes away, the exact number of
    ''' seconds when it is closer, and 3 seconds otherwise. Finally writes the ledger and enables
    ''' the current timer.
    ''' </summary>
    Private Sub TmrEnvio_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim Mensagemdedebug As String

        Try
            ' The lock makes VerificarArquivoDeStop, which also locks dsFTP around its save and
            ' release of the job data, wait until the pass is over.
            SyncLock Me.dsFTP
                Me.Enviararquivos()
            End SyncLock

            ' Starts a month ahead so any scheduled row lowers it; with no such row the 10-minute
            ' branch is taken.
            Dim ProximaLeitura As Date = Date.Now.AddMonths(1)
            Dim DataHoraProximaExecucao As Date = Date.Now

            For Each r As DataRow In Me.dsFTP.Tables("Conf").Rows
                ' Only these six types count when choosing the sleep; rows of any other type still
                ' run in Enviararquivos whenever the timer fires.
                If (r("TipoColeta") = "sFTP Sync") Or (r("TipoColeta") = "sFTP") Or (r("TipoColeta") = "FTP Sync") Or (r("TipoColeta") = "FTP") Or (r("TipoColeta") = "APENAS ENVIO") Or (r("TipoColeta") = "APENAS ENVIO (LIMITADO)") Then
                    ' ProximaExecucao adds the interval to the stored last run; an unknown label
                    ' gives 30 minutes.
                    DataHoraProximaExecucao = ProximaExecucao(r("Intervalo"), r("UltimaExecucao"))
                    If DataHoraProximaExecucao < ProximaLeitura Then
                        ProximaLeitura = DataHoraProximaExecucao
                        Mensagemdedebug = r("TipoColeta") & " - intervalo: " & r("Intervalo") & " - Descrição: " & r("DescricaoColeta")

                    End If
                End If
            Next

            ' Abs makes a due time in the past count like one equally far ahead: a job due 4
            ' minutes ago gives a 240-second wait, one due 15 minutes ago a 10-minute wait.
            If Math.Abs(DateDiff(DateInterval.Second, DateTime.Now, ProximaLeitura)) * 1000 > 600000 Then
                Me.TmrSleepStop.AutoReset = False
                Me.TmrSleepStop.Enabled = True
                If blnFullLog Then CriarEventoDeLog(New Exception("Parando por 10 Minutos"))
                Me.TmrEnvio = New Timers.Timer(600000)
                AddHandler Me.TmrEnvio.Elapsed, AddressOf TmrEnvio_Elapsed
                Me.TmrEnvio.AutoReset = False
                ' Each branch ends with TmrSleepStop disabled, so after a pass the stop marker is
                ' checked from within Enviararquivos, between jobs and files.
                Me.TmrSleepStop.Enabled = False

            ElseIf Math.Abs(DateDiff(DateInterval.Second, DateTime.Now, ProximaLeitura)) * 1000 > 0 And Math.Abs(DateDiff(DateInterval.Second, DateTime.Now, ProximaLeitura)) * 1000 < 600000 Then
                Me.TmrSleepStop.AutoReset = False
                Me.TmrSleepStop.Enabled = True
                If blnFullLog Then CriarEventoDeLog(New Exception("Parando por " & DateDiff(DateInterval.Minute, DateTime.Now, ProximaLeitura) & " Minutos"))
                ' The wait is converted to milliseconds: 420 seconds until the next due job gives
                ' a 420000 ms timer.
                Me.TmrEnvio = New Timers.Timer(Math.Abs(DateDiff(DateInterval.Second, DateTime.Now, ProximaLeitura)) * 1000)
                AddHandler Me.TmrEnvio.Elapsed, AddressOf TmrEnvio_Elapsed
                Me.TmrEnvio.AutoReset = False
                Me.TmrSleepStop.Enabled = False
            Else
                If blnFullLog Then CriarEventoDeLog(New Exception("Parando por 3 segundos - Outra condição - Próxim Intervalo Seria: " & (Math.Abs(DateDiff(DateInterval.Second, DateTime.Now, ProximaLeitura)) * 1000).ToString))
                ' Reached when the difference is exactly 0 or exactly 600 seconds; the next pass
                ' starts after 3 seconds.
                Me.TmrEnvio = New Timers.Timer(3000)
                AddHandler Me.TmrEnvio.Elapsed, AddressOf TmrEnvio_Elapsed
                Me.TmrEnvio.AutoReset = False
                Me.TmrSleepStop.Enabled = False
            End If

            If blnFullLog Then CriarEventoDeLog(New Exception(Mensagemdedebug))

        Catch ex As Exception
            CriarEventoDeLog(New Exception("Tick | " & ex.Message & " | " & ex.StackTrace, ex))
        Finally
            ' The ledger is written after every pass, even one that failed, under the same lock as
            ' in CriarDsSync.
            SyncLock dsSync
                Me.dsSync.WriteXml(PastaDeArquivosDeConfiguracao & "\FTPSendSync.xml")
            End SyncLock
            ' Enables whichever TmrEnvio is current: the one just created, or the previous one
            ' with its earlier interval if the exception came before a new timer was made.
            Me.TmrEnvio.Enabled = True
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Acts on a stop-marker file in the configuration folder: backs up and rewrites the job file,
    ''' releases the job DataSet, deletes the marker and stops the service. Deleting the marker
    ''' before Stop means the next start is not stopped at once. It is called between jobs and files
    ''' during a pass and from TmrSleepStop_Elapsed.
    ''' </summary>
    Private Sub VerificarArquivoDeStop()

        If System.IO.File.Exists(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-FTP-OFF") Then

            ' Same backup rule as elsewhere: TCPinConf.xml is copied to TCPinConf_bkp_tmp.xml only
            ' when it has more than 10 lines.
            Dim filereader As New System.IO.StreamReader(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml", System.Text.Encoding.Default)
            Dim intLine As Integer = 0
            Dim line As String = filereader.ReadLine()

            While Not line Is Nothing
                intLine += 1
                line = filereader.ReadLine()
                If intLine > 20 Then
                    line = Nothing
                End If
            End While

            filereader.Close()

            If intLine > 10 Then
                System.IO.File.Copy(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml", PastaDeArquivosDeConfiguracao & "\TCPinConf_bkp_tmp.xml", True)
            End If

            ' Saving under the lock means a pass on another thread cannot change the job data
            ' while it is written and released.
            SyncLock Me.dsFTP
                Me.dsFTP.WriteXml(PastaDeArquivosDeConfiguracao & "\TCPinConf.xml")
                Me.dsFTP.Clear()
                Me.dsFTP.Dispose()
                System.GC.Collect()
            End SyncLock
            System.IO.File.Delete(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-FTP-OFF")

            ' Under mono-service Stop reaches OnStop, which ends the process, so the rest of any
            ' pass does not run.
            Me.Stop()
        End If

    End Sub

    ''' <summary>
    ''' A file counts as in use when it exists and cannot be opened for reading and writing with no
    ''' sharing; any failure counts, including a read-only attribute or denied access, so such files
    ''' are skipped by the upload loops. A missing file returns False.
    ''' </summary>
    Private Function FileInUse(ByVal sFile As String) As Boolean

        Try
            Dim blnEmUso As Boolean = False

            If System.IO.File.Exists(sFile) Then
                Try
                    Using fs As New System.IO.FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    End Using
                Catch ex As Exception
                    blnEmUso = True
                End Try
            End If

            Return blnEmUso

        Catch ex As Exception
            Throw New Exception("Acesso Negado: " & ex.Message & " " & ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the job's interval label has passed since the last run, using a strict
    ''' comparison: for "15 Minutos" with a last run at 10:00, 10:15:00 is not yet due and 10:15:01
    ''' is. An unrecognised or empty label makes the job due on every pass.
    ''' </summary>
    Private Function IntervaloExcedido(ByVal Intervalo As String, ByVal UltimaExecucao As Date) As Boolean

        Dim blnExcedido As Boolean

        Try
            Select Case Intervalo
                Case "1 Minuto"
                    If DateAdd(DateInterval.Minute, 1, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "5 Minutos"
                    If DateAdd(DateInterval.Minute, 5, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "15 Minutos"
                    If DateAdd(DateInterval.Minute, 15, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "30 Minutos"
                    If DateAdd(DateInterval.Minute, 30, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "1 Hora"
                    If DateAdd(DateInterval.Hour, 1, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "2 Horas"
                    If DateAdd(DateInterval.Hour, 2, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "3 Horas"
                    If DateAdd(DateInterval.Hour, 3, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "6 Horas"
                    If DateAdd(DateInterval.Hour, 6, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "12 Horas"
                    If DateAdd(DateInterval.Hour, 12, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case "1 Dia"
                    If DateAdd(DateInterval.Day, 1, UltimaExecucao) < Date.Now Then blnExcedido = True
                Case Else
                    blnExcedido = True
            End Select

            Return blnExcedido

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Gives the time a job is next due, used only for timer scheduling: last run plus the labelled
    ''' interval. Unlike IntervaloExcedido, an unrecognised label gives last run plus 30 minutes
    ''' here.
    ''' </summary>
    Private Function ProximaExecucao(ByVal Intervalo As String, ByVal UltimaExecucao As Date) As Date

        Try
            Dim dtProxima As Date = Date.Now

            Select Case Intervalo
                Case "1 Minuto"
                    dtProxima = UltimaExecucao.AddMinutes(1)
                Case "5 Minutos"
                    dtProxima = UltimaExecucao.AddMinutes(5)
                Case "15 Minutos"
                    dtProxima = UltimaExecucao.AddMinutes(15)
                Case "30 Minutos"
                    dtProxima = UltimaExecucao.AddMinutes(30)
                Case "1 Hora"
                    dtProxima = UltimaExecucao.AddHours(1)
                Case "2 Horas"
                    dtProxima = UltimaExecucao.AddHours(2)
                Case "3 Horas"
                    dtProxima = UltimaExecucao.AddHours(3)
                Case "6 Horas"
                    dtProxima = UltimaExecucao.AddHours(6)
                Case "12 Horas"
                    dtProxima = UltimaExecucao.AddHours(12)
                Case "1 Dia"
                    dtProxima = UltimaExecucao.AddDays(1)
                Case Else
                    dtProxima = UltimaExecucao.AddMinutes(30)
            End Select

            Return dtProxima

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' With TLS on, a server certificate is accepted only when the platform reports no policy
    ''' errors; WithEvents on stFtp attaches this handler to each new client.
    ''' </summary>
    Private Sub stFtp_ValidateServerCertificate(ByVal sender As Object, ByVal e As Starksoft.Net.Ftp.ValidateServerCertificateEventArgs) Handles stFtp.ValidateServerCertificate
        e.IsCertificateValid = (e.PolicyErrors = System.Net.Security.SslPolicyErrors.None)
    End Sub

    ''' <summary>
    ''' Turns an IgnorarArquivos label into the oldest modification date still downloaded, counted
    ''' back from now; "Não Ignorar" and unrecognised labels give ten years back.
    ''' </summary>
    Private Function IgnorarDesdeQuando(ByVal IgnorarArquivos As String) As Date

        Try
            Dim dtIgnorar As Date

            Select Case IgnorarArquivos
                Case "Não Ignorar"
                    dtIgnorar = Date.Now.AddYears(-10)
                Case "1 Dia"
                    dtIgnorar = Date.Now.AddDays(-1)
                Case "2 Dias"
                    dtIgnorar = Date.Now.AddDays(-2)
                Case "3 Dias"
                    dtIgnorar = Date.Now.AddDays(-3)
                Case "4 Dias"
                    dtIgnorar = Date.Now.AddDays(-4)
                Case "5 Dias"
                    dtIgnorar = Date.Now.AddDays(-5)
                Case "6 Dias"
                    dtIgnorar = Date.Now.AddDays(-6)
                Case "7 Dias"
                    dtIgnorar = Date.Now.AddDays(-7)
                Case "15 Dias"
                    dtIgnorar = Date.Now.AddDays(-15)
                Case "1 Mês"
                    dtIgnorar = Date.Now.AddMonths(-1)
                Case "2 Meses"
                    dtIgnorar = Date.Now.AddMonths(-2)
                Case "3 Meses"
                    dtIgnorar = Date.Now.AddMonths(-3)
                Case "6 Meses"
                    dtIgnorar = Date.Now.AddMonths(-6)
                Case Else
                    dtIgnorar = Date.Now.AddYears(-10)
            End Select

            Return dtIgnorar

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Re-arms itself in Finally, so while the timer stays enabled the stop marker is checked every
    ''' 30 seconds; any exception from the check is discarded.
    ''' </summary>
    Private Sub TmrSleepStop_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Try
            VerificarArquivoDeStop()
        Catch ex As Exception
        Finally
            Me.TmrSleepStop.Enabled = True
        End Try

    End Sub

End Class
