Imports System.IO
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module Datos

    ''' <summary>
    ''' Runs Query against a database file whose connection string Genera_Cnn builds from MyMdb,
    ''' passing that string to Sel. The shared Usa_Conexion flag is cleared for the call and put
    ''' back afterwards.
    ''' </summary>
    Function Sel_Mdb(Query As String, MyMdb As String, Password As String) As DataSet
        Dim Ds_Opciones As DataSet
        Dim myCnStr As String
        Dim Ha_Rellena As Boolean

        ' The caller's Usa_Conexion value is kept here so that Sel runs with the flag False, and
        ' it is restored once Sel returns.
        Dim Usa_Conexion_Dos_Bases As Boolean = Usa_Conexion
        Usa_Conexion = False

        myCnStr = Genera_Cnn(MyMdb,
            "")

        ' With a password, the empty Database Password setting in the generated string is filled
        ' in. If the string has no such empty setting, Replace changes nothing and the password is
        ' not used.
        If Password <> "" Then
            myCnStr = Replace(myCnStr, "Database Password=""""", "Database Password=""" & Password & """")
        End If

        Ds_Opciones = Sel(Query,
        "", myCnStr, False, Ha_Rellena,
        "", "", False)
        Usa_Conexion = Usa_Conexion_Dos_Bases

        Return Ds_Opciones

    End Function
    ''' <summary>
    ''' Turns the value of column Dc in row Campos into a SQL literal, quoted or not by its .NET
    ''' type, for building INSERT or UPDATE text. Avisa decides whether truncation is reported to
    ''' the user with a message box.
    ''' </summary>
    Function Dato_Col(Dc As DataColumn, Campos As DataRow, Avisa As Boolean, Es_Config_o_Tsql As Boolean) As String
        Dim Err As Boolean = False
        Dim Cada As String
        Dim Dato As String
        Dim Sep As String
        ' Single quotes are used for SQL Server or when Es_Config_o_Tsql is set; otherwise values
        ' are wrapped in double quotes.
        If SqlServer Or Es_Config_o_Tsql Then Sep = "'" Else Sep = Chr(34)

        ' The choice is made on the type's full name. Any type not listed goes to Case Else and is
        ' quoted in its default string form.
        Select Case Dc.DataType.ToString
            Case "System.String"
                If SqlServer Or Es_Config_o_Tsql Then
                    Cada = Campos(Dc.ColumnName).ToString.Trim
                    ' An empty or null text becomes one space, so the literal is ' ' and never ''.
                    If Cada = "" Then Cada = " "
                    ' A MaxLength of 0 or less is taken as no limit. For example, with MaxLength
                    ' 5, "ABCDEFG" becomes "ABCDE".
                    If Dc.MaxLength > 0 And Len(Cada) > Dc.MaxLength Then
                        Cada = Mid(Cada, 1, Dc.MaxLength)
                        If Avisa Then MsgBox("AVISO: El texto " & vbCr & Cada & vbCr & " ha sido truncado por exceso de tamaño")
                    End If
                    ' Quotes are doubled after truncation, so a length check never counts them.
                    ' For example, O'Neil becomes 'O''Neil'.
                    Cada = Replace(Cada, "'", "''")
                    Dato = Sep & Cada & Sep
                Else
                    ' In this branch the separator is the double quote, so any double quote inside
                    ' the value is replaced by two single quotes and cannot close the literal
                    ' early.
                    Cada = Replace(RCadena(Campos(Dc.ColumnName)), Chr(34), "''")
                    ' Whatever the column's MaxLength, DESART is cut silently to 60 characters,
                    ' with no warning.
                    If UCase(Dc.ColumnName) = "DESART" Then If Len(Cada) > 60 Then Cada = Mid(Cada, 1, 60)
                    If Dc.MaxLength > 0 And Len(Cada) > Dc.MaxLength Then
                        Cada = Mid(Cada, 1, Dc.MaxLength)
                        If Avisa Then MsgBox("AVISO: El texto " & vbCr & Cada & vbCr & " ha sido truncado por exceso de tamaño")
                    End If
                    If Cada = "" Then Cada = " "
                    Dato = Sep & Cada & Sep
                End If
            Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Float", "System.Byte"

                ' Numbers go unquoted, with every comma turned into a point. For example, a text
                ' of 12,5 from Valor becomes 12.5.
                Dato = Replace(Valor(Campos(Dc.ColumnName)), ",", ".")

            Case "System.DateTime"
                ' An empty date, as judged by Nada, becomes the quoted time 0:0:0.
                If Nada(Campos(Dc.ColumnName), False) Then
                    Dato = Sep & "0:0:0" & Sep
                Else
                    If Err And Es_Config_o_Tsql And InStr(Config_ConnSql, "servidor-remoto.example") > 0 Then
                        Dato = Sep & formato(Campos(Dc.ColumnName), "mm/dd/aaaa", 0) & Sep
                    Else
                        ' The date is quoted in its default string form, so the literal follows
                        ' the current culture's date format.
                        Dato = Sep & Campos(Dc.ColumnName) & Sep
                    End If
                End If
            Case Else
                Dato = Sep & Campos(Dc.ColumnName) & Sep
        End Select
        Return (Dato)
    End Function
    ''' <summary>
    ''' Runs SelectSQL on the shared ConexionSQL and returns the first result table as XML text with
    ''' no schema. When nothing comes back, a single placeholder row is returned under the name
    ''' Error.
    ''' </summary>
    Function SelXml(SelectSQL As String) As String
        Dim SelectCommand As SqlCommand
        Dim DaEmp As New SqlDataAdapter
        Dim objDs As DataSet = New DataSet
        Dim Err As Boolean
        Dim Mi_Lista As StringWriter
        Dim Rw As DataRow
        Dim I As Int16
        Dim Hay_Fecha As Boolean

        Try
            ' Any failure of the query is caught. In its place a query is run that returns one
            ' ERROR column naming the failed statement, with single quotes doubled so the text
            ' stays a valid literal.
            SelectCommand = New SqlCommand(SelectSQL, ConexionSQL)
            DaEmp.SelectCommand = SelectCommand
            DaEmp.Fill(objDs)
        Catch ex As Exception
            SelectCommand = New SqlCommand("SELECT 'error en [" & Replace(SelectSQL, "'", "''") & "]' AS ERROR", ConexionSQL)
            DaEmp.SelectCommand = SelectCommand
            DaEmp.Fill(objDs)
        End Try

        ' An empty result becomes one blank row, so the XML still holds one element with every
        ' column. Renaming the table changes that element's name from the default Table to Error.
        If objDs.Tables(0).Rows.Count = 0 Then
            objDs.Tables(0).TableName = "Error"
            Rw = objDs.Tables(0).NewRow
            QuitarNulos(Rw, True, False, "")
            For I = 0 To Rw.Table.Columns.Count - 1
                If Rw.Table.Columns(I).DataType.ToString = "System.DateTime" Then
                    ' Date columns in the placeholder row get 01/01/1900 instead of a null.
                    Rw(I) = "01/01/1900"
                End If
            Next
            objDs.Tables(0).Rows.Add(Rw)
        End If

        If objDs.Tables.Count > 0 Then
            ' Date columns are checked for once, so the loop over rows only scans each column when
            ' a date column exists.
            Hay_Fecha = False
            For I = 0 To objDs.Tables(0).Columns.Count - 1
                If objDs.Tables(0).Columns(I).DataType.ToString = "System.DateTime" Then
                    Hay_Fecha = True
                End If
            Next
        End If
        For Each Rw In objDs.Tables(0).Rows
            If Hay_Fecha Then
                For I = 0 To Rw.Table.Columns.Count - 1
                    ' Null dates are filled in before QuitarNulos processes the row.
                    If Rw(I) Is DBNull.Value Then
                        If Rw.Table.Columns(I).DataType.ToString = "System.DateTime" Then
                            Rw(I) = "01/01/1900"
                        End If
                    End If
                Next
            End If
            QuitarNulos(Rw, True, False, "")
        Next
        Mi_Lista = New System.IO.StringWriter
        ' IgnoreSchema writes only the data elements.
        objDs.WriteXml(Mi_Lista, XmlWriteMode.IgnoreSchema)
        SelXml = Mi_Lista.ToString
        ' Every double quote is removed, both those inside data and those around attribute values.
        ' This is why the next line looks for the attribute with no quotes.
        SelXml = Replace(SelXml, Chr(34), "")
        ' This only matches after the previous line has run, so the two Replace calls must stay in
        ' this order.
        SelXml = Replace(SelXml, " xml:space=preserve", "")
    End Function
    ''' <summary>
    ''' Runs SelectSQL on ConexionSQL and returns semicolon-separated text: a header line of column
    ''' names, then one line per row, each ending in CRLF. It falls back to the same ERROR query as
    ''' SelXml.
    ''' </summary>
    Function SelCsv(SelectSQL As String) As String
        Dim SelectCommand As SqlCommand
        Dim DaEmp As New SqlDataAdapter
        Dim objDs As DataSet = New DataSet
        Dim Err As Boolean
        Dim Rw As DataRow
        Dim I As Int16
        Dim Val As String

        Try
            SelectCommand = New SqlCommand(SelectSQL, ConexionSQL)
            DaEmp.SelectCommand = SelectCommand
            DaEmp.Fill(objDs)
        Catch ex As Exception
            SelectCommand = New SqlCommand("SELECT 'error en [" & Replace(SelectSQL, "'", "''") & "]' AS ERROR", ConexionSQL)
            DaEmp.SelectCommand = SelectCommand
            DaEmp.Fill(objDs)
        End Try

        ' The header line is built from the column names.
        SelCsv = ""
        For I = 0 To objDs.Tables(0).Columns.Count - 1
            SelCsv = SelCsv & objDs.Tables(0).Columns(I).ColumnName & ";"
        Next
        ' The trailing semicolon is cut off before the line break is added.
        SelCsv = Mid(SelCsv, 1, Len(SelCsv) - 1) & vbCrLf

        For Each Rw In objDs.Tables(0).Rows
            For I = 0 To objDs.Tables(0).Columns.Count - 1
                Select Case objDs.Tables(0).Columns(I).DataType.ToString
                    Case "System.String"
                        ' Text values are wrapped in double quotes, with inner quotes doubled. For
                        ' example, a"b becomes "a""b".
                        SelCsv = SelCsv & Chr(34) & Replace(Rw(I).ToString, Chr(34), Chr(34) & Chr(34)) & Chr(34) & ";"
                    Case Else
                        ' Other types are written unquoted in their default string form, so
                        ' decimal separators and dates follow the current culture.
                        SelCsv = SelCsv & Rw(I) & ";"
                End Select
            Next
            SelCsv = Mid(SelCsv, 1, Len(SelCsv) - 1) & vbCrLf
        Next
    End Function
    ''' <summary>
    ''' Builds a WHERE condition from every column of Campos that also exists in Claves, for each
    ''' row of Campos. All terms are joined with AND.
    ''' </summary>
    Function Condicion_Fic(Fic As String, Campos As DataTable, Claves As DataTable) As String
        Dim Dc As DataColumn, Camp As DataRow
        Condicion_Fic = ""
        For Each Camp In Campos.Rows
            For Each Dc In Campos.Columns
                ' Claves is used only for its column names; its rows are never read.
                If Claves.Columns.IndexOf(Dc.ColumnName) <> -1 Then
                    If Dc.DataType.ToString = "System.String" Then
                        ' Text keys become double-quoted literals with inner quotes doubled. Other
                        ' keys go through Valor_Str. For example, CODART "A1" and LINEA 3 give
                        ' CODART = "A1" AND LINEA = followed by Valor_Str's form of 3.
                        Condicion_Fic = Condicion_Fic & " AND " & Dc.ColumnName & " = " & Chr(34) & Replace(Camp(Dc).ToString, Chr(34), Chr(34) & Chr(34)) & Chr(34)
                    Else
                        Condicion_Fic = Condicion_Fic & " AND " & Dc.ColumnName & " = " & Valor_Str(Camp(Dc))
                    End If

                End If
            Next
        Next
        ' Each term starts with " AND ", so the string handed to Quita_And begins with one.
        Condicion_Fic = Quita_And(Condicion_Fic)
    End Function
    ''' <summary>
    ''' Deletes the rows of Fic whose key columns, the ones named in Claves, match the values in
    ''' Campos. Ha_Borrado reports the outcome.
    ''' </summary>
    Sub Borra(Fic As String, Campos As DataTable, ConnStr As String, Claves As DataTable,
                  ByRef Ha_Borrado As Boolean, Fic_Logicos As String)
        Dim Dc As DataColumn, Camp As DataRow, Condi_Fic As String
        Dim comm As New SqlCommand, Sent1 As String
        Dim Campos_Fic() As String, Ik As Integer
        Dim Reintentos As Short
        Dim Tiempo_Test As Integer, Tiempo_Test2 As Integer
        Dim Parametros As New List(Of SqlParameter), Valor_Clave As Object

        ' Only SQL Server with a connection string that has no ".MDB" goes on. Everything else is
        ' handed to Access_Borra. This check is case-sensitive.
        If SqlServer And InStr(ConnStr, ".MDB") = 0 Then
        Else
            Access_Borra(Fic, Campos, Claves, ConnStr, Ha_Borrado, Fic_Logicos)
            Exit Sub
        End If
        Ha_Borrado = False
        ' With no columns in Campos, nothing is deleted and Ha_Borrado stays False.
        If Campos.Columns.Count = 0 Then
            comm.Dispose()
            Exit Sub
        End If

        Condi_Fic = ""
        For Each Camp In Campos.Rows
            For Each Dc In Campos.Columns
                If Claves.Columns.IndexOf(Dc.ColumnName) <> -1 Then
                    ' Text and date keys are sent as parameters, and a null becomes an empty
                    ' string. Each name takes the current list count (@Clave0, @Clave1, and so
                    ' on), so names stay unique across all rows.
                    If Dc.DataType.ToString = "System.String" Or Dc.DataType.ToString = "System.DateTime" Then
                        Valor_Clave = Camp(Dc)
                        If IsDBNull(Valor_Clave) Then Valor_Clave = ""
                        Parametros.Add(New SqlParameter("@Clave" & Parametros.Count, Valor_Clave))
                        ' Count minus one is the index of the parameter just added.
                        Condi_Fic = Condi_Fic & " AND " & Dc.ColumnName & " = @Clave" & (Parametros.Count - 1)
                    Else
                        ' Keys of other types are written into the text through Valor_Str.
                        Condi_Fic = Condi_Fic & " AND " & Dc.ColumnName & " = " & Valor_Str(Camp(Dc))
                    End If

                End If
            Next
        Next
        Condi_Fic = Quita_And(Condi_Fic)
        If Fic_Logicos <> "" Then
            ' The array from Get_Campos is read in pairs from index 1. Each odd entry found in the
            ' table name is replaced by the entry that follows it, so the array must hold complete
            ' pairs.
            Campos_Fic = Get_Campos(Fic_Logicos)
            For Ik = 1 To UBound(Campos_Fic) Step 2
                Fic = Replace(Fic, Campos_Fic(Ik), Campos_Fic(Ik + 1))
            Next Ik
        End If

        Sent1 = "DELETE FROM " & Fic & " WHERE " & Condi_Fic
        ' Double quotes in the table name or in inlined values become single quotes. Parameter
        ' values are not affected.
        Sent1 = Replace(Sent1, Chr(34), "'")
        ' Table substitution runs on the final text, after the parameter names are already in
        ' place.
        If Haz_Susti_Tablas Then Sent1 = Sustituye_Tablas(Sent1)

        Depura("Accesodatos: " & Sent1, False)
        ' The flag is set first and each failure path clears it.
        Ha_Borrado = True  'Luego lo ponemos a false si genera error.
        ' Masking with Integer.MaxValue keeps the tick count non-negative. The difference is in
        ' milliseconds and is compared with CTSTiempos.
        If CTSTiempos <> 0 Then Tiempo_Test = Environment.TickCount And Integer.MaxValue
        If ConnStr <> "" Then
            ' With an explicit ConnStr, a private connection is opened and closed on each attempt.
            Dim conn As New SqlConnection(ConnStr)
            comm = New SqlCommand(Sent1, conn)
            comm.CommandTimeout = 0
            comm.Parameters.AddRange(Parametros.ToArray())
            Reintentos = 0
            ' Only a timeout message is retried here, up to 5 attempts in all. Any other error
            ' just clears Ha_Borrado, with no message.
            Do
                Try
                    conn.Open()
                    comm.ExecuteNonQuery()
                    conn.Close()
                Catch ex As Exception
                    conn.Close()
                    Reintentos = Reintentos + 1
                    If InStr(ex.ToString, "tiempo de espera") > 0 AndAlso Reintentos < 5 Then
                        Continue Do
                    End If
                    Ha_Borrado = False
                End Try
                Exit Do
            Loop
        Else
            ' Without ConnStr, the shared ConexionSQL is used with the same command on each retry.
            comm = New SqlCommand(Sent1, ConexionSQL)
            comm.CommandTimeout = 0
            comm.Parameters.AddRange(Parametros.ToArray())
            Err().Clear()
            If Not Siempre_Abierta And ConexionSQL.State = ConnectionState.Closed Then
                ConexionSQL.Open()
            End If
            Reintentos = 0
            ' A retry jumps to Reint_, which sits just before Loop, so Exit Do is skipped and the
            ' command runs again.
            Do
                Try
                    comm.ExecuteNonQuery()
                Catch ex As Exception
                    Reintentos = Reintentos + 1
                    If InStr(ex.ToString, "tiempo de espera") > 0 AndAlso Reintentos < 5 Then
                        GoTo Reint_
                    End If
                    If InStr(ex.ToString, "en el nivel del transporte") > 0 AndAlso Reintentos < 5 Then
                        GoTo Reint_
                    End If
                    If InStr(ex.ToString, "relacionado con la red") > 0 AndAlso Reintentos < 5 Then
                        GoTo Reint_
                    End If
                    ' Deadlocks get up to 15 attempts with a Retardo wait between them. Timeout,
                    ' transport and network errors get 5 attempts.
                    If InStr(ex.ToString, "interbloqueo") > 0 AndAlso Reintentos < 15 Then
                        Retardo(5, False)
                        GoTo Reint_
                    End If
                    Ha_Borrado = False
                    ' Messages about constraints and references are shown through the dedicated
                    ' message routine, together with the statement.
                    If InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or
                          InStr(ex.ToString, "_RESTRICCIONES") Or
                          InStr(ex.ToString, "COLUMN CHECK") Or
                          InStr(ex.ToString, "FOREIGN KEY") Then
                        Mensaje_Jalmera_Sql(ex.ToString, Sent1)
                    Else
                        ' Other errors are shown only in development mode with Avisa_Error set.
                        ' With Avisa_Error off, they are only logged.
                        If Avisa_Error And (Glo_Desarrollo Or Glo_DesarrolloBraletro) Then
                            MsgBox("DESARROLLO AVISO : ERROR en la instrucción " & Datos_Catalogo_Usuario() &
                                   " : " & vbCr & Sent1 & vbCr & ex.ToString & vbCr)
                        End If
                        If Avisa_Error = False Then
                            Depura("### Error sub Borra ### " & Sent1, False)
                        End If
                    End If
                End Try
                Exit Do
