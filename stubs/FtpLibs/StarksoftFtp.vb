' Stand-in for Starksoft.Net.Ftp (FTP/FTPS client), written from its caller
' 004_FTPSend/src/srvFTPSend.vb: only the members that file calls. The work is handed on to
' FluentFTP. TLS certificates are judged by the ValidateServerCertificate event.
' GetDirListDeep lists a folder and its subfolders: an item's ParentPath is its folder relative
' to the folder listed ("" or "sub/"), and a folder's Name is its path relative to it.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Security

Namespace Starksoft.Net.Ftp

    ''' <summary>
    ''' Only one protocol value exists in this stub, where Starksoft.Net.Ftp offers several implicit
    ''' and explicit SSL/TLS choices.
    ''' </summary>
    Public Enum FtpSecurityProtocol
        Tls1OrSsl3Explicit
    End Enum

    Public Enum TransferType
        Binary
        ASCII
    End Enum

    Public Enum TransferMode
        Passive
        Active
    End Enum

    ''' <summary>
    ''' Starksoft's FileAction has further values, such as ones for resuming or appending; here only
    ''' the two that map directly to a FileMode exist, since GetFile casts the value straight to
    ''' FileMode.
    ''' </summary>
    Public Enum FileAction
        Create = FileMode.Create
        CreateNew = FileMode.CreateNew
    End Enum

    Public Enum FtpItemType
        File
        Directory
    End Enum

    Public Class ValidateServerCertificateEventArgs
        Inherits EventArgs

        Public Property IsCertificateValid As Boolean
        Public ReadOnly Property PolicyErrors As SslPolicyErrors

        Friend Sub New(ByVal erros As SslPolicyErrors)
            PolicyErrors = erros
        End Sub
    End Class

    Public Class FtpItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property FullPath As String
        Public ReadOnly Property ParentPath As String
        Public ReadOnly Property ItemType As FtpItemType
        Public ReadOnly Property Modified As Date
        Public ReadOnly Property Size As Long

        Friend Sub New(ByVal i As FluentFTP.FtpListItem, ByVal pastaRelativa As String)
            ItemType = If(i.Type = FluentFTP.FtpObjectType.Directory, FtpItemType.Directory, FtpItemType.File)
            Name = If(ItemType = FtpItemType.Directory, pastaRelativa & i.Name, i.Name)
            FullPath = i.FullName
            ParentPath = pastaRelativa
            Modified = i.Modified
            Size = i.Size
        End Sub
    End Class

    Public Class FtpClient
        Implements IDisposable

        Private ReadOnly ftp As FluentFTP.FtpClient

        Public Event ValidateServerCertificate As EventHandler(Of ValidateServerCertificateEventArgs)

        Public Property FileTransferType As TransferType = TransferType.Binary
        Public Property DataTransferMode As TransferMode = TransferMode.Passive
        Public Property CommandTimeout As Integer
        Public Property TransferTimeout As Integer
        Public Property TcpTimeout As Integer
        ' FXP (server to server) transfers are never started by the caller: kept as given.
        Public Property FxpTransferTimeout As Integer
        ' KB/s, 0 = no limit
        Public Property MaxDownloadSpeed As Integer
        Public Property MaxUploadSpeed As Integer

        Public Sub New(ByVal host As String, ByVal port As Integer)
            ftp = New FluentFTP.FtpClient(host, port)
            ftp.Config.TimeConversion = FluentFTP.FtpDate.LocalTime
            ftp.Config.ClientTimeZone = TimeZoneInfo.Local
        End Sub

        ''' <summary>
        ''' The security argument is never read in this stub: every call gets explicit FTPS, whereas
        ''' Starksoft applies the protocol it is given.
        ''' </summary>
        Public Sub New(ByVal host As String, ByVal port As Integer, ByVal security As FtpSecurityProtocol)
            Me.New(host, port)
            ftp.Config.EncryptionMode = FluentFTP.FtpEncryptionMode.Explicit
            AddHandler ftp.ValidateCertificate, Sub(c, e)
                                                    Dim args As New ValidateServerCertificateEventArgs(e.PolicyErrors)
                                                    RaiseEvent ValidateServerCertificate(Me, args)
                                                    e.Accept = args.IsCertificateValid
                                                End Sub
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return ftp.IsConnected
            End Get
        End Property

        Private Sub Aplicar()
            With ftp.Config
                Dim tipo As FluentFTP.FtpDataType = If(FileTransferType = TransferType.ASCII, FluentFTP.FtpDataType.ASCII, FluentFTP.FtpDataType.Binary)
                .UploadDataType = tipo
                .DownloadDataType = tipo
                .DataConnectionType = If(DataTransferMode = TransferMode.Active, FluentFTP.FtpDataConnectionType.AutoActive, FluentFTP.FtpDataConnectionType.AutoPassive)
                If CommandTimeout > 0 Then .ReadTimeout = CommandTimeout
                If TransferTimeout > 0 Then .DataConnectionReadTimeout = TransferTimeout
                If TcpTimeout > 0 Then .ConnectTimeout = TcpTimeout
                .DownloadRateLimit = CULng(Math.Max(MaxDownloadSpeed, 0))
                .UploadRateLimit = CULng(Math.Max(MaxUploadSpeed, 0))
            End With
        End Sub

        Public Sub Open(ByVal user As String, ByVal password As String)
            ftp.Credentials = New NetworkCredential(user, password)
            Reopen()
        End Sub

        Public Sub Reopen()
            Aplicar()
            ftp.Connect()
        End Sub

        Public Sub ChangeDirectory(ByVal path As String)
            ftp.SetWorkingDirectory(path)
        End Sub

        Public Sub Rename(ByVal path As String, ByVal newPath As String)
            ftp.Rename(path, newPath)
        End Sub

        Public Sub PutFile(ByVal localPath As String, ByVal remotePath As String, ByVal action As FileAction)
            Aplicar()
            Using fs As FileStream = File.OpenRead(localPath)
                If ftp.UploadStream(fs, remotePath, If(action = FileAction.CreateNew, FluentFTP.FtpRemoteExists.Skip, FluentFTP.FtpRemoteExists.Overwrite)) <> FluentFTP.FtpStatus.Success Then
                    Throw New IOException("Não foi possível enviar " & localPath & " para " & remotePath)
                End If
            End Using
        End Sub

        Public Sub GetFile(ByVal remotePath As String, ByVal localPath As String, ByVal action As FileAction)
            Aplicar()
            Using fs As New FileStream(localPath, CType(action, FileMode))
                If Not ftp.DownloadStream(fs, remotePath) Then Throw New IOException("Não foi possível baixar " & remotePath)
            End Using
        End Sub

        Public Sub GetFile(ByVal remotePath As String, ByVal localPath As String)
            GetFile(remotePath, localPath, FileAction.Create)
        End Sub

        Public Function GetDirList(ByVal path As String) As List(Of FtpItem)
            Return Listar(path, "", False)
        End Function

        Public Function GetDirListDeep(ByVal path As String) As List(Of FtpItem)
            Return Listar(path, "", True)
        End Function

        Private Function Listar(ByVal path As String, ByVal pastaRelativa As String, ByVal recursivo As Boolean) As List(Of FtpItem)
            Dim itens As New List(Of FtpItem)
            For Each i As FluentFTP.FtpListItem In ftp.GetListing(path)
                itens.Add(New FtpItem(i, pastaRelativa))
                If recursivo AndAlso i.Type = FluentFTP.FtpObjectType.Directory Then
                    itens.AddRange(Listar(i.FullName, pastaRelativa & i.Name & "/", True))
                End If
            Next
            Return itens
        End Function

        Public Sub Close()
            ftp.Disconnect()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ftp.Dispose()
        End Sub

    End Class

End Namespace
