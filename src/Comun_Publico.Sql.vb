Imports System.Data.SqlClient
Imports System.IO

' Module Comun_Publico: the company's parameters (PAR), the linked tables of grouped companies,
' the tables kept in memory and the other helpers around module Datos.
Partial Module Comun_Publico

    ''' <summary>The company's parameters: one column per PAR code, its caption holding the value
    ''' (the screens change a caption for a while: Par_Tab.Columns("ST0").Caption = "N").</summary>
    Public Par_Tab As New DataTable("PAR")

    ' The tables kept in memory (Fics_Ram).
    Private Ram As New DataSet("RAM")

    '--- Queries with parameters, on the open company.
    Private Function Consulta(ByVal Sentencia As String, ByVal ParamArray Valores() As Object) As DataTable
        Dim Tabla As New DataTable
        Using Cn As New SqlConnection(Datos.Genera_Cnn(""))
            Using Cm As New SqlCommand(Sentencia, Cn)
                For I As Integer = 0 To UBound(Valores)
                    Cm.Parameters.AddWithValue("@P" & I, If(Valores(I), DBNull.Value))
                Next
                Using Da As New SqlDataAdapter(Cm)
                    Da.Fill(Tabla)
                End Using
            End Using
        End Using
        Return Tabla
    End Function

    Private Sub Ejecuta(ByVal Sentencia As String, ByVal ParamArray Valores() As Object)
        Using Cn As New SqlConnection(Datos.Genera_Cnn(""))
            Using Cm As New SqlCommand(Sentencia, Cn)
                For I As Integer = 0 To UBound(Valores)
                    Cm.Parameters.AddWithValue("@P" & I, If(Valores(I), DBNull.Value))
                Next
                Cn.Open()
                Cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    '--- Parameters
    ''' <summary>The value of a company parameter, or "" when the company has none of that code.</summary>
    Public Function Par(ByVal Codigo As String) As String
        Dim C As String = UCase(Trim(Codigo))
        If C = "" OrElse Not Par_Tab.Columns.Contains(C) Then Return ""
        Return Par_Tab.Columns(C).Caption
    End Function

    ''' <summary>Loads the company's parameters from PAR: those of every user (XTODOS), then, with
    ''' Del_Usuario, the ones the user has of his own. The company data (EMP01 to EMP13) goes to
    ''' the Glo_Empresa and Glo_Emp_ globals.</summary>
    Public Sub Get_Par(ByVal Del_Usuario As Boolean)
        ' PAR gets USUPAR with the upgrade steps: until then every row is everyone's.
        Dim Ds As DataSet = Datos.Sel("SELECT * FROM PAR", "", "", False)
        Dim Nueva As New DataTable("PAR")
        If Ds.Tables.Count > 0 Then
            If Not Ds.Tables(0).Columns.Contains("USUPAR") Then Ds.Tables(0).Columns.Add("USUPAR")
            For Cual As Integer = 0 To 1
                For Each Fila As DataRow In Ds.Tables(0).Rows
                    Dim Usuario As String = UCase(Cadena(Fila("USUPAR")))
                    Dim Propia As Boolean = Usuario <> "XTODOS" And Usuario <> ""
                    If Cual = 0 And Propia Then Continue For
                    If Cual = 1 And Not (Propia And Del_Usuario And Usuario = UCase(Glo_Usu)) Then Continue For
                    Dim Codigo As String = UCase(Cadena(Fila("CODPAR")))
                    If Codigo = "" Then Continue For
                    If Not Nueva.Columns.Contains(Codigo) Then Nueva.Columns.Add(Codigo)
                    Nueva.Columns(Codigo).Caption = Cadena(Fila("VALPAR"))
                Next
            Next
        End If
        Par_Tab = Nueva
        Glo_Empresa = Par("EMP01") : Glo_Emp_sub = Par("EMP02") : Glo_Emp_cif = Par("EMP03")
        Glo_Emp_dir = Par("EMP04") : Glo_Emp_cpo = Par("EMP05") : Glo_Emp_pob = Par("EMP06")
        Glo_Emp_prv = Par("EMP07") : Glo_Emp_tel = Par("EMP08") : Glo_Emp_fax = Par("EMP09")
        Glo_Emp_ema = Par("EMP10") : Glo_Emp_web = Par("EMP11") : Glo_Emp_re1 = Par("EMP12")
        Glo_Emp_re2 = Par("EMP13")
    End Sub

    ''' <summary>True when the open company is Codigo (its catalog or its folder).</summary>
    Public Function Empresa(ByVal Codigo As String) As Boolean
        Dim C As String = UCase(Trim(Codigo))
        Return C <> "" And (C = UCase(Glo_Catalogo) Or C = UCase(Glo_EmpDir))
    End Function

    '--- Linked tables
    ''' <summary>True when the company reads table Tabla from the linked catalog (Susti_Tablas).</summary>
    Public Function Se_Sustituye_Tabla(ByVal Tabla As String) As Boolean
        If Not Haz_Susti_Tablas Or Susti_Tablas Is Nothing Then Return False
        For I As Integer = 1 To UBound(Susti_Tablas) - 1 Step 2
            If UCase(Trim(Susti_Tablas(I))) = UCase(Trim(Tabla)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The statement with each table of Susti_Tablas (a whole name outside quoted text)
    ''' replaced by its CATALOG..TABLE of the linked catalog.</summary>
    Public Function Sustituye_Tablas(ByVal Sentencia As String) As String
        If Susti_Tablas Is Nothing OrElse UBound(Susti_Tablas) < 2 Then Return Sentencia
        Dim Destinos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For I As Integer = 1 To UBound(Susti_Tablas) - 1 Step 2
            If Trim(Susti_Tablas(I)) <> "" And Not Destinos.ContainsKey(Trim(Susti_Tablas(I))) Then Destinos.Add(Trim(Susti_Tablas(I)), Susti_Tablas(I + 1))
        Next
        Dim Res As New Text.StringBuilder
        Dim P As Integer = 0
        Dim N As Integer = Sentencia.Length
        While P < N
            Dim Ch As Char = Sentencia(P)
            If Ch = "'"c Then
                Dim Fin As Integer = Sentencia.IndexOf("'"c, P + 1)
                If Fin = -1 Then Fin = N - 1
                Res.Append(Sentencia, P, Fin - P + 1)
                P = Fin + 1
            ElseIf Char.IsLetterOrDigit(Ch) Or Ch = "_"c Then
                Dim Ini As Integer = P
                While P < N AndAlso (Char.IsLetterOrDigit(Sentencia(P)) Or Sentencia(P) = "_"c)
                    P += 1
                End While
                Dim Palabra As String = Sentencia.Substring(Ini, P - Ini)
                Dim Antes As Char = If(Ini > 0, Sentencia(Ini - 1), " "c)
                Dim Despues As Char = If(P < N, Sentencia(P), " "c)
                If Destinos.ContainsKey(Palabra) And Antes <> "."c And Antes <> "@"c And Despues <> "("c Then
                    Res.Append(Destinos(Palabra))
                Else
                    Res.Append(Palabra)
                End If
            Else
                Res.Append(Ch)
                P += 1
            End If
        End While
        Return Res.ToString()
    End Function

    '--- Tables kept in memory
    ''' <summary>Loads into memory the table Tabla, or with "" every table of Fics_Ram, unless
    ''' No_Carga_Ram holds the reloads back. Campos names the columns ("*" all).</summary>
    Public Sub Carga_Ram(ByVal Tabla As String, ByVal Campos As String)
        If No_Carga_Ram Then Exit Sub
        Dim Tablas() As String = If(Trim(Tabla) = "", Split(Fics_Ram, ","), {Tabla})
        For Each T As String In Tablas
            T = UCase(Trim(T))
            If T = "" Then Continue For
            Dim Ds As DataSet = Datos.Sel("SELECT " & If(Trim(Campos) = "", "*", Campos) & " FROM " & T, "", "", False)
            If Ds.Tables.Count = 0 Then Continue For
            Dim Copia As DataTable = Ds.Tables(0).Copy()
            Copia.TableName = T
            If Ram.Tables.Contains(T) Then Ram.Tables.Remove(T)
            Ram.Tables.Add(Copia)
        Next
    End Sub

    ''' <summary>The rows of the table kept in memory that meet Condicion (a WHERE text, with its
    ''' ORDER BY), as a DataSet of one table.</summary>
    Public Function Get_Ram(ByVal Tabla As String, ByVal Condicion As String) As DataSet
        Dim Res As New DataSet
        Tabla = UCase(Trim(Tabla))
        If Not Ram.Tables.Contains(Tabla) Then
            Res.Tables.Add(New DataTable(Tabla))
            Return Res
        End If
        Dim Orden As String = ""
        Dim P As Integer = InStr(UCase(Condicion), "ORDER BY")
        If P > 0 Then
            Orden = Trim(Mid(Condicion, P + 8))
            Condicion = Left(Condicion, P - 1)
        End If
        Dim Copia As DataTable = Ram.Tables(Tabla).Clone()
        Try
            For Each Fila As DataRow In Ram.Tables(Tabla).Select(Replace(Trim(Condicion), """", "'"), Orden)
                Copia.ImportRow(Fila)
            Next
        Catch ex As Exception
            Depura("Get_Ram " & Tabla & ": " & ex.Message & " en " & Condicion, False)
        End Try
        Res.Tables.Add(Copia)
        Return Res
    End Function

    '--- Sessions
    ''' <summary>With the last-login stamp kept (Par BRALETRO-USU), checks that the user's row still
    ''' holds this session's stamp; when another workstation has logged in with the same user since,
    ''' this session is told and ends.</summary>
    Public Sub Check_UltUsu()
        If Glo_UltUsu = "" Or Glo_Usu = "" Or Not SqlServer Then Exit Sub
        Dim Actual As String
        Try
            Dim T As DataTable = Consulta("SELECT ULTUSU FROM USU WHERE CODUSU = @P0", Glo_Usu)
            If T.Rows.Count = 0 Then Exit Sub
            Actual = Cadena(T.Rows(0)(0))
        Catch ex As Exception
            Depura("Check_UltUsu: " & ex.Message, False)
            Exit Sub
        End Try
        If Actual <> "" And Actual <> Glo_UltUsu Then
            Glo_UltUsu = ""
            MsgBox("El usuario " & Glo_Usu & " ha entrado en otro puesto. Se cierra Jalmera.", MsgBoxStyle.Exclamation)
            End
        End If
    End Sub

    ''' <summary>Sets Par ULTAPE, the last accounting year opened and not closed: the year of the
    ''' latest opening entry (DAS lines with CONDAS 98), 2050 when there is none.</summary>
    Public Sub Check_UltApe()
        Dim Ds As DataSet = Datos.Sel("SELECT MAX(FECDAS) FROM DAS WHERE CONDAS = 98", "", "", False)
        Dim Ano As Integer = 2050
        If Ds.Tables.Count > 0 AndAlso Ds.Tables(0).Rows.Count > 0 AndAlso IsDate(Ds.Tables(0).Rows(0)(0)) Then Ano = Year(CDate(Ds.Tables(0).Rows(0)(0)))
        If SqlServer Then
            Ejecuta("UPDATE PAR SET VALPAR = @P0 WHERE CODPAR = 'ULTAPE'", CStr(Ano))
        Else
            Datos.Sql("UPDATE PAR SET VALPAR = '" & Ano & "' WHERE CODPAR = 'ULTAPE'", "", False, True)
        End If
        Get_Par(False)
    End Sub

    ''' <summary>Adds a column to a list of the configuration: Lista is "LIS.screen.list" (the LIS
    ''' row of FRMLIS screen and NOMLIS list); Campo goes to its fields (SELLIS), Titulo to its
    ''' titles (NSELIS) and Ancho to its widths (TSELIS), unless the list has the field already.</summary>
    Public Sub Añade_Lista(ByVal Lista As String, ByVal Campo As String, ByVal Titulo As String, ByVal Ancho As String)
        Dim Partes() As String = Split(Lista, ".")
        If Partes.Length < 3 Then Exit Sub
        Dim Pantalla As String = Partes(1)
        Dim Nombre As String = Partes(2)
        Try
            Using Cn As New SqlConnection(Conexion_Config_Sql())
                Dim T As DataTable = Lee_Sql("SELECT SELLIS, NSELIS, TSELIS FROM LIS WHERE FRMLIS = @P0 AND NOMLIS = @P1", Conexion_Config_Sql(), Pantalla, Nombre).Tables(0)
                If T.Rows.Count = 0 Then Exit Sub
                Dim Campos As String = Cadena(T.Rows(0)("SELLIS"))
                If InStr("|" & UCase(Quita_Parentesis(Campos)) & "|", "|" & UCase(Campo) & "|") > 0 Then Exit Sub
                Dim Graba As New SqlCommand("UPDATE LIS SET SELLIS = @P2, NSELIS = @P3, TSELIS = @P4 WHERE FRMLIS = @P0 AND NOMLIS = @P1", Cn)
                Graba.Parameters.AddWithValue("@P0", Pantalla)
                Graba.Parameters.AddWithValue("@P1", Nombre)
                Graba.Parameters.AddWithValue("@P2", Anade_Parte(Campos, Campo))
                Graba.Parameters.AddWithValue("@P3", Anade_Parte(Cadena(T.Rows(0)("NSELIS")), Titulo))
                Graba.Parameters.AddWithValue("@P4", Anade_Parte(Cadena(T.Rows(0)("TSELIS")), Ancho))
                Cn.Open()
                Graba.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Depura("Añade_Lista " & Lista & ": " & ex.Message, False)
        End Try
    End Sub

    ' A "|" list with one more part, inside its parentheses when it has them.
    Private Function Anade_Parte(ByVal Lista As String, ByVal Parte As String) As String
        Dim S As String = Trim(Lista)
        If S.StartsWith("(") And S.EndsWith(")") Then Return "(" & Anade_Parte(S.Substring(1, S.Length - 2), Parte) & ")"
        If S = "" Then Return Parte
        Return S & "|" & Parte
    End Function

    ''' <summary>The name of a table: the title of the screen that keeps it (FRM.TITFRM of its
    ''' FICFRM), or "" when no screen does.</summary>
    Public Function Nombre_Tabla(ByVal Tabla As String) As String
        If DsFrm Is Nothing OrElse DsFrm.Tables.Count = 0 Then Return ""
        Dim T As DataTable = DsFrm.Tables(0)
        If Not T.Columns.Contains("FICFRM") Or Not T.Columns.Contains("TITFRM") Then Return ""
        For Each Fila As DataRow In T.Rows
            If UCase(Cadena(Fila("FICFRM"))) = UCase(Trim(Tabla)) Then Return Cadena(Fila("TITFRM"))
        Next
        Return ""
    End Function

    ''' <summary>Writes the file data source (ODBC) of the open SQL Server company, Nombre.DSN in
    ''' its folder (Nombre: the catalog when empty), for the reports and spreadsheets that read the
    ''' company through ODBC. Servidor overrides the company's server.</summary>
    Public Sub Graba_Odbc(ByVal Nombre As String, ByVal Servidor As String)
        If Not SqlServer Or Glo_Path = "" Then Exit Sub
        If Nombre = "" Then Nombre = Glo_Catalogo
        If Servidor = "" Then Servidor = Glo_Dns
        Try
            File.WriteAllLines(Glo_Path & Nombre & ".DSN", {"[ODBC]", "DRIVER=SQL Server", "SERVER=" & Servidor, "DATABASE=" & Glo_Catalogo, "UID=" & Glo_SqlUser, "WSID=" & Glo_Usu, "APP=Jalmera"})
        Catch ex As Exception
            Depura("Graba_Odbc: " & ex.Message, False)
        End Try
    End Sub

End Module
