' Stand-in for the Windows Internet library (wininet.dll) FTP functions that FtpBraletro calls
' with no Declare of its own. The library can't be had off Windows, so these functions keep its
' names, handle values and error codes and do the real FTP work through FluentFTP: one control
' connection for each InternetConnect handle, as the library keeps it. A failing call leaves its
' error code where Err.LastDllError reads it, and a server's refusal leaves the server's reply
' for InternetGetLastResponseInfo.
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports FluentFTP
Imports FluentFTP.Exceptions

Public Module Wininet

    Public Const MAX_PATH As Integer = 260
    Public Const INTERNET_SERVICE_FTP As Integer = 1
    Public Const INTERNET_FLAG_RELOAD As Integer = &H80000000

    Private Const INTERNET_FLAG_PASSIVE As Integer = &H8000000
    Private Const FTP_TRANSFER_TYPE_ASCII As Integer = 1
    Private Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    Private Const ERROR_FILE_NOT_FOUND As Integer = 2
    Private Const ERROR_PATH_NOT_FOUND As Integer = 3
    Private Const ERROR_ACCESS_DENIED As Integer = 5
    Private Const ERROR_INVALID_HANDLE As Integer = 6
    Private Const ERROR_NO_MORE_FILES As Integer = 18
    Private Const ERROR_FILE_EXISTS As Integer = 80
    Private Const ERROR_INTERNET_TIMEOUT As Integer = 12002
    Private Const ERROR_INTERNET_EXTENDED_ERROR As Integer = 12003
    Private Const ERROR_INTERNET_NAME_NOT_RESOLVED As Integer = 12007
    Private Const ERROR_INTERNET_LOGIN_FAILURE As Integer = 12015
    Private Const ERROR_INTERNET_CANNOT_CONNECT As Integer = 12029

    Public Structure WIN32_FIND_DATA
        Public dwFileAttributes As Integer
        Public cFileName As String
    End Structure

    ' What a handle stands for: an internet session (its agent name), an FTP connection, or a
    ' directory search with the entries not yet returned.
    Private ReadOnly Manejadores As New Dictionary(Of Integer, Object)
    Private UltimoHandle As Integer
    Private UltimaRespuesta As String = ""
    Private UltimoCodigo As Integer

    Private Function Nuevo_Handle(Objeto As Object) As Integer
        UltimoHandle += 1
        Manejadores(UltimoHandle) = Objeto
        Return UltimoHandle
    End Function

    Private Function Conexion(hConnect As Integer) As FtpClient
        Dim Objeto As Object = Nothing
        If Manejadores.TryGetValue(hConnect, Objeto) Then Return TryCast(Objeto, FtpClient)
        Return Nothing
    End Function

    ' Err.LastDllError reads the last error that a library call left, which only the runtime's
    ' own SetLastWin32Error writes.
    Private Sub Fija_Error(Codigo As Integer)
        GetType(Marshal).GetMethod("SetLastWin32Error", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {Codigo})
    End Sub

    ' A server's refusal keeps its reply for InternetGetLastResponseInfo, as the library does.
    Private Function Falla(ex As Exception, Cliente As FtpClient) As Boolean
        Dim Codigo As Integer
        Dim Comando = TryCast(ex, FtpCommandException)
        If Comando IsNot Nothing Then
            UltimaRespuesta = Comando.CompletionCode & " " & Cliente.LastReply.Message
            Integer.TryParse(Comando.CompletionCode, UltimoCodigo)
            Codigo = If(TypeOf ex Is FtpAuthenticationException, ERROR_INTERNET_LOGIN_FAILURE, ERROR_INTERNET_EXTENDED_ERROR)
        ElseIf TypeOf ex Is FileNotFoundException Then
            Codigo = ERROR_FILE_NOT_FOUND
        ElseIf TypeOf ex Is DirectoryNotFoundException Then
            Codigo = ERROR_PATH_NOT_FOUND
        ElseIf TypeOf ex Is UnauthorizedAccessException Then
            Codigo = ERROR_ACCESS_DENIED
        ElseIf TypeOf ex Is TimeoutException Then
            Codigo = ERROR_INTERNET_TIMEOUT
        ElseIf ex.InnerException IsNot Nothing Then
            Return Falla(ex.InnerException, Cliente)
        ElseIf TypeOf ex Is SocketException Then
            Codigo = If(CType(ex, SocketException).SocketErrorCode = SocketError.HostNotFound, ERROR_INTERNET_NAME_NOT_RESOLVED, ERROR_INTERNET_CANNOT_CONNECT)
        Else
            UltimaRespuesta = ex.Message
            UltimoCodigo = 0
            Codigo = ERROR_INTERNET_EXTENDED_ERROR
        End If
        Fija_Error(Codigo)
        Return False
    End Function

    Public Function InternetOpen(sAgent As String, lAccessType As Integer, sProxyName As String, sProxyBypass As String, lFlags As Integer) As Integer
        Return Nuevo_Handle(sAgent)
    End Function

    Public Function InternetConnect(hInternetSession As Integer, sServerName As String, nServerPort As Integer, sUsername As String, sPassword As String, lService As Integer, lFlags As Integer, lContext As Integer) As Integer
        If Not Manejadores.ContainsKey(hInternetSession) OrElse lService <> INTERNET_SERVICE_FTP Then
            Fija_Error(ERROR_INVALID_HANDLE)
            Return 0
        End If
        Dim Cliente As New FtpClient(sServerName, sUsername, sPassword, If(nServerPort = 0, 21, nServerPort))
        Cliente.Config.DataConnectionType = If((lFlags And INTERNET_FLAG_PASSIVE) <> 0, FtpDataConnectionType.AutoPassive, FtpDataConnectionType.AutoActive)
        Try
            Cliente.Connect()
        Catch ex As Exception
            Falla(ex, Cliente)
            Cliente.Dispose()
            Return 0
        End Try
        Return Nuevo_Handle(Cliente)
    End Function

    ' Runs an action on the FTP session of a handle: False, with the error set, when the handle is
    ' unknown or the action fails.
    Private Function Opera(hFtpSession As Integer, Accion As Action(Of FtpClient)) As Boolean
        Dim Cliente = Conexion(hFtpSession)
        If Cliente Is Nothing Then Fija_Error(ERROR_INVALID_HANDLE) : Return False
        Try
            Accion(Cliente)
        Catch ex As Exception
            Return Falla(ex, Cliente)
        End Try
        Return True
    End Function

    Public Function FtpSetCurrentDirectory(hFtpSession As Integer, lpszDirectory As String) As Boolean
        Return Opera(hFtpSession, Sub(Cliente) Cliente.SetWorkingDirectory(lpszDirectory))
    End Function

    Public Function FtpPutFile(hFtpSession As Integer, lpszLocalFile As String, lpszRemoteFile As String, dwFlags As Integer, dwContext As Integer) As Boolean
        Return Opera(hFtpSession, Sub(Cliente)
                                      Cliente.Config.UploadDataType = If((dwFlags And 3) = FTP_TRANSFER_TYPE_ASCII, FtpDataType.ASCII, FtpDataType.Binary)
                                      Using Origen As New FileStream(lpszLocalFile, FileMode.Open, FileAccess.Read)
                                          If Cliente.UploadStream(Origen, lpszRemoteFile, FtpRemoteExists.Overwrite) <> FtpStatus.Success Then Throw New FtpCommandException(Cliente.LastReply)
                                      End Using
                                  End Sub)
    End Function

    Public Function FtpGetFile(hFtpSession As Integer, lpszRemoteFile As String, lpszNewFile As String, fFailIfExists As Boolean, dwFlagsAndAttributes As Integer, dwFlags As Integer, dwContext As Integer) As Boolean
        Dim Cliente = Conexion(hFtpSession)
        If Cliente Is Nothing Then Fija_Error(ERROR_INVALID_HANDLE) : Return False
        If fFailIfExists AndAlso File.Exists(lpszNewFile) Then Fija_Error(ERROR_FILE_EXISTS) : Return False
        Try
            Cliente.Config.DownloadDataType = If((dwFlags And 3) = FTP_TRANSFER_TYPE_ASCII, FtpDataType.ASCII, FtpDataType.Binary)
            ' The file is read whole before the local one is written, so a refused download
            ' leaves no empty file behind.
            Dim Contenido() As Byte = Nothing
            If Not Cliente.DownloadBytes(Contenido, lpszRemoteFile) Then
                Return Falla(New FtpCommandException(Cliente.LastReply), Cliente)
            End If
            File.WriteAllBytes(lpszNewFile, Contenido)
        Catch ex As Exception
            Return Falla(ex, Cliente)
        End Try
        Return True
    End Function

    Public Function FtpDeleteFile(hFtpSession As Integer, lpszFileName As String) As Boolean
        Return Opera(hFtpSession, Sub(Cliente) Cliente.DeleteFile(lpszFileName))
    End Function

    Public Function FtpRenameFile(hFtpSession As Integer, lpszExisting As String, lpszNew As String) As Boolean
        Return Opera(hFtpSession, Sub(Cliente) Cliente.Rename(lpszExisting, lpszNew))
    End Function

    ' The search lists the current directory; entries whose name doesn't fit the pattern are left
    ' out, as the library does.
    Public Function FtpFindFirstFile(hFtpSession As Integer, lpszSearchFile As String, ByRef lpFindFileData As WIN32_FIND_DATA, dwFlags As Integer, dwContent As Integer) As Integer
        Dim Cliente = Conexion(hFtpSession)
        If Cliente Is Nothing Then Fija_Error(ERROR_INVALID_HANDLE) : Return 0
        Dim Entradas As New Queue(Of FtpListItem)
        Try
            For Each Entrada In Cliente.GetListing()
                If Cumple_Patron(lpszSearchFile, Entrada.Name) Then Entradas.Enqueue(Entrada)
            Next
        Catch ex As Exception
            Falla(ex, Cliente)
            Return 0
        End Try
        If Entradas.Count = 0 Then Fija_Error(ERROR_NO_MORE_FILES) : Return 0
        Dim hFind = Nuevo_Handle(Entradas)
        InternetFindNextFile(hFind, lpFindFileData)
        Return hFind
    End Function

    Private Function Cumple_Patron(Patron As String, Nombre As String) As Boolean
        If String.IsNullOrEmpty(Patron) OrElse Patron = "*.*" OrElse Patron = "*" Then Return True
        Return Nombre Like Patron
    End Function

    Public Function InternetFindNextFile(hFind As Integer, ByRef lpvFindData As WIN32_FIND_DATA) As Integer
        Dim Objeto As Object = Nothing
        Manejadores.TryGetValue(hFind, Objeto)
        Dim Entradas = TryCast(Objeto, Queue(Of FtpListItem))
        If Entradas Is Nothing Then Fija_Error(ERROR_INVALID_HANDLE) : Return 0
        If Entradas.Count = 0 Then Fija_Error(ERROR_NO_MORE_FILES) : Return 0
        Dim Entrada = Entradas.Dequeue()
        lpvFindData.cFileName = Entrada.Name
        lpvFindData.dwFileAttributes = If(Entrada.Type = FtpObjectType.Directory, FILE_ATTRIBUTE_DIRECTORY, FILE_ATTRIBUTE_NORMAL)
        Return 1
    End Function

    Public Function InternetCloseHandle(hInet As Integer) As Boolean
        Dim Objeto As Object = Nothing
        If Not Manejadores.TryGetValue(hInet, Objeto) Then Fija_Error(ERROR_INVALID_HANDLE) : Return False
        Manejadores.Remove(hInet)
        If TypeOf Objeto Is FtpClient Then
            Try
                CType(Objeto, FtpClient).Disconnect()
            Catch
            End Try
            CType(Objeto, FtpClient).Dispose()
        End If
        Return True
    End Function

    ' The buffer is ByRef here as a Declare's ByVal String is in effect: the library writes the
    ' reply into it. A buffer too short for the reply only gets the length the reply needs.
    Public Function InternetGetLastResponseInfo(ByRef lpdwError As Integer, ByRef lpszBuffer As String, ByRef lpdwBufferLength As Integer) As Integer
        lpdwError = UltimoCodigo
        If lpszBuffer Is Nothing OrElse lpszBuffer.Length <= UltimaRespuesta.Length Then
            lpdwBufferLength = UltimaRespuesta.Length
            Return 0
        End If
        lpszBuffer = UltimaRespuesta
        lpdwBufferLength = UltimaRespuesta.Length
        Return 1
    End Function

End Module
