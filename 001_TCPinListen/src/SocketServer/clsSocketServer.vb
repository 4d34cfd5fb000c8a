Imports System.Net
Imports System.Net.Sockets

Namespace SocketServer

    Public Delegate Sub onDataArrivalDelegate(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) 'reports the client connection index (requestID), data and number of bytes in it
    Public Delegate Sub onDisconnectedFromClientDelegate(ByVal RequestID As Integer) 'reports which client disconnected
    Public Delegate Sub onErrorDelegate(ByVal errorNumber As Integer, ByVal errorMessage As String)
    ''' <summary>
    ''' Carries only a byte count and no requestID, so a handler cannot tell which client the send
    ''' was for.
    ''' </summary>
    Public Delegate Sub onSendCompleteDelegate(ByVal bytesSent As Integer)

    ''' <summary>
    ''' Accepts TCP clients on one port in the background. Each client gets its own requestID and
    ''' a reading thread that raises onDataArrival as data comes and onDisconnectedFromClient when
    ''' the client closes. The byte array is reused between reads, so handlers copy what they need.
    ''' </summary>
    Public Class SocketServer
        Public Event onDataArrival As onDataArrivalDelegate
        Public Event onDisconnectedFromClient As onDisconnectedFromClientDelegate
        Public Event onError As onErrorDelegate
        Private Listener As TcpListener
        Private UltimoID As Integer

        ''' <summary>
        ''' A port already in use throws here, to the caller.
        ''' </summary>
        Public Sub Listen(ByVal port As Integer)
            Listener = New TcpListener(IPAddress.Any, port)
            Listener.Start()
            Listener.BeginAcceptTcpClient(AddressOf ClienteAceito, Listener)
        End Sub

        Private Sub ClienteAceito(ByVal ar As IAsyncResult)
            Dim Cliente As TcpClient
            Try
                Cliente = CType(ar.AsyncState, TcpListener).EndAcceptTcpClient(ar)
                CType(ar.AsyncState, TcpListener).BeginAcceptTcpClient(AddressOf ClienteAceito, ar.AsyncState)
            Catch ex As Exception
                RaiseErro(ex)
                Exit Sub
            End Try
            Dim requestID As Integer = Threading.Interlocked.Increment(UltimoID)
            Dim Leitura As New Threading.Thread(Sub() Receber(requestID, Cliente))
            Leitura.IsBackground = True
            Leitura.Start()
        End Sub

        Private Sub Receber(ByVal requestID As Integer, ByVal Cliente As TcpClient)
            Dim Dados(4095) As Byte
            Try
                Using Cliente
                    Dim Fluxo As NetworkStream = Cliente.GetStream()
                    Dim Lidos As Integer = Fluxo.Read(Dados, 0, Dados.Length)
                    Do While Lidos > 0
                        RaiseEvent onDataArrival(requestID, Dados, Lidos)
                        Lidos = Fluxo.Read(Dados, 0, Dados.Length)
                    Loop
                End Using
                RaiseEvent onDisconnectedFromClient(requestID)
            Catch ex As Exception
                RaiseErro(ex)
            End Try
        End Sub

        Private Sub RaiseErro(ByVal ex As Exception)
            Dim Erro As SocketException = TryCast(If(TryCast(ex, SocketException), ex.InnerException), SocketException)
            RaiseEvent onError(If(Erro Is Nothing, 0, Erro.ErrorCode), ex.Message)
        End Sub
    End Class

End Namespace