Reint_:
            Loop
            If Not Siempre_Abierta Then ConexionSQL.Close()
        End If
        ' Tables listed in Fics_Ram are reloaded through Carga_Ram after the delete. The match is
        ' a substring test.
        If InStr(Fics_Ram, Fic) > 0 Then Carga_Ram(Fic, "*")
        If CTSTiempos <> 0 Then
            Tiempo_Test2 = Environment.TickCount And Integer.MaxValue
            If Tiempo_Test2 - Tiempo_Test > CTSTiempos Then
                Controla_Braletro("Segundos-" & CStr(Tiempo_Test2 - Tiempo_Test) & vbCrLf &
                    Sent1, "TIEMPOS")
            End If
        End If
        comm.Dispose()
    End Sub

    ''' <summary>
    ''' Inserts one row into Fic. Lista_Valores must already hold SQL literals, for example built
    ''' with Dato_Col. Werr is True when the insert fails.
    ''' </summary>
    Sub Ins(Fic As String, Lista_Campos As String, Lista_Valores As String,
            ConnStr As String, ByRef Werr As Boolean)
        Dim Instruc As String, comm As SqlCommand
        Dim dtset As New DataSet
        Dim Tiempo_Test As Integer, Tiempo_Test2 As Integer

        Werr = False
        ' Here ".MDB" is compared on the upper-cased string. On the SQL Server path, ConnStr is
        ' not used and the statement runs on ConexionSQL.
        If SqlServer = False Or InStr(UCase(ConnStr), ".MDB") Then
            Access_Ins(Fic, Lista_Campos, Lista_Valores, ConnStr)
            Exit Sub
        End If

        ' The values are placed into the text as given, so their quoting must match SQL Server
        ' rules.
        Instruc = "INSERT INTO " & Fic & " (" & Lista_Campos & ") VALUES(" & Lista_Valores & ")"
        Depura("AccesoDatos: " & Instruc, False)
