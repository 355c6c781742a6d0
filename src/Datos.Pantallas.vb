''' <summary>The reads the screens make: their lists and records, and the empty rows of a table.</summary>
Partial Module Datos

    ''' <summary>Fic with the logical table names of Fic_Logicos ("logical|physical|...") replaced
    ''' by their physical ones.</summary>
    Friend Function Fic_Fisico(ByVal Fic As String, ByVal Fic_Logicos As String) As String
        If Cadena(Fic_Logicos) = "" Then Return Fic
        Dim Pares() As String = Get_Campos(Fic_Logicos)
        For I As Integer = 1 To UBound(Pares) - 1 Step 2
            Fic = Replace(Fic, Pares(I), Pares(I + 1))
        Next
        Return Fic
    End Function

    ''' <summary>
    ''' Reads "SELECT Columnas FROM Tablas [WHERE Condicion] Orden" (Orden brings its own ORDER BY)
    ''' into a DataSet whose table is "Table". Fic_Logicos "logical|physical|..." renames tables in
    ''' Tablas. Ultima_Select gets the statement sent.
    ''' </summary>
    Public Function Lee_Datos(ByVal Tablas As String, ByVal Columnas As String, ByVal Condicion As String, ByVal Parametros As String, ByVal Orden As String, ByVal Cnn As String, ByVal Fic_Logicos As String, ByRef Ultima_Select As String) As DataSet
        Dim Sentencia As String

        Tablas = Fic_Fisico(Tablas, Fic_Logicos)
        If Trim(Cadena(Columnas)) = "" Then Columnas = "*"
        Sentencia = "SELECT " & Trim(Columnas) & " FROM " & Tablas
        If Trim(Cadena(Condicion)) <> "" Then Sentencia = Sentencia & " WHERE " & Condicion
        Sentencia = Sentencia & Cadena(Orden)
        Ultima_Select = Sentencia
        Return Sel(Sentencia, Parametros, Cadena(Cnn), False)
    End Function

    ''' <summary>Keeps in Ds_Fic an empty table with the columns of company table Fic, so New_row can give rows of it.
    ''' On SQL Server its columns carry the table's defaults (a DEFAULT or a bound default such as
    ''' DEF_UNO), which the new rows and Graba's inserts take.</summary>
    Public Sub Carga_Row_Vacia(ByVal Fic As String)
        Dim Ds As DataSet = Sel("SELECT * FROM " & Fic & " WHERE 1 = 0", "", "", False)
        If Ds.Tables.Count = 0 Then Exit Sub
        Ds.Tables(0).TableName = Fic
        For Each Col As DataColumn In Ds.Tables(0).Columns
            Col.ReadOnly = False
            Col.AllowDBNull = True
        Next
        If SqlServer Then
            For Each Fila As DataRow In Sel_Parametros("SELECT C.NAME, M.TEXT FROM SYSCOLUMNS C INNER JOIN SYSCOMMENTS M ON M.ID = C.CDEFAULT WHERE C.ID = OBJECT_ID(@P0)", Fic).Tables(0).Rows
                ' "CREATE DEFAULT DEF_UNO AS 1", "((1))" or "('N')" give 1 and N.
                Dim Defecto As String = Trim(System.Text.RegularExpressions.Regex.Replace(Cadena(Fila(1)), "^\s*CREATE\s+DEFAULT\s+\S+\s+AS\s+", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                While Defecto.StartsWith("(") And Defecto.EndsWith(")")
                    Defecto = Mid(Defecto, 2, Len(Defecto) - 2)
                End While
                If Defecto.StartsWith("'") And Defecto.EndsWith("'") And Len(Defecto) > 1 Then Defecto = Mid(Defecto, 2, Len(Defecto) - 2)
                Try
                    Ds.Tables(0).Columns(Cadena(Fila(0))).DefaultValue = Defecto
                Catch ex As Exception
                    ' A default that is no value of the column (GETDATE() ...) is left to the server.
                End Try
            Next
        End If
        If Ds_Fic.Tables.IndexOf(Fic) <> -1 Then Ds_Fic.Tables.Remove(Fic)
        Ds_Fic.Tables.Add(Ds.Tables(0).Copy)
    End Sub

End Module
