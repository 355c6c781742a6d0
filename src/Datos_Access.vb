Imports System.Data.OleDb
Imports System.IO

' Module Datos_Access: the Access side of module Datos, for companies kept in BRALETRO.MDB and the
' configuration file CONFIG.MDB. It speaks OLE DB with the Jet connection strings that
' Datos.Genera_Cnn builds from Cnn_Std. Each routine does for an Access file what its namesake
' in Datos does for SQL Server.
Partial Module Datos_Access

    Private ConexionAccess As OleDbConnection
    Private ConexionConfig As OleDbConnection

    ''' <summary>Takes the Access file of ConnStr as the connection of the company.</summary>
    Public Sub Conecta_Access(ByVal ConnStr As String)
        If ConexionAccess IsNot Nothing AndAlso ConexionAccess.State <> ConnectionState.Closed Then ConexionAccess.Close()
        ConexionAccess = New OleDbConnection(ConnStr)
    End Sub

    ''' <summary>Takes CONFIG.MDB (or the given Access file) as the connection of the configuration.</summary>
    Public Sub Conexion_Config(Optional ByVal ConnStr As String = "")
        If ConnStr = "" Then ConnStr = Datos.Genera_Cnn("CONFIG.MDB")
        If ConexionConfig IsNot Nothing AndAlso ConexionConfig.State <> ConnectionState.Closed Then ConexionConfig.Close()
        ConexionConfig = New OleDbConnection(ConnStr)
    End Sub

    ''' <summary>Opens the company's Access connection and keeps it open (Siempre_Abierta).</summary>
    Public Sub Conexion_Abre(Optional ByVal Avisa As Boolean = True)
        Try
            If ConexionAccess IsNot Nothing AndAlso ConexionAccess.State = ConnectionState.Closed Then ConexionAccess.Open()
        Catch ex As Exception
            If Avisa And Avisa_Error Then MsgBox(ex.Message & " en " & ConexionAccess.ConnectionString, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
            Depura("### Error Conexion_Abre ### " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>Closes the company's Access connection.</summary>
    Public Sub Conexion_Cierra(Optional ByVal Avisa As Boolean = True)
        If ConexionAccess IsNot Nothing AndAlso ConexionAccess.State <> ConnectionState.Closed Then ConexionAccess.Close()
    End Sub

    ' The connection a routine works on: the file of ConnStr, or the company's. It comes from the
    ' OLE DB provider's factory: where there is no provider (Mono) that fails with an ordinary
    ' exception, while a failed OleDbConnection constructor leaves an object whose finalizer ends
    ' the program.
    Private Function Conexion(ByVal ConnStr As String) As OleDbConnection
        If ConnStr = "" And ConexionAccess IsNot Nothing Then Return ConexionAccess
        Dim Cn As OleDbConnection = CType(Common.DbProviderFactories.GetFactory("System.Data.OleDb").CreateConnection(), OleDbConnection)
        Cn.ConnectionString = If(ConnStr <> "", ConnStr, Datos.Genera_Cnn(""))
        If ConnStr = "" Then ConexionAccess = Cn
        Return Cn
    End Function

    Private Sub Abre(ByVal Cn As OleDbConnection)
        If Cn.State = ConnectionState.Closed Then Cn.Open()
    End Sub

    Private Sub Cierra(ByVal Cn As OleDbConnection)
        If Cn IsNot ConexionAccess Or Not Siempre_Abierta Then Cn.Close()
    End Sub

    Private Sub Error_Access(ByVal Ex As Exception, ByVal Sentencia As String)
        Depura("### Error Access ### " & Ex.Message & " en " & Sentencia, False)
        If Avisa_Error And Not Ejecutando_Tarea Then MsgBox(Ex.Message & " en " & vbCr & Sentencia, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
    End Sub

    ''' <summary>Runs a SELECT on an Access file. A DataSet without tables means the query failed.</summary>
    Public Function Access_Sel(ByVal Query As String, ByVal Parametros As String, ByVal ConnStr As String, ByVal Coge_Ram As Boolean, Optional ByRef Ha_grabado As Boolean = False, Optional ByRef Datos_Ant As Object = "", Optional ByVal Modificados As String = "") As DataSet
        Dim Ds As New DataSet
        Dim Cn As OleDbConnection = Nothing
        Depura("AccesoDatos: " & Query, False)
        Try
            Cn = Conexion(ConnStr)
            Dim Da As New OleDbDataAdapter(Query, Cn)
            Da.SelectCommand.CommandTimeout = 300
            Da.Fill(Ds)
        Catch ex As Exception
            Error_Access(ex, Query)
        Finally
            If Cn IsNot Nothing Then Cierra(Cn)
        End Try
        Return Ds
    End Function

    ''' <summary>Runs a statement on an Access file; Ok tells whether it ran.</summary>
    Public Sub Access_Sql(ByVal Sentencia As String, ByVal ConnStr As String, Optional ByRef Ok As Boolean = False)
        Dim Cn As OleDbConnection = Conexion(ConnStr)
        Depura("AccesoDatos: " & Sentencia, False)
        Try
            Abre(Cn)
            Dim Cm As New OleDbCommand(Sentencia, Cn)
            Cm.CommandTimeout = 0
            Cm.ExecuteNonQuery()
            Ok = True
        Catch ex As Exception
            Ok = False
            Error_Access(ex, Sentencia)
        Finally
            Cierra(Cn)
        End Try
    End Sub

    ''' <summary>Runs INSERT INTO Fic (Lista_Campos) VALUES (Lista_Valores) on an Access file.</summary>
    Public Sub Access_Ins(ByVal Fic As String, ByVal Lista_Campos As String, ByVal Lista_Valores As String, ByVal ConnStr As String)
        Access_Sql("INSERT INTO " & Fic & " (" & Lista_Campos & ") VALUES(" & Lista_Valores & ")", ConnStr)
    End Sub

    ' The key columns of a table: those of Clv (the keys of the configuration), or its first column.
    Private Function Claves_De(ByVal Fic As String, ByVal Fila As DataRow) As List(Of String)
        Dim Claves As New List(Of String)
        If Clv IsNot Nothing AndAlso Clv.Tables.Contains(Fic) Then
            For Each C As DataColumn In Clv.Tables(Fic).Columns
                If Fila.Table.Columns.Contains(C.ColumnName) Then Claves.Add(C.ColumnName)
            Next
        End If
        If Claves.Count = 0 And Fila.Table.Columns.Count > 0 Then Claves.Add(Fila.Table.Columns(0).ColumnName)
        Return Claves
    End Function

    Private Function Valor_Parametro(ByVal Dato As Object) As Object
        If Dato Is Nothing OrElse IsDBNull(Dato) Then Return DBNull.Value
        If TypeOf Dato Is String AndAlso CStr(Dato) = "" Then Return " "
        Return Dato
    End Function

    ''' <summary>Saves a row in an Access table, as Datos.Graba does: mode "A" inserts, "S" updates,
    ''' any other mode updates the row or inserts it when it is not there. Only the columns of the
    ''' table (named ending with its code), or those of Modificados, are written.</summary>
    Public Sub Access_Graba(ByVal Fic As String, ByVal Campos As DataRow, ByVal Alta_Modif_Solomodif As String, ByVal Cnn_Str As String, Optional ByRef Ha_grabado As Boolean = False, Optional ByRef Datos_Ant As Object = "", Optional ByVal Modificados As String = "", Optional ByVal Fic_Logicos As String = "")
        Dim Tabla As String = Datos.Fic_Fisico(Fic, Fic_Logicos)
        Dim Columnas As New List(Of String)
        For Each C As DataColumn In Campos.Table.Columns
            If C.DataType Is GetType(Byte()) Then Continue For
            If UCase(C.ColumnName).EndsWith(UCase(Fic)) And (Modificados = "" OrElse InStr("," & UCase(Modificados) & ",", "," & UCase(C.ColumnName) & ",") > 0) Then Columnas.Add(C.ColumnName)
        Next
        Dim Claves As List(Of String) = Claves_De(Fic, Campos)
        For Each K As String In Claves
            If Not Columnas.Contains(K) Then Columnas.Add(K)
        Next
        Dim Cn As OleDbConnection = Conexion(Cnn_Str)
        Ha_grabado = False
        Try
            Abre(Cn)
            Dim Filas As Integer = 0
            If Alta_Modif_Solomodif <> "A" Then
                Dim Cm As New OleDbCommand("", Cn)
                Dim Sets As New List(Of String)
                For Each C As String In Columnas
                    If Claves.Contains(C) Then Continue For
                    Sets.Add("[" & C & "] = ?")
                    Cm.Parameters.AddWithValue("@" & C, Valor_Parametro(Campos(C)))
                Next
                Dim Donde As New List(Of String)
                For Each K As String In Claves
                    Donde.Add("[" & K & "] = ?")
                    Cm.Parameters.AddWithValue("@K" & K, Valor_Parametro(Campos(K)))
                Next
                If Sets.Count > 0 Then
                    Cm.CommandText = "UPDATE [" & Tabla & "] SET " & Join(Sets.ToArray(), ", ") & " WHERE " & Join(Donde.ToArray(), " AND ")
                    Depura("AccesoDatos: " & Cm.CommandText, False)
                    Filas = Cm.ExecuteNonQuery()
                Else
                    Dim Existe As New OleDbCommand("SELECT COUNT(*) FROM [" & Tabla & "] WHERE " & Join(Donde.ToArray(), " AND "), Cn)
                    For Each K As String In Claves
                        Existe.Parameters.AddWithValue("@K" & K, Valor_Parametro(Campos(K)))
                    Next
                    Filas = CInt(Existe.ExecuteScalar())
                End If
            End If
            If Filas = 0 And Alta_Modif_Solomodif <> "S" Then
                Dim Cm As New OleDbCommand("", Cn)
                Dim Marcas As New List(Of String)
                For Each C As String In Columnas
                    Marcas.Add("?")
                    Cm.Parameters.AddWithValue("@" & C, Valor_Parametro(Campos(C)))
                Next
                Cm.CommandText = "INSERT INTO [" & Tabla & "] ([" & Join(Columnas.ToArray(), "], [") & "]) VALUES (" & Join(Marcas.ToArray(), ", ") & ")"
                Depura("AccesoDatos: " & Cm.CommandText, False)
                Cm.ExecuteNonQuery()
            End If
            Ha_grabado = True
        Catch ex As Exception
            Error_Access(ex, "Graba " & Tabla)
        Finally
            Cierra(Cn)
        End Try
    End Sub

    ''' <summary>Deletes from an Access table the rows of Campos, found by the key columns of Claves.</summary>
    Public Sub Access_Borra(ByVal Fic As String, ByVal Campos As DataTable, ByVal Claves As DataTable, ByVal ConnStr As String, ByRef Ha_Borrado As Boolean, ByVal Fic_Logicos As String)
        Ha_Borrado = False
        If Campos.Columns.Count = 0 Then Exit Sub
        Fic = Datos.Fic_Fisico(Fic, Fic_Logicos)
        Dim Cn As OleDbConnection = Conexion(ConnStr)
        Try
            Abre(Cn)
            For Each Fila As DataRow In Campos.Rows
                Dim Cm As New OleDbCommand("", Cn)
                Dim Donde As New List(Of String)
                For Each C As DataColumn In Campos.Columns
                    If Claves.Columns.IndexOf(C.ColumnName) = -1 Then Continue For
                    Donde.Add("[" & C.ColumnName & "] = ?")
                    Cm.Parameters.AddWithValue("@" & C.ColumnName, Valor_Parametro(Fila(C)))
                Next
                If Donde.Count = 0 Then Continue For
                Cm.CommandText = "DELETE FROM [" & Fic & "] WHERE " & Join(Donde.ToArray(), " AND ")
                Depura("AccesoDatos: " & Cm.CommandText, False)
                Cm.ExecuteNonQuery()
            Next
            Ha_Borrado = True
        Catch ex As Exception
            Error_Access(ex, "Borra " & Fic)
        Finally
            Cierra(Cn)
        End Try
        If InStr(Fics_Ram, Fic) > 0 Then Carga_Ram(Fic, "*")
    End Sub

    ''' <summary>Reads the version of an Access company (table VERSION) into MiVersion; a file
    ''' without that table gets it, at 7.000, and No_existia tells so.</summary>
    Public Sub Open_Version_Access(ByRef No_existia As Boolean)
        No_existia = False
        MiVersion = ""
        Dim Cn As OleDbConnection = Conexion("")
        Try
            Abre(Cn)
            Dim Ds As New DataSet
            Try
                Dim Da As New OleDbDataAdapter("SELECT * FROM VERSION", Cn)
                Da.Fill(Ds)
                If Ds.Tables(0).Rows.Count > 0 Then MiVersion = Trim(Cadena(Ds.Tables(0).Rows(0)(0)))
                If Existe_fic(Glo_Path & "VERSION7.DAT") Then Kill(Glo_Path & "VERSION7.DAT")
            Catch ex As OleDbException
                No_existia = True
                Call New OleDbCommand("CREATE TABLE VERSION ( VER CHAR(10) )", Cn).ExecuteNonQuery()
                Call New OleDbCommand("CREATE UNIQUE INDEX I_VERSION ON VERSION ([VER])", Cn).ExecuteNonQuery()
                MiVersion = "7.000"
                Call New OleDbCommand("INSERT INTO VERSION ( VER ) VALUES ( '7.000')", Cn).ExecuteNonQuery()
            End Try
        Catch ex As Exception
            Error_Access(ex, "SELECT * FROM VERSION")
        Finally
            Cierra(Cn)
        End Try
    End Sub

    ''' <summary>Stores the image file Fichero in column CampoImagen of the rows of Tabla that meet
    ''' Condicion.</summary>
    Public Sub Guarda_Imagen_Access(ByRef Werr As Boolean, ByVal Tabla As String, ByVal CamposClave As String, ByVal CampoImagen As String, ByVal Condicion As String, ByVal Fichero As String)
        Werr = False
        Dim Cn As OleDbConnection = Conexion("")
        Try
            Abre(Cn)
            Dim Cm As New OleDbCommand("UPDATE " & Tabla & " SET " & CampoImagen & " = ? WHERE " & Condicion, Cn)
            Cm.Parameters.Add("@BLOBData", OleDbType.LongVarBinary).Value = File.ReadAllBytes(Fichero)
            Cm.ExecuteNonQuery()
        Catch ex As Exception
            Werr = True
            Error_Access(ex, "Guarda imagen en " & Tabla & " -> " & Condicion)
        Finally
            Cierra(Cn)
        End Try
    End Sub

    ''' <summary>Reads into Imagen the image in column CampoImagen of the last row of Tabla that
    ''' meets Condicion; Werr tells when there is none.</summary>
    Public Sub Carga_Imagen_Access(ByRef Werr As Boolean, ByVal Tabla As String, ByVal CamposClave As String, ByVal CampoImagen As String, ByVal Condicion As String, ByRef Imagen As Image)
        Werr = False
        Dim Cn As OleDbConnection = Conexion("")
        Try
            Dim Ds As New DataSet
            Dim Da As New OleDbDataAdapter("SELECT " & CamposClave & "," & CampoImagen & " FROM " & Tabla & " WHERE " & Condicion, Cn)
            Da.Fill(Ds, "BLOB")
            Dim M As Integer = Ds.Tables("BLOB").Rows.Count
            If M = 0 OrElse IsDBNull(Ds.Tables("BLOB").Rows(M - 1)(CampoImagen)) Then
                Werr = True
            Else
                Imagen = Image.FromStream(New MemoryStream(CType(Ds.Tables("BLOB").Rows(M - 1)(CampoImagen), Byte())))
            End If
        Catch ex As Exception
            Werr = True
            Imagen = Nothing
            If Not Glo_Automatico And Not Ejecutando_Tarea Then MsgBox("Error al cargar imagen en " & Tabla & " -> " & Condicion)
        Finally
            Cierra(Cn)
        End Try
    End Sub

End Module
