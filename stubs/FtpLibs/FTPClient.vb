' Stand-in for FTPClient (FTPConnection), the FTP client that srvFTPSend.vb uses for the
' APENAS ENVIO rows, written from that caller: only the members it calls. The work is handed on
' to FluentFTP; SendFile stores the file under its own name in the login folder.
Imports System.IO

Namespace FTPClient

    Public Enum FTPFileTransferType
        Ascii
    End Enum

    Public Class FTPConnection

        Private ftp As FluentFTP.FtpClient

        Public Sub Open(ByVal server As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
            ftp = New FluentFTP.FtpClient(server, user, password, port)
            ftp.Connect()
        End Sub

        Public Sub SendFile(ByVal localPath As String, ByVal type As FTPFileTransferType)
            ftp.Config.UploadDataType = FluentFTP.FtpDataType.ASCII
            Using fs As FileStream = File.OpenRead(localPath)
                If ftp.UploadStream(fs, localPath.Substring(localPath.LastIndexOfAny({"\"c, "/"c}) + 1)) <> FluentFTP.FtpStatus.Success Then
                    Throw New IOException("Não foi possível enviar " & localPath)
                End If
            End Using
        End Sub

        Public Sub Close()
            If ftp IsNot Nothing Then ftp.Dispose()
        End Sub

    End Class

End Namespace
