Namespace SocketServer

    Public Delegate Sub onDataArrivalDelegate(ByVal requestID As Integer, ByVal bytesData() As Byte, ByVal totalBytes As Integer) 'reports the client connection index (requestID), data and number of bytes in it
    Public Delegate Sub onDisconnectedFromClientDelegate(ByVal RequestID As Integer) 'reports which client disconnected
    Public Delegate Sub onErrorDelegate(ByVal errorNumber As Integer, ByVal errorMessage As String)
    ''' <summary>
    ''' Carries only a byte count and no requestID, so a handler cannot tell which client the send
    ''' was for.
    ''' </summary>
    Public Delegate Sub onSendCompleteDelegate(ByVal bytesSent As Integer)

End Namespace
