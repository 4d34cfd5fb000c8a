' Stand-in for WinSCP's .NET assembly (which drives WinSCP.exe, Windows only), written from its
' caller 004_FTPSend/src/srvFTPSend.vb: only the members that file calls, SFTP only. The work is
' handed on to SSH.NET. The server's host key must match SshHostKeyFingerprint
' ("ssh-ed25519 255 SHA256:<base64>" or "... <md5 as xx:xx:...>") unless
' GiveUpSecurityAndAcceptAnySshHostKey is set.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Namespace WinSCP

    Public Enum Protocol
        Sftp
    End Enum

    Public Class SessionOptions
        Public Property Protocol As WinSCP.Protocol
        Public Property HostName As String
        Public Property PortNumber As Integer
        Public Property UserName As String
        Public Property Password As String
        Public Property SshHostKeyFingerprint As String
        Public Property GiveUpSecurityAndAcceptAnySshHostKey As Boolean
        Public Property TimeoutInMilliseconds As Integer
    End Class

    Public Class TransferOptions
        Public Property PreserveTimestamp As Boolean
    End Class

    Public Class TransferOperationResult
        Friend Falha As Exception

        Public Sub Check()
            If Falha IsNot Nothing Then Throw New Exception(Falha.Message, Falha)
        End Sub
    End Class

    Public Class RemoteFileInfo
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsDirectory As Boolean
        Public ReadOnly Property LastWriteTime As Date
        Public ReadOnly Property Length As Long

        Friend Sub New(ByVal f As Renci.SshNet.Sftp.ISftpFile)
            Name = f.Name
            IsDirectory = f.IsDirectory
            LastWriteTime = f.LastWriteTime
            Length = f.Length
        End Sub
    End Class

    Public Class RemoteDirectoryInfo
        Public ReadOnly Property Files As List(Of RemoteFileInfo)

        Friend Sub New(ByVal arquivos As List(Of RemoteFileInfo))
            Files = arquivos
        End Sub
    End Class

    Public Class Session
        Implements IDisposable

        Private sftp As Renci.SshNet.SftpClient

        Public ReadOnly Property Opened As Boolean
            Get
                Return sftp IsNot Nothing AndAlso sftp.IsConnected
            End Get
        End Property

        Public Sub Open(ByVal options As SessionOptions)
            Dim info As New Renci.SshNet.PasswordConnectionInfo(options.HostName, options.PortNumber, options.UserName, options.Password)
            If options.TimeoutInMilliseconds > 0 Then info.Timeout = TimeSpan.FromMilliseconds(options.TimeoutInMilliseconds)
            sftp = New Renci.SshNet.SftpClient(info)
            If Not options.GiveUpSecurityAndAcceptAnySshHostKey Then
                AddHandler sftp.HostKeyReceived, Sub(s, e) e.CanTrust = ChaveConfere(options.SshHostKeyFingerprint, e)
            End If
            sftp.Connect()
        End Sub

        Private Shared Function ChaveConfere(ByVal esperada As String, ByVal e As Renci.SshNet.Common.HostKeyEventArgs) As Boolean
            If String.IsNullOrEmpty(esperada) Then Return False
            Dim f As String = esperada.Trim().Split(" "c).Last()
            If f.StartsWith("SHA256:") OrElse Not f.Contains(":") Then Return f.Replace("SHA256:", "").TrimEnd("="c) = e.FingerPrintSHA256
            Return String.Equals(f, e.FingerPrintMD5, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function ListDirectory(ByVal path As String) As RemoteDirectoryInfo
            Return New RemoteDirectoryInfo(sftp.ListDirectory(path).Select(Function(f) New RemoteFileInfo(f)).ToList())
        End Function

        Public Sub MoveFile(ByVal sourcePath As String, ByVal targetPath As String)
            sftp.RenameFile(sourcePath, targetPath)
        End Sub

        Public Function GetFiles(ByVal remotePath As String, ByVal localPath As String, ByVal remove As Boolean, ByVal options As TransferOptions) As TransferOperationResult
            Dim resultado As New TransferOperationResult
            Try
                Using fs As New FileStream(localPath, FileMode.Create)
                    sftp.DownloadFile(remotePath, fs)
                End Using
                If options IsNot Nothing AndAlso options.PreserveTimestamp Then File.SetLastWriteTime(localPath, sftp.GetLastWriteTime(remotePath))
                If remove Then sftp.DeleteFile(remotePath)
            Catch ex As Exception
                resultado.Falha = ex
            End Try
            Return resultado
        End Function

        Public Sub Abort()
            If Opened Then sftp.Disconnect()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If sftp IsNot Nothing Then sftp.Dispose()
            sftp = Nothing
        End Sub

    End Class

End Namespace
