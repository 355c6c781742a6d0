' Module Datos: connection strings and small helpers over the rows Datos reads.
Partial Module Datos

    ''' <summary>The connection string of a data source:
    ''' "" the open company (SqlDatos, or its BRALETRO.MDB for an Access company);
    ''' an Access file ("CONFIG.MDB" in the program folder, "BRALETRO.MDB" in the company folder,
    ''' or a full path) in the Jet form of Cnn_Std, with Password as its database password (the
    ''' company's own when it is protected); CONFIG.MDB is catalog CONFIG when Config_Sql;
    ''' "SQLSERVER|server|catalog|user|password" (a "##" password decoded; no catalog: the server);
    ''' a connection string stays as it is.</summary>
    Public Function Genera_Cnn(Optional ByVal Origen As String = "", Optional ByVal Password As String = "") As String
        Dim S As String = Trim(Origen)
        If S = "" Then
            If SqlServer Then Return SqlDatos
            S = Glo_Path_Braletro
        End If
        If UCase(S).StartsWith("SQLSERVER|") Then
            Dim Campos() As String = Get_Campos(S)
            Dim Res As String = "Data Source=" & Servidor_Ok(Campos(2)) & ";"
            If UBound(Campos) >= 3 AndAlso Trim(Campos(3)) <> "" Then Res &= "Initial Catalog=" & UCase(Trim(Campos(3))) & ";"
            If UBound(Campos) >= 4 AndAlso Campos(4) <> "" Then Res &= "User ID=" & Campos(4) & ";"
            If UBound(Campos) >= 5 AndAlso Campos(5) <> "" Then
                Res &= "Password=" & Des_Catalogo_Usuario_Password(If(UBound(Campos) >= 3, Trim(Campos(3)), ""), Campos(5)) & ";"
            End If
            Return Res & "Workstation ID=" & Glo_Usu
        End If
        Dim Mayus As String = UCase(S)
        ' With the configuration in SQL Server (Config_Sql), CONFIG.MDB is its catalog CONFIG.
        If Mayus = "CONFIG.MDB" And Config_Sql And SqlServer Then Return Conexion_Config_Sql()
        If Mayus.EndsWith(".MDB") Or Mayus.EndsWith(".ACCDB") Then
            Dim Fichero As String = S
            If InStr(S, "\") = 0 And InStr(S, "/") = 0 Then
                If Mayus = "CONFIG.MDB" Then Fichero = Config_Path & S Else Fichero = Glo_Path & S
            End If
            If Password = "" And Protegida And Mayus.EndsWith("BRALETRO.MDB") Then Password = Password_Braletro
            Dim Res As String = Replace(Cnn_Std, "Data Source=MY.MDB", "Data Source=" & Fichero)
            If Password <> "" Then Res = Replace(Res, "Jet OLEDB:Database Password=""""", "Jet OLEDB:Database Password=""" & Password & """")
            Return Res
        End If
        Return S
    End Function

    ''' <summary>The highest value of a column (0 for none), over the rows that meet Condicion.</summary>
    Public Function Max_Campo(ByVal Tabla As String, ByVal Campo As String, Optional ByVal Condicion As String = "", Optional ByVal ConnStr As String = "") As Double
        Dim Query As String = "SELECT MAX(" & Campo & ") FROM " & Tabla
        If Trim(Condicion) <> "" Then Query &= " WHERE " & Condicion
        Dim Ds As DataSet = Sel(Query, "", ConnStr, False)
        If Ds.Tables.Count = 0 OrElse Ds.Tables(0).Rows.Count = 0 Then Return 0
        Return Valor(Ds.Tables(0).Rows(0)(0))
    End Function

    ''' <summary>The first value of the first row of a query as text ("" for none).</summary>
    Public Function Sql_Sel_Dr(ByVal Query As String, Optional ByVal ConnStr As String = "") As String
        Dim Ds As DataSet = Sel(Query, "", ConnStr, False)
        If Ds.Tables.Count = 0 OrElse Ds.Tables(0).Rows.Count = 0 Then Return ""
        Return Cadena(Ds.Tables(0).Rows(0)(0))
    End Function

    ''' <summary>A new row of table Destino with the values of a row of table Origen, column by
    ''' column: a column named with the code Origen takes the one named with Destino (DOCCAC to
    ''' DOCCFC); other columns keep their names.</summary>
    Public Function Copy_Row(ByVal Fila As DataRow, ByVal Origen As String, ByVal Destino As String) As DataRow
        Dim Nueva As DataRow = New_row(Destino)
        If Nueva Is Nothing Then Nueva = Fila.Table.Clone().NewRow()
        For Each C As DataColumn In Fila.Table.Columns
            Dim Nombre As String = C.ColumnName
            If UCase(Nombre).EndsWith(UCase(Origen)) Then Nombre = Left(Nombre, Len(Nombre) - Len(Origen)) & Destino
            If Nueva.Table.Columns.Contains(Nombre) AndAlso Not Nueva.Table.Columns(Nombre).ReadOnly Then
                Try
                    Nueva(Nombre) = Fila(C)
                Catch ex As ArgumentException
                    Depura("Copy_Row: " & Nombre & " " & ex.Message, False)
                End Try
            End If
        Next
        Return Nueva
    End Function

    ''' <summary>A table of the row's columns that holds a copy of the row.</summary>
    Public Function Convierte_Row_Table(ByVal Fila As DataRow) As DataTable
        Dim Tabla As DataTable = Fila.Table.Clone()
        Tabla.Rows.Add(Fila.ItemArray)
        Return Tabla
    End Function

End Module