' Rei1 is the target for a retry the user asks for. It restarts the timing and builds a new
' command.
Rei1:
        If CTSTiempos <> 0 Then Tiempo_Test = Environment.TickCount And Integer.MaxValue
        comm = New SqlCommand(Instruc, ConexionSQL)
        comm.CommandTimeout = 0
        ' The connection is opened whenever it is closed, whatever Siempre_Abierta says. It is
        ' closed at the end only when Siempre_Abierta is off.
        If ConexionSQL.State = ConnectionState.Closed Then
            ConexionSQL.Open()
        End If

        Try
            Werr = False
            comm.ExecuteNonQuery()
        Catch ex As Exception
            ' Any failure sets Werr. Constraint messages go to the dedicated routine; other
            ' messages are shown unless they contain NO_ERROR.
            Werr = True
            If InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or
            InStr(ex.ToString, "_RESTRICCIONES") Or
            InStr(ex.ToString, "COLUMN CHECK") Or
            InStr(ex.ToString, "FOREIGN KEY") Then
                Mensaje_Jalmera_Sql(ex.ToString, Instruc)
            Else
                If InStr(ex.ToString, "NO_ERROR") = 0 Then
                    MsgBox(ex.ToString & " en " & vbCr & comm.CommandText,
                   vbCritical, "AVISO IMPORTANTE")
                End If
            End If
            ' Only in development mode can the user go back to Rei1 and run the insert again.
            If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                If vbYes = MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?",
                              MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo) Then GoTo Rei1
            End If
        End Try

        ' On success or after a declined retry, the shared connection is closed unless it is meant
        ' to stay open.
        If Not Siempre_Abierta Then ConexionSQL.Close()
        If CTSTiempos <> 0 Then
            Tiempo_Test2 = Environment.TickCount And Integer.MaxValue
            If Tiempo_Test2 - Tiempo_Test > CTSTiempos Then
                Controla_Braletro("Segundos-" & CStr(Tiempo_Test2 - Tiempo_Test) & vbCrLf &
                    Instruc, "TIEMPOS")
            End If
        End If
    End Sub

End Module
