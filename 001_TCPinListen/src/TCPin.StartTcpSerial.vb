' Starts a service that collects data from several sources, each set up by one row of a Conf
' table, and writes what arrives to text files. OnStart reads app settings and loads the Conf
' dataset and the key dataset from XML files in the configuration folder. When either file fails
' to load, it is restored from a _bkp_tmp copy. It then walks the Conf rows and, by TipoColeta,
' opens a serial port, starts a TCP listener or arms a timer. Socket events append bytes to
' per-listener string buffers under a lock on the service object; tmrTCP drains those buffers and
' tmrSerial drains the ports, each about once a minute, and both pass the text to GravaArquivos.
' Errors go to CriarEventoDeLog, and a LANSARA-Coleta-TCP-OFF file in the configuration folder
' makes either timer delete it and stop the service.
Imports System.IO
Imports System.Text

Partial Public Class TCPin
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The order of steps matters: the folder is set first, both datasets are loaded next, and only
    ''' then are sources started. An exception that no inner block catches lands in the outer catch
    ''' and is logged, and every row and setting after that point is skipped. OnStart still returns
    ''' normally in that case, so the service stays started with only part of its sources running.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Thread.Sleep takes DelayToStart as milliseconds after an implicit conversion from
            ' text. A non-numeric value throws into the outer catch, so nothing else in OnStart
            ' runs.
            If System.Configuration.ConfigurationManager.AppSettings("DelayToStart") IsNot Nothing Then
                System.Threading.Thread.Sleep(System.Configuration.ConfigurationManager.AppSettings("DelayToStart"))
            End If
            ' Without this setting, PastaDeArquivosDeConfiguracao keeps the value the field
            ' already holds. A trailing backslash is dropped because every path below adds its
            ' own, e.g. 'C:\Conf\' becomes 'C:\Conf' and then 'C:\Conf\TCPinConf.xml'.
            If System.Configuration.ConfigurationManager.AppSettings("PastaDeArquivosDeConfiguracao") IsNot Nothing Then
                PastaDeArquivosDeConfiguracao = System.Configuration.ConfigurationManager.AppSettings("PastaDeArquivosDeConfiguracao")
                If PastaDeArquivosDeConfiguracao.EndsWith("\") Then
                    PastaDeArquivosDeConfiguracao = Left(PastaDeArquivosDeConfiguracao, PastaDeArquivosDeConfiguracao.Length - 1)
                End If
            End If
            Try
                ' Conf must load first: the key file is rebuilt from its rows when missing, and
                ' the loop further down configures one source per row.
                DsTCPIn.ReadXml(PastaDeArquivosDeConfiguracao + "\TCPinConf.xml")

                ' With no key file present, a Chaves table is built with one row per Conf row,
                ' copying ID and MySqlChaveUV and rewriting UltimaExecucao in the fixed
                ' 'yyyy-MM-dd HH:mm:ss' form. It is then saved as the new key file.
                If Not System.IO.File.Exists(PastaDeArquivosDeConfiguracao + "\TCPChaves.xml") Then
                    DsChaveUV = New DataSet()
                    DsChaveUV.Tables.Add("Chaves")
                    DsChaveUV.Tables("Chaves").Columns.Add("ID")
                    DsChaveUV.Tables("Chaves").Columns.Add("MySqlChaveUV")
                    DsChaveUV.Tables("Chaves").Columns.Add("UltimaExecucao")
                    Dim RArq As DataRow
                    Dim RConf As DataRow
                    For Each RConf In DsTCPIn.Tables("Conf").Rows
                        RArq = DsChaveUV.Tables("Chaves").NewRow()
                        RArq.Item("ID") = RConf.Item("ID")
                        RArq.Item("MySqlChaveUV") = RConf.Item("MySqlChaveUV")
                        ' CDate parses with the current culture. An empty or unparseable
                        ' UltimaExecucao throws here, and the catch below then treats it as a
                        ' failed load of TCPinConf.xml and starts that file's recovery.
                        RArq.Item("UltimaExecucao") = CDate(RConf.Item("UltimaExecucao")).ToString("yyyy-MM-dd HH:mm:ss")
                        DsChaveUV.Tables("Chaves").Rows.Add(RArq)
                    Next

                    ' Counts the lines of the file, stopping once the count passes 5, e.g. a
                    ' 5-line file ends at 5 and is not copied, while a 7-line file stops at 6 and
                    ' is. A copied file goes over TCPChaves_bkp_tmp.xml, which the recovery path
                    ' below restores from. Any read or copy error is swallowed so the write below
                    ' still happens.
                    Try
                        Dim Arq As StreamReader = New StreamReader(PastaDeArquivosDeConfiguracao + "\TCPChaves.xml", System.Text.Encoding.Default)
                        Dim NumLines As Integer = 0
                        Dim Line As String = Arq.ReadLine()
                        Do Until Line Is Nothing

                            NumLines += 1
                            Line = Arq.ReadLine()

                            If NumLines > 5 Then
                                Line = Nothing
                            End If

                        Loop
                        Arq.Close()

                        If NumLines > 5 Then
                            System.IO.File.Copy(PastaDeArquivosDeConfiguracao + "\TCPChaves.xml", PastaDeArquivosDeConfiguracao + "\TCPChaves_bkp_tmp.xml", True)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Locking DsChaveUV keeps this write from interleaving with any other block
                    ' that locks the same dataset.
                    SyncLock DsChaveUV
                        DsChaveUV.WriteXml(PastaDeArquivosDeConfiguracao + "\TCPChaves.xml")
                    End SyncLock

                End If
            Catch ex As Exception
                ' The logged exception is the first load error, from either the Conf read or the
                ' key-file rebuild.
                CriarEventoDeLog(ex)

                ' Recovery runs at most once a day: if a TCPInconf_tentativa_ file carrying
                ' today's yyyy-MM-dd already exists, no file is touched and only the reload below
                ' is tried.
                If System.IO.Directory.GetFiles(PastaDeArquivosDeConfiguracao, "TCPInconf_tentativa_" + Date.Now.ToString("yyyy-MM-dd") + "*").Length = 0 Then
                    ' The failing file is kept under a time-stamped name before the backup is
                    ' copied over it. If TCPInconf_bkp_tmp.xml does not exist, File.Copy throws
                    ' out of this catch into the outer one, and OnStart ends after logging.
                    System.IO.File.Copy(PastaDeArquivosDeConfiguracao + "\TCPInconf.xml", PastaDeArquivosDeConfiguracao + "\TCPInconf_tentativa_" + Date.Now.ToString("yyyy-MM-dd_HH'h'mm's'ss") + ". xml", True)
                    CriarEventoDeLog(New Exception("Foi salva uma cópia do arquivo " + PastaDeArquivosDeConfiguracao + "\TCPInconf.xml na mesma pasta para recuperação do arquivo de configuração Backup"))
                    System.IO.File.Copy(PastaDeArquivosDeConfiguracao + "\TCPInconf_bkp_tmp.xml", PastaDeArquivosDeConfiguracao + "\TCPinConf.xml", True)
                End If
                Try
                    ' Clear drops rows left by the failed first attempt so the reload does not
                    ' merge into them. If the reload also fails, the service stops itself and no
                    ' source is started.
                    DsTCPIn.Clear()
                    DsTCPIn.ReadXml(PastaDeArquivosDeConfiguracao + "\TCPinConf.xml")
                Catch ex2 As Exception
                    CriarEventoDeLog(New Exception("A Recuperação do backup da configuração falhou" + vbNewLine + ex.Message + vbNewLine + ex.StackTrace))
                    Me.Stop()
                    Exit Sub

                End Try
            End Try

            Try
                ' The key file is read in every case, whether it was written just above or already
                ' existed, so the dataset always reflects what is on disk.
                DsChaveUV.Clear()
                DsChaveUV.ReadXml(PastaDeArquivosDeConfiguracao + "\TCPChaves.xml")
            Catch ex As Exception
                CriarEventoDeLog(ex)
                ' This is the same once-a-day recovery as for TCPinConf.xml, with
                ' TCPChaves_bkp_tmp.xml as the source; the retry below reads without clearing
                ' first.
                If System.IO.Directory.GetFiles(PastaDeArquivosDeConfiguracao, "TCPChaves_tentativa_" + Date.Now.ToString("yyyy-MM-dd") + "*").Length = 0 Then
                    System.IO.File.Copy(PastaDeArquivosDeConfiguracao + "\TCPChaves.xml", PastaDeArquivosDeConfiguracao + "\TCPChaves_tentativa_" + Date.Now.ToString("yyyy-MM-dd_HH'h'mm's'ss") + ". xml", True)
                    CriarEventoDeLog(New Exception("Foi salva uma cópia do arquivo " + PastaDeArquivosDeConfiguracao + "\TCPChaves.xml na mesma pasta para recuperação do arquivo de configuração Backup"))
                    System.IO.File.Copy(PastaDeArquivosDeConfiguracao + "\TCPChaves_bkp_tmp.xml", PastaDeArquivosDeConfiguracao + "\TCPChaves.xml", True)
                End If
                Try
                    DsChaveUV.ReadXml(PastaDeArquivosDeConfiguracao + "\TCPChaves.xml")
                Catch ex2 As Exception
                    CriarEventoDeLog(New Exception("A Recuperação do backup da configuração falhou" + vbNewLine + ex.Message + vbNewLine + ex.StackTrace))
                    Me.Stop()
                    Exit Sub
                End Try
            End Try

            ' TipoColeta is compared in upper case, so 'tcp/ip' and 'TCP/IP' choose the same
            ' branch. A row whose type matches no branch is left unused.
            If DsTCPIn.Tables("Conf").Rows.Count > 0 Then
                For ic As Int16 = 0 To DsTCPIn.Tables("Conf").Rows.Count - 1

                    ' Serial rows are bound to their position, not their ID: rows 0 to 3 open
                    ' srlPort to srlPort4. A serial row at position 4 or later gets no port but
                    ' still starts tmrSerial.
                    If DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "SERIAL" Then
                        Select Case ic
                            Case 0
                                srlPort = New System.IO.Ports.SerialPort
                                With DsTCPIn.Tables("Conf").Rows(ic)
                                    ' Row values are converted implicitly to the port's property
                                    ' types. A bad BaudRate or DataBits, or a missing column,
                                    ' throws and ends OnStart through the outer catch, leaving all
                                    ' later rows unstarted.
                                    srlPort.PortName = .Item("PortaSerial")
                                    srlPort.BaudRate = .Item("BaudRate")
                                    srlPort.PortName = .Item("PortaSerial")
                                    srlPort.DataBits = .Item("BitsDeDados")
                                    ' BitsDeParada must be the text "1", "1.5" or "2". Anything
                                    ' else maps to StopBits.One.
                                    Select Case .Item("BitsDeParada")
                                        Case "1"
                                            srlPort.StopBits = IO.Ports.StopBits.One
                                        Case "1.5"
                                            srlPort.StopBits = IO.Ports.StopBits.OnePointFive
                                        Case "2"
                                            srlPort.StopBits = IO.Ports.StopBits.Two
                                        Case Else
                                            srlPort.StopBits = IO.Ports.StopBits.One
                                    End Select
                                    ' Paridade must be one of the exact texts below, accents
                                    ' included; any other value leaves Parity at the SerialPort
                                    ' default, None.
                                    Select Case .Item("Paridade")
                                        Case "Par"
                                            srlPort.Parity = IO.Ports.Parity.Even
                                        Case "Ímpar"
                                            srlPort.Parity = IO.Ports.Parity.Odd
                                        Case "Nenhum"
                                            srlPort.Parity = IO.Ports.Parity.None
                                        Case "Marca"
                                            srlPort.Parity = IO.Ports.Parity.Mark
                                        Case "Espaço"
                                            srlPort.Parity = IO.Ports.Parity.Space
                                    End Select
                                    ' This is the same code page the socket handlers use, so
                                    ' serial and TCP text are decoded alike before reaching
                                    ' GravaArquivos.
                                    srlPort.Encoding = Encoding.GetEncoding(28591)
                                    ' RtsEnable is set before Handshake because SerialPort throws
                                    ' on RtsEnable once Handshake is RequestToSend; keep this
                                    ' order when editing.
                                    srlPort.RtsEnable = True
                                    srlPort.DtrEnable = True
                                    srlPort.Handshake = System.IO.Ports.Handshake.RequestToSend
                                    ' ReadBufferSize must be set before Open. It sizes the buffer
                                    ' that tmrSerial drains once a minute.
                                    srlPort.ReadBufferSize = 4096
                                    ' Open throws if the port does not exist or is already in use,
                                    ' and that ends OnStart through the outer catch.
                                    srlPort.Open()
                                End With
                            ' Rows 1 to 3 repeat row 0's settings for srlPort2 to srlPort4; a
                            ' change to one block needs the same change in the others.
                            Case 1
                                srlPort2 = New System.IO.Ports.SerialPort
                                With DsTCPIn.Tables("Conf").Rows(ic)
                                    srlPort2.PortName = .Item("PortaSerial")
                                    srlPort2.BaudRate = .Item("BaudRate")
                                    srlPort2.PortName = .Item("PortaSerial")
                                    srlPort2.DataBits = .Item("BitsDeDados")
                                    Select Case .Item("BitsDeParada")
                                        Case "1"
                                            srlPort2.StopBits = IO.Ports.StopBits.One
                                        Case "1.5"
                                            srlPort2.StopBits = IO.Ports.StopBits.OnePointFive
                                        Case "2"
                                            srlPort2.StopBits = IO.Ports.StopBits.Two
                                        Case Else
                                            srlPort2.StopBits = IO.Ports.StopBits.One
                                    End Select
                                    Select Case .Item("Paridade")
                                        Case "Par"
                                            srlPort2.Parity = IO.Ports.Parity.Even
                                        Case "Ímpar"
                                            srlPort2.Parity = IO.Ports.Parity.Odd
                                        Case "Nenhum"
                                            srlPort2.Parity = IO.Ports.Parity.None
                                        Case "Marca"
                                            srlPort2.Parity = IO.Ports.Parity.Mark
                                        Case "Espaço"
                                            srlPort2.Parity = IO.Ports.Parity.Space
                                    End Select
                                    srlPort2.Encoding = Encoding.GetEncoding(28591)
                                    srlPort2.RtsEnable = True
                                    srlPort2.DtrEnable = True
                                    srlPort2.Handshake = System.IO.Ports.Handshake.RequestToSend
                                    srlPort2.ReadBufferSize = 4096
                                    srlPort2.Open()
                                End With
                            Case 2
                                srlPort3 = New System.IO.Ports.SerialPort
                                With DsTCPIn.Tables("Conf").Rows(ic)
                                    srlPort3.PortName = .Item("PortaSerial")
                                    srlPort3.BaudRate = .Item("BaudRate")
                                    srlPort3.PortName = .Item("PortaSerial")
                                    srlPort3.DataBits = .Item("BitsDeDados")
                                    Select Case .Item("BitsDeParada")
                                        Case "1"
                                            srlPort3.StopBits = IO.Ports.StopBits.One
                                        Case "1.5"
                                            srlPort3.StopBits = IO.Ports.StopBits.OnePointFive
                                        Case "2"
                                            srlPort3.StopBits = IO.Ports.StopBits.Two
                                        Case Else
                                            srlPort3.StopBits = IO.Ports.StopBits.One
                                    End Select
                                    Select Case .Item("Paridade")
                                        Case "Par"
                                            srlPort3.Parity = IO.Ports.Parity.Even
                                        Case "Ímpar"
                                            srlPort3.Parity = IO.Ports.Parity.Odd
                                        Case "Nenhum"
                                            srlPort3.Parity = IO.Ports.Parity.None
                                        Case "Marca"
                                            srlPort3.Parity = IO.Ports.Parity.Mark
                                        Case "Espaço"
                                            srlPort3.Parity = IO.Ports.Parity.Space
                                    End Select
                                    srlPort3.Encoding = Encoding.GetEncoding(28591)
                                    srlPort3.RtsEnable = True
                                    srlPort3.DtrEnable = True
                                    srlPort3.Handshake = System.IO.Ports.Handshake.RequestToSend
                                    srlPort3.ReadBufferSize = 4096
                                    srlPort3.Open()
                                End With
                            Case 3
                                srlPort4 = New System.IO.Ports.SerialPort
                                With DsTCPIn.Tables("Conf").Rows(ic)
                                    srlPort4.PortName = .Item("PortaSerial")
                                    srlPort4.BaudRate = .Item("BaudRate")
                                    srlPort4.PortName = .Item("PortaSerial")
                                    srlPort4.DataBits = .Item("BitsDeDados")
                                    Select Case .Item("BitsDeParada")
                                        Case "1"
                                            srlPort4.StopBits = IO.Ports.StopBits.One
                                        Case "1.5"
                                            srlPort4.StopBits = IO.Ports.StopBits.OnePointFive
                                        Case "2"
                                            srlPort4.StopBits = IO.Ports.StopBits.Two
                                        Case Else
                                            srlPort4.StopBits = IO.Ports.StopBits.One
                                    End Select
                                    Select Case .Item("Paridade")
                                        Case "Par"
                                            srlPort4.Parity = IO.Ports.Parity.Even
                                        Case "Ímpar"
                                            srlPort4.Parity = IO.Ports.Parity.Odd
                                        Case "Nenhum"
                                            srlPort4.Parity = IO.Ports.Parity.None
                                        Case "Marca"
                                            srlPort4.Parity = IO.Ports.Parity.Mark
                                        Case "Espaço"
                                            srlPort4.Parity = IO.Ports.Parity.Space
                                    End Select
                                    srlPort4.Encoding = Encoding.GetEncoding(28591)
                                    srlPort4.RtsEnable = True
                                    srlPort4.DtrEnable = True
                                    srlPort4.Handshake = System.IO.Ports.Handshake.RequestToSend
                                    srlPort4.ReadBufferSize = 4096
                                    srlPort4.Open()
                                End With
                        End Select
                        ' tmrSerial is started only once, however many serial rows exist. With a
                        ' 60000 ms interval, each open port is read about once a minute.
                        If Not tmrSerial.Enabled Then
                            tmrSerial.Interval = 60000
                            tmrSerial.Start()
                        End If
                    ElseIf DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "TCP/IP" Then
                        ' The row's ID, not its position, picks the listener inside Listen, and
                        ' Porta is the TCP port it listens on.
                        Listen(DsTCPIn.Tables("Conf").Rows(ic).Item("ID"), DsTCPIn.Tables("Conf").Rows(ic).Item("Porta"))
                        If Not tmrTCP.Enabled Then
                            ' tmrTCP is one-shot, and its Elapsed handler re-enables it in
                            ' Finally. Each minute therefore counts from the end of the previous
                            ' flush, and flushes never overlap.
                            tmrTCP.AutoReset = False
                            tmrTCP.Interval = 60000
                            tmrTCP.Enabled = True
                        End If
                    ElseIf (DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "MYSQL" Or DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "MYSQL PROCEDURE") Then
                        ' Only the first MySQL row creates the timer, so intInstanciaMySql keeps
                        ' that row's index; later MySQL rows are not scheduled here.
                        If tmrMySql Is Nothing Then
                            ' With AutoReset False, the timer fires once, 6000 ms after it is
                            ' enabled.
                            tmrMySql = New System.Timers.Timer(6000)
                            intInstanciaMySql = ic
                            tmrMySql.AutoReset = False
                            tmrMySql.Interval = 6000
                            If Not tmrMySql.Enabled Then tmrMySql.Enabled = True
                        End If
                    ElseIf (DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "MICROSOFT SQL 2005/2008" Or DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "MICROSOFT SQL PROCEDURE") Then
                        ' intInstanciaMSSql is set for every matching row, so after the loop it
                        ' holds the last such row's index. The timer and its handler are created
                        ' only for the first such row.
                        intInstanciaMSSql = ic
                        If tmrMsSql Is Nothing Then
                            tmrMsSql = New System.Timers.Timer(6000)
                            tmrMsSql.AutoReset = False
                            If Not tmrMsSql.Enabled Then tmrMsSql.Enabled = True
                            AddHandler tmrMsSql.Elapsed, AddressOf tmrMsSql_Elapsed
                        End If
                    ElseIf (DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "GET-HTTP") Then
                        ' Each GET-HTTP row re-arms the same one-shot timer for 6000 ms from now,
                        ' so several rows still produce a single firing.
                        tmrHTTP.AutoReset = False
                        tmrHTTP.Interval = 6000
                        tmrHTTP.Enabled = True
                    ElseIf (DsTCPIn.Tables("Conf").Rows(ic).Item("TipoColeta").ToString.ToUpper = "WSDL") Then
                        ' Horario is appended as time text to today's date; if that moment has
                        ' passed, tomorrow's date is used. For example, at 14:00 with Horario
                        ' '08:30' the target is tomorrow 08:30, which is 66600 s away, so the
                        ' interval becomes 66600000 ms.
                        Dim stDataeHora As String = Date.Now.ToString("yyyy-MM-dd ") & DsTCPIn.Tables("Conf").Rows(ic).Item("Horario")
                        If CDate(stDataeHora) < DateTime.Now Then
                            stDataeHora = Date.Now.AddDays(1).ToString("yyyy-MM-dd ") & DsTCPIn.Tables("Conf").Rows(ic).Item("Horario")
                        End If
                        If tmrWSDL Is Nothing Then tmrWSDL = New System.Timers.Timer
                        ' A timer still running from an earlier WSDL row is left as it is, so only
                        ' the first WSDL row sets the time.
                        If Not tmrWSDL.Enabled Then
                            tmrWSDL.Interval = DateDiff(DateInterval.Second, Date.Now, CDate(stDataeHora)) * 1000
                            tmrWSDL.AutoReset = False
                            tmrWSDL.Enabled = True
                        End If

                    End If
                Next
            End If


            ' If a setting is absent, the defaults are 360 for the SQL command timeout and 100000
            ' for records per batch, and FullLog keeps its previous value. CType throws on text it
            ' cannot convert, which ends in the outer catch.
            If Not System.Configuration.ConfigurationManager.AppSettings("TimeoutSQLCommand") Is Nothing Then
                intSQLCmdTimeout = CType(System.Configuration.ConfigurationManager.AppSettings("TimeoutSQLCommand"), Integer)
            Else
                intSQLCmdTimeout = 360
            End If
            If Not System.Configuration.ConfigurationManager.AppSettings("FullLog") Is Nothing Then
                blnFullLog = CType(System.Configuration.ConfigurationManager.AppSettings("FullLog"), Boolean)
            End If

            If Not System.Configuration.ConfigurationManager.AppSettings("QtdeRegistrosPorVez") Is Nothing Then
                intQtdeRegistrosPorVez = CType(System.Configuration.ConfigurationManager.AppSettings("QtdeRegistrosPorVez"), Integer)
            Else
                intQtdeRegistrosPorVez = 100000
            End If

        Catch ex As Exception
            CriarEventoDeLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a Conf row ID to a listener: IDs 0 and 1 both use CS1, IDs 2 to 10 use CS2 to CS10, and
    ''' any other ID starts nothing and logs nothing. A failure to listen is only logged, so OnStart
    ''' goes on to the next row.
    ''' </summary>
    Private Sub Listen(ByVal ID As Integer, ByVal Porta As Integer)

        Try
            Select Case ID
                Case 0
                    CS1.Listen(Porta)
                Case 1
                    CS1.Listen(Porta)
                Case 2
                    CS2.Listen(Porta)
                Case 3
                    CS3.Listen(Porta)
                Case 4
                    CS4.Listen(Porta)
                Case 5
                    CS5.Listen(Porta)
                Case 6
                    CS6.Listen(Porta)
                Case 7
                    CS7.Listen(Porta)
                Case 8
                    CS8.Listen(Porta)
                Case 9
                    CS9.Listen(Porta)
                Case 10
                    CS10.Listen(Porta)
            End Select
        Catch ex As Exception
            CriarEventoDeLog(ex)
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        ' mono-service calls OnStop on SIGTERM, and Stop calls it when the service stops itself;
        ' either way its process ends here, and the -l: lock file that mono-service would remove
        ' on its way out goes first, so that the same command starts the service again.
        If Environment.GetCommandLineArgs()(0).EndsWith("mono-service.exe") Then
            ' In each -l: argument, the text after the three-character prefix is the lock file
            ' path.
            For Each Argumento As String In Environment.GetCommandLineArgs()
                If Argumento.StartsWith("-l:") Then File.Delete(Argumento.Substring(3))
            Next
            ' Environment.Exit ends the process without returning. When the host is not
            ' mono-service.exe, OnStop does nothing.
            Environment.Exit(0)
        End If
    End Sub

    ''' <summary>
    ''' Writes one buffer to
    ''' Destino\&lt;IdentificacaoDeArquivo&gt;&lt;yyyyMMdd&gt;_&lt;HHmmss&gt;.txt, e.g. prefix "COL"
    ''' at 09:05:03 gives COL&lt;yyyyMMdd&gt;_090503.txt. A second write with the same prefix in the
    ''' same second is appended to that file. Errors are logged, and the caller gets no signal.
    ''' </summary>
    Private Sub GravaArquivos(ByRef RID As DataRow, ByRef Buffer As String)
        Try
            ' A trimmed Destino that does not end in a backslash is trimmed and given one, e.g. '
            ' D:\Out ' becomes 'D:\Out\'. A value that already ends in '\' is kept as it stands.
            Dim Destino As String = RID("Destino")
            If Not Destino.Trim.EndsWith("\") Then
                Destino = Destino.Trim + "\"
            End If
            Destino += RID("IdentificacaoDeArquivo").ToString.Trim

            ' PadLeft(2) leaves the four-digit year unchanged, while month, day and time parts
            ' below 10 gain a zero. For example, month 3, day 5 at 02:07:09 gives '0305_020709'
            ' after the year.
            Destino += DateTime.Now.Year.ToString.PadLeft(2, "0") + DateTime.Now.Month.ToString.PadLeft(2, "0") + DateTime.Now.Day.ToString.PadLeft(2, "0") + "_" + DateTime.Now.Hour.ToString.PadLeft(2, "0") + DateTime.Now.Minute.ToString.PadLeft(2, "0") + DateTime.Now.Second.ToString.PadLeft(2, "0") + ".txt"

            ' AppendText creates the file when it is absent, and Using closes it even if Write
            ' throws, so the next tick can open it again.
            Using ArqSaida As StreamWriter = System.IO.File.AppendText(Destino)
                ArqSaida.Write(Buffer)
            End Using
        Catch ex As Exception
            CriarEventoDeLog(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hands Destino\&lt;IdentificacaoDeArquivo&gt;.tmp on by moving it, bytes unchanged, to the name
    ''' GravaArquivos gives a finished file. No .tmp, or an empty one: nothing happens. Errors are
    ''' logged and never thrown.
    ''' </summary>
    Private Sub GravaArquivosBuffer(ByVal RID As DataRow)
        Try
            Dim Destino As String = RID("Destino").ToString.Trim
            If Not Destino.EndsWith("\") Then Destino += "\"
            ' The .tmp name uses IdentificacaoDeArquivo as stored, while the target name below
            ' uses it trimmed.
            Dim Buffer As String = Destino + RID("IdentificacaoDeArquivo") + ".tmp"
            ' File.Move throws if the target already exists, such as after a second move with the
            ' same prefix in the same second. The .tmp file then stays in place and the error is
            ' logged.
            If File.Exists(Buffer) AndAlso New FileInfo(Buffer).Length > 0 Then
                File.Move(Buffer, Destino + RID("IdentificacaoDeArquivo").ToString.Trim + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".txt")
            End If
        Catch ex As Exception
            CriarEventoDeLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line holding only the time and ex.Message to a rooted log path. If that fails,
    ''' the message goes to the Application event log under the source 'LANSARA TCPin' with event ID
    ''' 2310, and the source is created first when missing. Being Shared, it can be called from any
    ''' handler; an error inside the fallback is not caught here.
    ''' </summary>
    Private Shared Sub CriarEventoDeLog(ByVal ex As System.Exception)

        Dim writer As StreamWriter

        Try
            If File.Exists("\LANSARA_TCPin_Log.txt") Then
                writer = File.AppendText("\LANSARA_TCPin_Log.txt")
            Else
                writer = File.CreateText("\LANSARA_TCPin_Log.txt")
            End If
            ' The 'H' format gives hours without a leading zero, e.g. '9:05:03'. The stack trace
            ' is not written.
            writer.Write(DateTime.Now.ToString("yyyy-MM-dd H:mm:ss") & ": " & ex.Message & vbCrLf)
            writer.Close()

        Catch ErrLog As Exception
            ' Creating an event source needs rights to register it; when it exists, the EventLog
            ' object below writes as that source.
            If Not System.Diagnostics.EventLog.SourceExists("LANSARA TCPin", ".") Then System.Diagnostics.EventLog.CreateEventSource("LANSARA TCPin", "Application")

            'define os nomes dos logs de erro e de aplicação
            Dim MeuLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application", ".", "LANSARA TCPin")

            'Força uma entrada de erro nos logs com a mensagem passada 
            MeuLog.WriteEntry(ex.Message, EventLogEntryType.Error, 2310)
        End Try

    End Sub

#Region "Eventos dos sockets e das portas seriais"

    ' Data from each listener is kept in its buffer (IDs 0 and 1 share CS1) until tmrTCP writes it.
    Private Sub CS1_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS1.onDataArrival
        ' SyncLock Me makes this append wait for tmrTCP_Elapsed, which takes and nulls the buffer
        ' under the same lock, so no bytes fall between a take and an append. Only the first
        ' totalBytes of bytesData are decoded.
        SyncLock Me : strBuffer1 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS2_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS2.onDataArrival
        SyncLock Me : strBuffer2 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS3_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS3.onDataArrival
        SyncLock Me : strBuffer3 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS4_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS4.onDataArrival
        SyncLock Me : strBuffer4 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS5_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS5.onDataArrival
        SyncLock Me : strBuffer5 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS6_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS6.onDataArrival
        SyncLock Me : strBuffer6 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS7_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS7.onDataArrival
        SyncLock Me : strBuffer7 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS8_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS8.onDataArrival
        SyncLock Me : strBuffer8 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS9_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS9.onDataArrival
        SyncLock Me : strBuffer9 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    Private Sub CS10_onDataArrival(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) Handles CS10.onDataArrival
        SyncLock Me : strBuffer10 += Encoding.GetEncoding(28591).GetString(bytesData, 0, totalBytes) : End SyncLock
    End Sub
    ''' <summary>
    ''' One handler serves all ten listeners, and only the error number and text reach the log, not
    ''' which listener raised the error.
    ''' </summary>
    Private Sub CS_onError(ByVal errorNumber As Integer, ByVal errorMessage As String) Handles CS1.onError, CS2.onError, CS3.onError, CS4.onError, CS5.onError, CS6.onError, CS7.onError, CS8.onError, CS9.onError, CS10.onError
        CriarEventoDeLog(New Exception(errorNumber.ToString + " - " + errorMessage))
    End Sub

    ''' <summary>
    ''' Writes each TCP/IP row's buffer, when it holds data, and empties it; then arms the one-shot
    ''' timer again.
    ''' </summary>
    Private Sub tmrTCP_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrTCP.Elapsed
        Try
            ' The OFF marker is deleted before Me.Stop so the next start is not stopped as well.
            ' If Stop returns, Exit Sub still runs the Finally, which re-enables the timer.
            If File.Exists(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") Then File.Delete(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") : Me.Stop() : Exit Sub
            ' Rows are found by TipoColeta, and each ID maps to its buffer the same way Listen
            ' maps IDs to listeners.
            For Each RID As DataRow In DsTCPIn.Tables("Conf").Select("TipoColeta = 'TCP/IP'")
                Dim Buffer As String = Nothing
                SyncLock Me
                    Select Case CInt(RID("ID"))
                        ' The buffer is swapped under the lock, so new arrivals start a fresh
                        ' buffer and the file write runs outside the lock. Because IDs 0 and 1
                        ' share strBuffer1, with both rows present the second row finds the buffer
                        ' already emptied.
                        Case 0, 1 : Buffer = strBuffer1 : strBuffer1 = Nothing
                        Case 2 : Buffer = strBuffer2 : strBuffer2 = Nothing
                        Case 3 : Buffer = strBuffer3 : strBuffer3 = Nothing
                        Case 4 : Buffer = strBuffer4 : strBuffer4 = Nothing
                        Case 5 : Buffer = strBuffer5 : strBuffer5 = Nothing
                        Case 6 : Buffer = strBuffer6 : strBuffer6 = Nothing
                        Case 7 : Buffer = strBuffer7 : strBuffer7 = Nothing
                        Case 8 : Buffer = strBuffer8 : strBuffer8 = Nothing
                        Case 9 : Buffer = strBuffer9 : strBuffer9 = Nothing
                        Case 10 : Buffer = strBuffer10 : strBuffer10 = Nothing
                    End Select
                End SyncLock
                ' In VB, comparing with "" treats Nothing as empty, so an untouched buffer writes
                ' no file.
                If Buffer <> "" Then GravaArquivos(RID, Buffer)
            Next
        Catch ex As Exception
            CriarEventoDeLog(ex)
        Finally
            ' Re-arming in Finally keeps the one-shot timer alive after an error; the next run
            ' starts 60000 ms after this one ends.
            tmrTCP.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' srlPort to srlPort4 serve Conf rows 0 to 3; what each open port holds is written for its row.
    ''' </summary>
    Private Sub tmrSerial_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrSerial.Elapsed
        ' This checks the same OFF marker as tmrTCP, and whichever timer sees it first deletes it.
        If File.Exists(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") Then File.Delete(PastaDeArquivosDeConfiguracao & "\LANSARA-Coleta-TCP-OFF") : Me.Stop() : Exit Sub
        ' The array is built from the current fields on each tick, so a port that was never opened
        ' is Nothing and is skipped.
        Dim Portas() As System.IO.Ports.SerialPort = {srlPort, srlPort2, srlPort3, srlPort4}
        For i As Integer = 0 To Portas.Length - 1
            Try
                If Portas(i) IsNot Nothing AndAlso Portas(i).IsOpen Then
                    ' ReadExisting returns whatever is pending without waiting, decoded with the
                    ' port's Encoding. A port with nothing pending returns an empty string, and no
                    ' file is written.
                    Dim Buffer As String = Portas(i).ReadExisting()
                    ' Rows(i) is the Conf row at the same position OnStart used for this port.
                    ' Errors are caught per port, so one failing port does not stop the others
                    ' from being read.
                    If Buffer <> "" Then GravaArquivos(DsTCPIn.Tables("Conf").Rows(i), Buffer)
                End If
            Catch ex As Exception
                CriarEventoDeLog(ex)
            End Try
        Next
    End Sub

#End Region

End Class
