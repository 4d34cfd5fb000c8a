Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class TcpSerialTests
    ''' <summary>
    ''' Binding port 0 lets the OS pick a free port, which is read back and then released for the
    ''' caller to use.
    ''' </summary>
    Private Shared Function PortaLivre() As Integer
        Dim Ouvinte As New TcpListener(IPAddress.Loopback, 0)
        Ouvinte.Start()
        PortaLivre = CType(Ouvinte.LocalEndpoint, IPEndPoint).Port
        Ouvinte.Stop()
    End Function

    ''' <summary>
    ''' Polls every 50 ms for up to 10 s and returns silently on timeout, so the caller's next
    ''' assertions report the failure.
    ''' </summary>
    Private Shared Sub Esperar(ByVal Condicao As Func(Of Boolean))
        Dim Limite As Date = Date.Now.AddSeconds(10)
        Do Until Condicao() OrElse Date.Now > Limite
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    <Fact>
    Public Sub EachTcpRowGetsWhatItsClientSentAndABusyPortOnlyStopsItsRow()
        ' Holding this port makes row 2's bind fail while rows 3 and 4 should still start.
        Dim Ocupada As New TcpListener(IPAddress.Any, PortaLivre())
        Ocupada.Start()
        Dim P3 As Integer = PortaLivre(), P4 As Integer = PortaLivre()
        Using S As New Servico({"ID=2", "Porta=" & CType(Ocupada.LocalEndpoint, IPEndPoint).Port, "IdentificacaoDeArquivo=B"},
                               {"ID=3", "Porta=" & P3, "IdentificacaoDeArquivo=C"}, {"ID=4", "Porta=" & P4, "IdentificacaoDeArquivo=D"})
            Dim Log As Long = Servico.TamanhoDoLog()
            S.Iniciar()
            ' The failed bind must be logged; the match ignores case.
            Assert.Contains("in use", Servico.LogDesde(Log), StringComparison.OrdinalIgnoreCase)
            ' One client sends CRLF lines and the other a single LF line with a semicolon, to show
            ' that content is written verbatim.
            For Each Envio In {Tuple.Create(P3, "linha 1" & vbCrLf & "linha 2" & vbCrLf), Tuple.Create(P4, "outra;linha" & vbLf)}
                Using Cliente As New TcpClient("127.0.0.1", Envio.Item1)
                    Dim Bytes As Byte() = Text.Encoding.ASCII.GetBytes(Envio.Item2)
                    Cliente.GetStream().Write(Bytes, 0, Bytes.Length)
                End Using
            Next
            ' Both payloads end in LF, so a buffer ending in LF has received everything its client
            ' sent.
            Esperar(Function() S.Campo("strBuffer4") IsNot Nothing AndAlso CStr(S.Campo("strBuffer4")).EndsWith(vbLf))
            Esperar(Function() S.Campo("strBuffer3") IsNot Nothing AndAlso CStr(S.Campo("strBuffer3")).EndsWith(vbLf))
            S.Disparar("tmrTCP_Elapsed")
            Dim C As String = Assert.Single(S.Saidas(), Function(F) Path.GetFileName(F).StartsWith("C"))
            Dim D As String = Assert.Single(S.Saidas(), Function(F) Path.GetFileName(F).StartsWith("D"))
            ' The file name is the row's prefix, then 8 digits, an underscore, 6 digits and
            ' ".txt".
            Assert.Matches("^C\d{8}_\d{6}\.txt$", Path.GetFileName(C))
            Assert.Equal("linha 1" & vbCrLf & "linha 2" & vbCrLf, File.ReadAllText(C))
            Assert.Equal("outra;linha" & vbLf, File.ReadAllText(D))
            ' The TCP timer stays enabled after the tick even though row 2 never started.
            Assert.True(CType(S.Campo("tmrTCP"), Timers.Timer).Enabled)

            ' The buffers were emptied by the first tick, so a second tick adds no files.
            S.Disparar("tmrTCP_Elapsed")
            Assert.Equal(2, S.Saidas().Length)
        End Using
        Ocupada.Stop()
    End Sub

    ''' <summary>Two rows with one prefix and Destino, written in the same second, share one file.</summary>
    <Fact>
    Public Sub RowsWithTheSameFileNameKeepBothBuffers()
        Using S As New Servico({"ID=5", "IdentificacaoDeArquivo=E"}, {"ID=6", "IdentificacaoDeArquivo=E"})
            S.Iniciar()
            S.Campo("strBuffer5") = "cinco" & vbCrLf
            S.Campo("strBuffer6") = "seis" & vbCrLf
            S.Disparar("tmrTCP_Elapsed")
            ' Sorting by name makes the concatenation order fixed, so both buffers are checked
            ' whether they landed in one file or two.
            Assert.Equal("cinco" & vbCrLf & "seis" & vbCrLf, String.Concat(S.Saidas().OrderBy(Function(F) F).Select(AddressOf File.ReadAllText)))
        End Using
    End Sub

    <Fact>
    Public Sub SerialBytesLandInTheRowsFileOnTheTick()
        ' The service opens the port named by SERIAL_APP, and the test writes through the device
        ' named by SERIAL_DEV.
        Using S As New Servico({"ID=0", "TipoColeta=SERIAL", "PortaSerial=" & Environment.GetEnvironmentVariable("SERIAL_APP"), "IdentificacaoDeArquivo=SER"},
                               {"ID=1", "TipoColeta=GET-HTTP"})
            S.Iniciar()
            ' An HTTP row alongside the serial row still enables the HTTP timer.
            Assert.True(CType(S.Campo("tmrHTTP"), Timers.Timer).Enabled)
            Using Dispositivo As New FileStream(Environment.GetEnvironmentVariable("SERIAL_DEV"), FileMode.Open, FileAccess.Write)
                Dispositivo.Write({65, 66, 0, 67, 13, 10}, 0, 6)
            End Using
            ' The tick runs only once all 6 bytes are waiting on the port.
            Esperar(Function() CType(S.Campo("srlPort"), Ports.SerialPort).BytesToRead = 6)
            S.Disparar("tmrSerial_Elapsed")
            ' The bytes 65, 66, 0, 67, 13, 10 read as "AB", NUL, "C", CRLF, so the NUL must
            ' survive into the file.
            Assert.Equal("AB" & Chr(0) & "C" & vbCrLf, File.ReadAllText(Assert.Single(S.Saidas())))
        End Using
    End Sub
End Class
