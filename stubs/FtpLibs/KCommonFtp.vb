' Stand-in for KCommon.Net.FTP: srvFTPSend.vb only constructs a Session (field FTPK) and never
' uses it, so this is an empty class.
Namespace KCommon.Net.FTP

    Public Class Session
    End Class

End Namespace
