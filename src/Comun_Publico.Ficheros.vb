Imports System.IO

' Module Comun_Publico: the program's files and folders (CONFIG.TXT, company folders) and the
' screen scaling.
Partial Module Comun_Publico

    ''' <summary>Creates the program folder and an empty CONFIG.TXT in it when they are missing.</summary>
    Public Sub Crea_Config()
        If Not Directory.Exists(WsofysPath) Then Directory.CreateDirectory(WsofysPath)
        If Not File.Exists(WsofysPath & "\CONFIG.TXT") Then File.WriteAllText(WsofysPath & "\CONFIG.TXT", "")
    End Sub

    ''' <summary>True when CONFIG.TXT, the list of companies and start settings, can be read.</summary>
    Public Function Abrira_Config() As Boolean
        Return File.Exists(WsofysPath & "\CONFIG.TXT")
    End Function

    ''' <summary>The first line of CONFIG.TXT that holds Clave (in any case), or "".</summary>
    Public Function Config(ByVal Clave As String) As String
        If Clave = "" Or Not Abrira_Config() Then Return ""
        For Each Linea As String In File.ReadAllLines(WsofysPath & "\CONFIG.TXT")
            If InStr(UCase(Linea), UCase(Clave)) > 0 Then Return Trim(Linea)
        Next
        Return ""
    End Function

    ''' <summary>True when the file exists (a name may hold * and ?); with Avisa a missing file is
    ''' reported.</summary>
    Public Function Existe_fic(ByVal Fichero As String, Optional ByVal Avisa As Boolean = False) As Boolean
        Dim Existe As Boolean = False
        If Not Nada(Fichero) Then
            If InStr(Fichero, "*") > 0 Or InStr(Fichero, "?") > 0 Then
                Dim Carpeta As String = Path_Fichero(Fichero)
                Existe = Directory.Exists(Carpeta) AndAlso Directory.GetFiles(Carpeta, Nombre_Fichero(Fichero)).Length > 0
            Else
                Existe = File.Exists(Fichero)
            End If
        End If
        If Not Existe And Avisa Then MsgBox("No existe el fichero " & Fichero)
        Return Existe
    End Function

    ''' <summary>True when the folder exists; with Avisa a missing folder is reported.</summary>
    Public Function Existe_dir(ByVal Carpeta As String, Optional ByVal Avisa As Boolean = False) As Boolean
        Dim Existe As Boolean = Not Nada(Carpeta) AndAlso Directory.Exists(Carpeta)
        If Not Existe And Avisa Then MsgBox("No existe la carpeta " & Carpeta)
        Return Existe
    End Function

    ''' <summary>True when the folder or file can't be written to.</summary>
    Public Function Solo_Lectura(ByVal Ruta As String) As Boolean
        If File.Exists(Ruta) Then Return (File.GetAttributes(Ruta) And FileAttributes.ReadOnly) <> 0
        If Not Directory.Exists(Ruta) Then Return True
        Try
            Dim Prueba As String = Ruta & "\" & Guid.NewGuid().ToString("N") & ".TMP"
            File.WriteAllText(Prueba, "")
            File.Delete(Prueba)
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>The last part of a path: the file or folder name.</summary>
    Public Function Nombre_Fichero(ByVal Ruta As String) As String
        Dim S As String = Replace(RCadena(Ruta), "/", "\")
        If S.EndsWith("\") Then S = S.Substring(0, S.Length - 1)
        Return Mid(S, InStrRev(S, "\") + 1)
    End Function

    ''' <summary>The folder part of a path, with its last backslash.</summary>
    Public Function Path_Fichero(ByVal Ruta As String) As String
        Dim S As String = Replace(RCadena(Ruta), "/", "\")
        Return Left(S, InStrRev(S, "\"))
    End Function

    ''' <summary>The three-letter table code a file or screen name ends with.</summary>
    Public Function Nom_Fic3(ByVal Nombre As String) As String
        Return Right(Trim(Nombre), 3)
    End Function

    ''' <summary>The names of the files that match "folder\pattern" ("*." is a file without
    ''' extension), without their folder, from index 1.</summary>
    Public Function Lista_Ficheros(ByVal Patron As String) As String()
        Dim Lista As New List(Of String)
        Lista.Add("")
        Dim Carpeta As String = Path_Fichero(Patron)
        Dim Filtro As String = Nombre_Fichero(Patron)
        If Carpeta = "" Then Carpeta = "."
        If Directory.Exists(Carpeta) Then
            Dim SinExtension As Boolean = Filtro.EndsWith(".") And Not Filtro.EndsWith("..")
            For Each F As String In Directory.GetFiles(Carpeta, If(SinExtension, Filtro.TrimEnd("."c), Filtro))
                If SinExtension AndAlso Path.GetExtension(F) <> "" Then Continue For
                Lista.Add(Path.GetFileName(F))
            Next
        End If
        Return Lista.ToArray()
    End Function

    ''' <summary>Fills Lista from index 1 with every file called Nombre under Carpeta, down to
    ''' Niveles folders deep (-1: all), in folders whose path holds Filtro; with Avisa reports
    ''' when none is found.</summary>
    Public Sub Lista_Ficheros_Recursiva(ByVal Carpeta As String, ByVal Nombre As String, ByRef Lista() As String, ByVal Niveles As Integer, ByVal Filtro As String, ByVal Avisa As Boolean)
        Dim Hallados As New List(Of String)
        Hallados.Add("")
        Busca_Ficheros(Carpeta, Nombre, Hallados, Niveles, Filtro)
        Lista = Hallados.ToArray()
        If Hallados.Count = 1 And Avisa Then MsgBox("No se encontró " & Nombre & " en " & Carpeta)
    End Sub

    Private Sub Busca_Ficheros(ByVal Carpeta As String, ByVal Nombre As String, ByVal Hallados As List(Of String), ByVal Niveles As Integer, ByVal Filtro As String)
        If Not Directory.Exists(Carpeta) Then Exit Sub
        Try
            If Filtro = "" OrElse InStr(UCase(Carpeta), UCase(Filtro)) > 0 Then
                For Each F As String In Directory.GetFiles(Carpeta)
                    If UCase(Path.GetFileName(F)) = UCase(Nombre) Then Hallados.Add(F)
                Next
            End If
            If Niveles <> 0 Then
                For Each D As String In Directory.GetDirectories(Carpeta)
                    Busca_Ficheros(D, Nombre, Hallados, Niveles - 1, Filtro)
                Next
            End If
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>The time a file was last written, dd/MM/yyyy HH:mm:ss, or "" for a missing file.</summary>
    Public Function Ultima_Modif(ByVal Fichero As String) As String
        If Not File.Exists(Fichero) Then Return ""
        Return Format(File.GetLastWriteTime(Fichero), "dd/MM/yyyy HH:mm:ss")
    End Function

    ''' <summary>A size or position of a screen designed at OrigenX by OrigenY pixels, scaled down
    ''' along X or Y to a display smaller than that design; on a larger display it keeps its design
    ''' size (a form font scaled above 50 is what the screens read as a regional-settings fault).
    ''' Tipo names what is scaled.</summary>
    Public Function Resolu(ByVal Medida As Object, ByVal Eje As String, ByVal OrigenX As Integer, ByVal OrigenY As Integer, Optional ByVal Tipo As String = "") As Integer
        Dim V As Double = Valor(Medida)
        If UCase(Eje) = "X" Then
            If OrigenX > Ancho_Pantalla Then V = V * Ancho_Pantalla / OrigenX
        ElseIf OrigenY > Alto_Pantalla Then
            V = V * Alto_Pantalla / OrigenY
        End If
        Return CInt(Math.Round(V))
    End Function

    ''' <summary>The name or address under which a SQL Server is reached from this machine. The
    ''' servers of SOFYSSQL.TXT are used as written.</summary>
    Public Function Servidor_Ok(ByVal Servidor As String) As String
        Return Trim(Servidor)
    End Function

End Module
