' Stand-in for WinSCP's .NET assembly (namespace WinSCP), which no package serves: only the types
' and members that FtpBraletro's SFTP upload calls. The session does the real work over SSH.NET.
' A HostName written as host:port gives the port when PortNumber is left at 0 (22 otherwise).
Imports System.Collections.ObjectModel
Imports Renci.SshNet
Imports Renci.SshNet.Common

Public Enum Protocol
    Sftp
End Enum

Public Enum SshHostKeyPolicy
    Check
    GiveUpSecurityAndAcceptAny
End Enum

Public Enum TransferMode
    Binary
End Enum

Public NotInheritable Class SessionOptions
    Public Property Protocol As Protocol
    Public Property HostName As String
    Public Property PortNumber As Integer
    Public Property UserName As String
    Public Property Password As String
    Public Property SshHostKeyFingerprint As String
    Public Property SshHostKeyPolicy As SshHostKeyPolicy
End Class

Public NotInheritable Class TransferOptions
    Public Property TransferMode As TransferMode
End Class

Public NotInheritable Class SessionRemoteException
    Inherits Exception

    Friend Sub New(Mensaje As String, Causa As Exception)
        MyBase.New(Mensaje, Causa)
    End Sub

    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class

Public NotInheritable Class TransferOperationResult
    Private ReadOnly Fallos As New List(Of SessionRemoteException)

    Public ReadOnly Property Failures As ReadOnlyCollection(Of SessionRemoteException)
        Get
            Return Fallos.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property IsSuccess As Boolean
        Get
            Return Fallos.Count = 0
        End Get
    End Property

    Friend Sub Agrega_Fallo(Fallo As SessionRemoteException)
        Fallos.Add(Fallo)
    End Sub
End Class

Public NotInheritable Class Session
    Implements IDisposable

    Private Cliente As SftpClient

    Public Sub Open(sessionOptions As SessionOptions)
        Dim Servidor As String = sessionOptions.HostName
        Dim Puerto As Integer = sessionOptions.PortNumber
        Dim DosPuntos As Integer = Servidor.LastIndexOf(":"c)
        If Puerto = 0 AndAlso DosPuntos > 0 AndAlso Integer.TryParse(Servidor.Substring(DosPuntos + 1), Puerto) Then
            Servidor = Servidor.Substring(0, DosPuntos)
        End If
        If Puerto = 0 Then Puerto = 22

        Cliente = New SftpClient(Servidor, Puerto, sessionOptions.UserName, sessionOptions.Password)
        AddHandler Cliente.HostKeyReceived,
            Sub(sender, e) e.CanTrust = sessionOptions.SshHostKeyPolicy = SshHostKeyPolicy.GiveUpSecurityAndAcceptAny OrElse Huella_Coincide(sessionOptions.SshHostKeyFingerprint, e)
        Try
            Cliente.Connect()
        Catch ex As Exception
            Cliente.Dispose()
            Cliente = Nothing
            Throw New SessionRemoteException("Connection failed. " & ex.Message, ex)
        End Try
    End Sub

    ' A fingerprint is written "type bits hash", the hash as MD5 hex pairs or SHA-256 base64.
    Private Shared Function Huella_Coincide(Huella As String, e As HostKeyEventArgs) As Boolean
        If String.IsNullOrEmpty(Huella) Then Return False
        Dim Hash As String = Huella.Trim().Split(" "c).Last().TrimEnd("="c)
        Return String.Equals(Hash, e.FingerPrintMD5, StringComparison.OrdinalIgnoreCase) OrElse Hash = e.FingerPrintSHA256.TrimEnd("="c)
    End Function

    ' A remote path that ends in / or names an existing folder gets the local file's name.
    Public Function PutFiles(localPath As String, remotePath As String, Optional remove As Boolean = False, Optional options As TransferOptions = Nothing) As TransferOperationResult
        ' The options argument is never read, so its TransferMode has no effect here, unlike
        ' WinSCP, which applies the transfer options it is given.
        If Cliente Is Nothing Then Throw New InvalidOperationException("Session is not opened")
        Dim Resultado As New TransferOperationResult
        Dim Destino As String = remotePath
        Try
            If Destino.EndsWith("/") OrElse (Cliente.Exists(Destino) AndAlso Cliente.GetAttributes(Destino).IsDirectory) Then
                Destino = Destino.TrimEnd("/"c) & "/" & Path.GetFileName(localPath)
            End If
            ' localPath is opened as one plain file, so a wildcard mask or a folder, which WinSCP
            ' expands or uploads whole, only makes this open fail and ends up as a failure in the
            ' result.
            Using Origen As New FileStream(localPath, FileMode.Open, FileAccess.Read)
                Cliente.UploadFile(Origen, Destino, True)
            End Using
            If remove Then File.Delete(localPath)
        Catch ex As Exception When TypeOf ex Is SshException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Resultado.Agrega_Fallo(New SessionRemoteException("Error transferring file '" & localPath & "' to '" & Destino & "'. " & ex.Message, ex))
        End Try
        Return Resultado
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Cliente IsNot Nothing Then
            If Cliente.IsConnected Then Cliente.Disconnect()
            Cliente.Dispose()
            Cliente = Nothing
        End If
    End Sub
End Class
