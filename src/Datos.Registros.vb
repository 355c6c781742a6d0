Partial Module Datos
    ' Record helpers the business routines call: Get_* read one record (or the lines of one
    ' document) into a DataSet and set their first argument True when nothing was found; Existe_*
    ' answer whether a record exists; Crea_* add the record through Graba. Values travel as
    ' parameters: @P0, @P1 ... on SQL Server, the same order as OLE DB "?" markers on Access.

    ' --- Reading with parameters -----------------------------------------------------------

    Friend Function Sel_Parametros(Query As String, ParamArray Valores() As Object) As DataSet
        Dim Ds As New DataSet
        If Haz_Susti_Tablas Then Query = Sustituye_Tablas(Query)
        Depura("AccesoDatos: " & Query, False)
        Try
            If SqlServer AndAlso InStr(UCase(Glo_ConnStr), ".MDB") = 0 AndAlso InStr(UCase(Glo_ConnStr), ".ACCDB") = 0 Then
                Using Cnn As New System.Data.SqlClient.SqlConnection(Glo_ConnStr)
                    Using Cmd As New System.Data.SqlClient.SqlCommand(Query, Cnn)
                        Cmd.CommandTimeout = 300
                        For I As Integer = 0 To UBound(Valores)
                            Cmd.Parameters.AddWithValue("@P" & I, Valor_Parametro(Valores(I)))
                        Next
                        Using Ad As New System.Data.SqlClient.SqlDataAdapter(Cmd)
                            Ad.Fill(Ds)
                        End Using
                    End Using
                End Using
            Else
                Using Cnn As New System.Data.OleDb.OleDbConnection(Genera_Cnn("", ""))
                    Using Cmd As New System.Data.OleDb.OleDbCommand(Marcas_OleDb(Query), Cnn)
                        For I As Integer = 0 To UBound(Valores)
                            Cmd.Parameters.AddWithValue("?", Valor_Parametro(Valores(I)))
                        Next
                        Using Ad As New System.Data.OleDb.OleDbDataAdapter(Cmd)
                            Ad.Fill(Ds)
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            Depura("### Error Sel_Parametros ### " & ex.Message & " en " & Query, False)
            If Avisa_Error And Not Ejecutando_Tarea Then MsgBox(ex.Message & " en " & vbCr & Query, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
        End Try
        If Ds.Tables.Count = 0 Then Ds.Tables.Add(New DataTable)
        Return Ds
    End Function

    ' Runs a statement with parameters; returns the rows it touched, or -1 when it failed.
    Friend Function Sql_Parametros(Sentencia As String, ParamArray Valores() As Object) As Integer
        If Permiso_Solo_Consultas Then Return 0
        If Haz_Susti_Tablas Then Sentencia = Sustituye_Tablas(Sentencia)
        Depura("AccesoDatos: " & Sentencia, False)
        Try
            If SqlServer AndAlso InStr(UCase(Glo_ConnStr), ".MDB") = 0 AndAlso InStr(UCase(Glo_ConnStr), ".ACCDB") = 0 Then
                Using Cnn As New System.Data.SqlClient.SqlConnection(Glo_ConnStr)
                    Using Cmd As New System.Data.SqlClient.SqlCommand(Sentencia, Cnn)
                        Cmd.CommandTimeout = 0
                        For I As Integer = 0 To UBound(Valores)
                            Cmd.Parameters.AddWithValue("@P" & I, Valor_Parametro(Valores(I)))
                        Next
                        Cnn.Open()
                        Return Cmd.ExecuteNonQuery()
                    End Using
                End Using
            Else
                Using Cnn As New System.Data.OleDb.OleDbConnection(Genera_Cnn("", ""))
                    Using Cmd As New System.Data.OleDb.OleDbCommand(Marcas_OleDb(Sentencia), Cnn)
                        For I As Integer = 0 To UBound(Valores)
                            Cmd.Parameters.AddWithValue("?", Valor_Parametro(Valores(I)))
                        Next
                        Cnn.Open()
                        Return Cmd.ExecuteNonQuery()
                    End Using
                End Using
            End If
        Catch ex As Exception
            Depura("### Error Sql_Parametros ### " & ex.Message & " en " & Sentencia, False)
            If Avisa_Error And Not Ejecutando_Tarea Then MsgBox(ex.Message & " en " & vbCr & Sentencia, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
            Return -1
        End Try
    End Function

    Private Function Valor_Parametro(V As Object) As Object
        If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
        Return V
    End Function

    ' OLE DB takes positional "?" markers; the queries here use each @Pn once and in order.
    Private Function Marcas_OleDb(Query As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(Query, "@P\d+", "?")
    End Function

    ' Reads the rows of Tabla whose key columns equal the values, in Campos (default "*").
    Private Function Get_Registros(ByRef No_Hay As Boolean, Tabla As String, Campos As String, Coge_Ram As Boolean,
                                   Claves() As String, Valores() As Object, Optional Orden As String = "",
                                   Optional Desde As String = "") As DataSet
        Dim Ds As DataSet = Nothing
        Dim Condicion As New System.Text.StringBuilder
        Dim Cond_Ram As New System.Text.StringBuilder
        For I As Integer = 0 To UBound(Claves)
            If I > 0 Then Condicion.Append(" AND ") : Cond_Ram.Append(" AND ")
            Condicion.Append(Claves(I) & " = @P" & I)
            If TypeOf Valores(I) Is String Then
                Cond_Ram.Append(Claves(I) & " = '" & Replace(CStr(Valores(I)), "'", "''") & "'")
            Else
                Cond_Ram.Append(Claves(I) & " = " & Replace(CStr(Valor(Valores(I))), ",", "."))
            End If
        Next
        If Nada(Campos, False) Then Campos = "*"
        If Desde = "" Then Desde = Tabla
        If Coge_Ram AndAlso Desde = Tabla AndAlso InStr(Fics_Ram, Tabla) > 0 Then
            Ds = Get_Ram(Tabla, Cond_Ram.ToString)
        End If
        If Ds Is Nothing OrElse Ds.Tables.Count = 0 OrElse Ds.Tables(0).Rows.Count = 0 Then
            Ds = Sel_Parametros("SELECT " & Campos & " FROM " & Desde & " WHERE " & Condicion.ToString & Orden, Valores)
        End If
        No_Hay = Ds.Tables(0).Rows.Count = 0
        Return Ds
    End Function

    Private Function Hay_Registro(Tabla As String, Claves() As String, Valores() As Object) As Boolean
        Dim No_Hay As Boolean
        Get_Registros(No_Hay, Tabla, Claves(0), False, Claves, Valores)
        Return Not No_Hay
    End Function

    ' Numeric keys go as numbers, so that text such as "12" or "" compares with an INT column.
    Private Function N(V As Object) As Double
        Return Valor(V)
    End Function

    ' Key text of a CHAR column, DBNull read as "".
    Private Function T(V As Object) As String
        Return Cadena(V)
    End Function

    ' --- Masters ---------------------------------------------------------------------------

    Public Function Get_Art(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "ART", Campos, Coge_Ram, {"CODART"}, {T(Codigo)})
    End Function

    Public Function Get_Cli(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CLI", Campos, Coge_Ram, {"CODCLI"}, {N(Codigo)})
    End Function

    Public Function Get_Pro(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "PRO", Campos, Coge_Ram, {"CODPRO"}, {N(Codigo)})
    End Function

    Public Function Get_Fpa(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "FPA", Campos, Coge_Ram, {"CODFPA"}, {N(Codigo)})
    End Function

    ' The concept of an accounting line (CONDAS) and its name NOMCPT.
    Public Function Get_Cpt(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CPT", Campos, Coge_Ram, {"CODCPT"}, {N(Codigo)})
    End Function

    Public Function Get_CfgSem(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CFGSEM", Campos, Coge_Ram, {"CODCFGSEM"}, {T(Codigo)})
    End Function

    ' Cost centre.
    Public Function Get_Cco(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CCO", Campos, Coge_Ram, {"CODCCO"}, {T(Codigo)})
    End Function

    ' Colour, size table and model of the sizes-and-colours articles.
    Public Function Get_Clr(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CLR", Campos, Coge_Ram, {"CODCLR"}, {T(Codigo)})
    End Function

    Public Function Get_Tal(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "TAL", Campos, Coge_Ram, {"CODTAL"}, {T(Codigo)})
    End Function

    Public Function Get_Mode(ByRef No_Hay As Boolean, ByVal Codigo As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "MODE", Campos, Coge_Ram, {"CODMODE"}, {T(Codigo)})
    End Function

    ' Stock of an article in a warehouse and lot.
    Public Function Get_Ara(ByRef No_Hay As Boolean, ByVal Articulo As Object, ByVal Almacen As Object, ByVal Lote As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "ARA", Campos, Coge_Ram, {"ARTARA", "ALMARA", "LOTARA"}, {T(Articulo), Almacen_Clave(Almacen), T(Lote)})
    End Function

    ' Warehouse codes are numbers unless the company keeps them as text (ALMACENALFA=1).
    Friend Function Almacen_Clave(Almacen As Object) As Object
        If InStr(Accesos_Varios, "ALMACENALFA=1") > 0 Then Return T(Almacen)
        Return N(Almacen)
    End Function

    ' Finds an article by any of its codes. Tipo 1 looks at the EAN only; any other value tries
    ' the article code, then the EAN, then the alternative code CO1ART. Opciones: 0 is the only
    ' value the callers pass.
    Public Function Get_Art_Codigos(ByRef No_Hay As Boolean, ByVal Codigo As Object, ByVal Tipo As Integer, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False, Optional ByVal Opciones As Integer = 0) As DataSet
        Dim Ds As DataSet = Nothing
        Dim Columnas() As String
        If Tipo = 1 Then Columnas = {"EANART"} Else Columnas = {"CODART", "EANART", "CO1ART"}
        For Each Col As String In Columnas
            Ds = Get_Registros(No_Hay, "ART", Campos, Coge_Ram, {Col}, {T(Codigo)})
            If Not No_Hay Then Exit For
        Next
        Return Ds
    End Function

    ' Ledger account.
    Public Function Existe_Mae(ByVal Cuenta As Object) As Boolean
        Return Hay_Registro("MAE", {"CLVMAE"}, {T(Cuenta)})
    End Function

    Public Function Existe_Alm(ByVal Codigo As Object) As Boolean
        Return Hay_Registro("ALM", {"CODALM"}, {Almacen_Clave(Codigo)})
    End Function

    Public Function Existe_Ara(ByVal Articulo As Object, ByVal Almacen As Object, ByVal Lote As Object) As Boolean
        Return Hay_Registro("ARA", {"ARTARA", "ALMARA", "LOTARA"}, {T(Articulo), Almacen_Clave(Almacen), T(Lote)})
    End Function

    Public Function Existe_Art(ByVal Codigo As Object) As Boolean
        Return Hay_Registro("ART", {"CODART"}, {T(Codigo)})
    End Function

    Public Function Existe_Cli(ByVal Codigo As Object) As Boolean
        Return Hay_Registro("CLI", {"CODCLI"}, {N(Codigo)})
    End Function

    Public Function Existe_Fam(ByVal Codigo As Object) As Boolean
        Return Hay_Registro("FAM", {"CODFAM"}, {N(Codigo)})
    End Function

    Public Function Existe_Age(ByVal Codigo As Object) As Boolean
        Return Hay_Registro("AGE", {"CODAGE"}, {N(Codigo)})
    End Function

    Public Function Existe_Fpa(ByVal Codigo As Object) As Boolean
        Return Hay_Registro("FPA", {"CODFPA"}, {N(Codigo)})
    End Function

    ' Delivery address Die of customer Cli.
    Public Function Existe_Die(ByVal Cliente As Object, ByVal Direccion As Object) As Boolean
        Return Hay_Registro("DIE", {"CLIDIE", "CODDIE"}, {N(Cliente), N(Direccion)})
    End Function

    ' Bill of materials: the article has component lines in DES.
    Public Function Tiene_Escandallo(ByVal Articulo As Object) As Boolean
        Return Hay_Registro("DES", {"ARTDES"}, {T(Articulo)})
    End Function

    ' Lines of the bill of materials of an article for a customer (0: the general one) and type.
    ' Orden, when given, replaces the line order LINDES.
    Public Function Get_Des_All(ByRef No_Hay As Boolean, ByVal Articulo As Object, ByVal Cliente As Object, ByVal Tipo As Object, Optional ByVal Orden As String = "", Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        If Orden = "" Then Orden = "LINDES"
        Return Get_Registros(No_Hay, "DES", Campos, Coge_Ram, {"ARTDES", "CLIDES", "TIPDES"}, {T(Articulo), N(Cliente), T(Tipo)}, " ORDER BY " & Orden)
    End Function

    ' --- Documents ---------------------------------------------------------------------------

    ' Header of document Doc-Tip-Num, sales (E) or purchases (R).
    Public Function Get_Cab(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Eor As String, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Dim Fic As String = Comun_Publico.Set_Fic_Cab(T(Doc), Eor)
        Return Get_Registros(No_Hay, Fic, Campos, Coge_Ram, {"DOC" & Fic, "TIP" & Fic, "NUM" & Fic}, {T(Doc), T(Tip), N(Num)})
    End Function

    Public Function Existe_Cab(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Eor As String) As Boolean
        Dim No_Hay As Boolean
        Dim Fic As String = Comun_Publico.Set_Fic_Cab(T(Doc), Eor)
        Get_Cab(No_Hay, Doc, Tip, Num, Eor, "DOC" & Fic, False)
        Return Not No_Hay
    End Function

    ' Every line of document Doc-Tip-Num in line order.
    Public Function Get_Det_All(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Eor As String, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Dim Fic As String = Comun_Publico.Set_Fic_Det(T(Doc), Eor)
        Dim Cdc As String = Set_Cdc_Cdp(Eor)
        Return Get_Registros(No_Hay, Fic, Campos, Coge_Ram, {"DOC" & Fic, "TIP" & Fic, Cdc & Fic}, {T(Doc), T(Tip), N(Num)}, " ORDER BY LIN" & Fic)
    End Function

    ' One line of a document.
    Public Function Get_Det(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Lin As Object, ByVal Eor As String, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Dim Fic As String = Comun_Publico.Set_Fic_Det(T(Doc), Eor)
        Dim Cdc As String = Set_Cdc_Cdp(Eor)
        Return Get_Registros(No_Hay, Fic, Campos, Coge_Ram, {"DOC" & Fic, "TIP" & Fic, Cdc & Fic, "LIN" & Fic}, {T(Doc), T(Tip), N(Num), N(Lin)})
    End Function

    Public Function Existe_Det(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Lin As Object, ByVal Eor As String) As Boolean
        Dim No_Hay As Boolean
        Dim Fic As String = Comun_Publico.Set_Fic_Det(T(Doc), Eor)
        Get_Det(No_Hay, Doc, Tip, Num, Lin, Eor, "LIN" & Fic, False)
        Return Not No_Hay
    End Function

    ' Sizes-and-colours documents: header CDCTC (sales) or CDPTC (purchases), keyed by series
    ' too. An empty series means any series.
    Private Function Fic_Cab_Tyc(Eor As String) As String
        If Eor = "R" Then Return "CDPTC" Else Return "CDCTC"
    End Function

    Private Function Fic_Det_Tyc(Eor As String) As String
        If Eor = "R" Then Return "DDPTC" Else Return "DDCTC"
    End Function

    Private Function Claves_Tyc(Fic As String, Ser As Object, Extra() As String) As String()
        Dim L As New List(Of String) From {"DOC" & Fic, "TIP" & Fic}
        If Cadena(Ser) <> "" Then L.Add("SER" & Fic)
        L.Add("NUM" & Fic)
        L.AddRange(Extra)
        Return L.ToArray
    End Function

    Private Function Valores_Tyc(Doc As Object, Tip As Object, Ser As Object, Num As Object, Extra() As Object) As Object()
        Dim L As New List(Of Object) From {T(Doc), T(Tip)}
        If Cadena(Ser) <> "" Then L.Add(T(Ser))
        L.Add(N(Num))
        L.AddRange(Extra)
        Return L.ToArray
    End Function

    Public Function Get_Cab_Tyc(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object, ByVal Eor As String, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Dim Fic As String = Fic_Cab_Tyc(Eor)
        Return Get_Registros(No_Hay, Fic, Campos, Coge_Ram, Claves_Tyc(Fic, Ser, {}), Valores_Tyc(Doc, Tip, Ser, Num, {}))
    End Function

    Public Function Existe_Cab_Tyc(ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object, ByVal Eor As String) As Boolean
        Dim No_Hay As Boolean
        Get_Cab_Tyc(No_Hay, Doc, Tip, Ser, Num, Eor, "NUM" & Fic_Cab_Tyc(Eor), False)
        Return Not No_Hay
    End Function

    ' One line of a sales (DDCTC) or purchase (DDPTC) sizes-and-colours document.
    Public Function Get_Ddctc(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object, ByVal Lin As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "DDCTC", Campos, Coge_Ram, Claves_Tyc("DDCTC", Ser, {"LINDDCTC"}), Valores_Tyc(Doc, Tip, Ser, Num, {N(Lin)}))
    End Function

    Public Function Get_Ddptc(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object, ByVal Lin As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "DDPTC", Campos, Coge_Ram, Claves_Tyc("DDPTC", Ser, {"LINDDPTC"}), Valores_Tyc(Doc, Tip, Ser, Num, {N(Lin)}))
    End Function

    ' Every line of a sizes-and-colours document with its model (MODE) joined, in line order.
    ' Campos names the line table as DDCTC; purchases read DDPTC.
    Public Function Get_Det_Mod_All_Tyc(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Ser As Object, ByVal Num As Object, ByVal Eor As String, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Dim Fic As String = Fic_Det_Tyc(Eor)
        Campos = Replace(Campos, "DDCTC", Fic)
        Return Get_Registros(No_Hay, Fic, Campos, False, Claves_Tyc(Fic, Ser, {}), Valores_Tyc(Doc, Tip, Ser, Num, {}),
                             " ORDER BY LIN" & Fic, Fic & " LEFT OUTER JOIN MODE ON MOD" & Fic & " = CODMODE")
    End Function

    ' Production order header.
    Public Function Existe_Cfa(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object) As Boolean
        Return Hay_Registro("CFA", {"DOCCFA", "TIPCFA", "NUMCFA"}, {T(Doc), T(Tip), N(Num)})
    End Function

    ' --- Receivables, payments and accounting -------------------------------------------------

    ' Receivable (CAR) or payable (CPR) instalment Nrc of document Doc-Tip-Num.
    Public Function Get_Car(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Nrc As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CAR", Campos, Coge_Ram, {"DOCCAR", "TIPCAR", "CDCCAR", "NRCCAR"}, {T(Doc), T(Tip), N(Num), N(Nrc)})
    End Function

    Public Function Get_Cpr(ByRef No_Hay As Boolean, ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Nrc As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CPR", Campos, Coge_Ram, {"DOCCPR", "TIPCPR", "CDPCPR", "NRCCPR"}, {T(Doc), T(Tip), N(Num), N(Nrc)})
    End Function

    ' Collection (COB) or payment (PAG) Ord of an instalment.
    Public Function Existe_Cob(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Nrc As Object, ByVal Ord As Object) As Boolean
        Return Hay_Registro("COB", {"DOCCOB", "TIPCOB", "CDCCOB", "NRCCOB", "ORDCOB"}, {T(Doc), T(Tip), N(Num), N(Nrc), N(Ord)})
    End Function

    Public Function Existe_Pag(ByVal Doc As Object, ByVal Tip As Object, ByVal Num As Object, ByVal Nrc As Object, ByVal Ord As Object) As Boolean
        Return Hay_Registro("PAG", {"DOCPAG", "TIPPAG", "CDPPAG", "NRCPAG", "ORDPAG"}, {T(Doc), T(Tip), N(Num), N(Nrc), N(Ord)})
    End Function

    ' Journal entry header (CAS) and its lines (DAS).
    Public Function Get_Cas(ByRef No_Hay As Boolean, ByVal Tip As Object, ByVal Asi As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "CAS", Campos, Coge_Ram, {"TIPCAS", "ASICAS"}, {T(Tip), N(Asi)})
    End Function

    Public Function Get_Das_All(ByRef No_Hay As Boolean, ByVal Tip As Object, ByVal Asi As Object, Optional ByVal Campos As String = "*", Optional ByVal Coge_Ram As Boolean = False) As DataSet
        Return Get_Registros(No_Hay, "DAS", Campos, Coge_Ram, {"TIPDAS", "ASIDAS"}, {T(Tip), N(Asi)}, " ORDER BY LINDAS")
    End Function

    ' --- Creating records ----------------------------------------------------------------------

    ' Ledger account with its name and tax id; Nif_Alt, when given, replaces an empty tax id.
    Public Sub Crea_Mae(ByVal Cuenta As Object, ByVal Nombre As Object, ByVal Cif As Object, Optional ByVal Nif_Alt As String = "")
        If Nada(Cuenta, False) OrElse Existe_Mae(Cuenta) Then Exit Sub
        Dim Rw As DataRow = New_row("MAE")
        If Rw Is Nothing Then Exit Sub
        Rw("CLVMAE") = Cadena(Cuenta)
        If Rw.Table.Columns.Contains("NOMMAE") Then Rw("NOMMAE") = Mid(Cadena(Nombre), 1, Lon_Maxima(Rw, "NOMMAE"))
        If Rw.Table.Columns.Contains("CIFMAE") Then Rw("CIFMAE") = If(Nada(Cif, False), Nif_Alt, Cadena(Cif))
        QuitarNulos(Rw, True, False, "")
        Graba("MAE", Rw, "A", "")
    End Sub

    Private Function Lon_Maxima(Rw As DataRow, Columna As String) As Integer
        Dim L As Integer = Rw.Table.Columns(Columna).MaxLength
        If L <= 0 Then L = 255
        Return L
    End Function

    ' Stock record of an article in a warehouse and lot, with no stock.
    Public Sub Crea_Ara(ByVal Articulo As Object, ByVal Almacen As Object, ByVal Lote As Object)
        Dim Rw As DataRow = New_row("ARA")
        If Rw Is Nothing Then Exit Sub
        Rw("ARTARA") = Cadena(Articulo)
        Rw("ALMARA") = Almacen_Clave(Almacen)
        Rw("LOTARA") = Cadena(Lote)
        QuitarNulos(Rw, True, False, "")
        Graba("ARA", Rw, "A", "")
    End Sub

    ' Warehouse Codigo. Avisa asks before creating it; Automatico "S" names it as created
    ' automatically, otherwise it is named after its code.
    Public Sub Crea_Alm(ByVal Codigo As Object, Optional ByVal Avisa As Boolean = False, Optional ByVal Automatico As String = "S")
        If Nada(Codigo, True) OrElse Existe_Alm(Codigo) Then Exit Sub
        If Avisa AndAlso MsgBoxResult.Yes <> MsgBox("El almacén " & Cadena(Codigo) & " no existe. ¿Desea crearlo?", MsgBoxStyle.YesNo) Then Exit Sub
        Dim Rw As DataRow = New_row("ALM")
        If Rw Is Nothing Then Exit Sub
        Rw("CODALM") = Almacen_Clave(Codigo)
        If Rw.Table.Columns.Contains("NOMALM") Then Rw("NOMALM") = If(Automatico = "S", "CREADO AUTOMATICAMENTE", "ALMACEN " & Cadena(Codigo))
        QuitarNulos(Rw, True, False, "")
        Graba("ALM", Rw, "A", "")
    End Sub

    ' Adds a customer row built by the caller and, when it names a ledger account, that account.
    Public Sub Crea_Cli(ByVal Rw As DataRow)
        QuitarNulos(Rw, True, False, "")
        Graba("CLI", Rw, "A", "")
        If Rw.Table.Columns.Contains("CUECLI") AndAlso Not Nada(Rw("CUECLI"), False) Then
            Dim Nombre As Object = Rw("NOMCLI")
            If Rw.Table.Columns.Contains("RZSCLI") AndAlso Not Nada(Rw("RZSCLI"), False) Then Nombre = Rw("RZSCLI")
            Crea_Mae(Rw("CUECLI"), Nombre, If(Rw.Table.Columns.Contains("CIFCLI"), Rw("CIFCLI"), ""))
        End If
    End Sub

    ' Search words of an article (PAL: ARTPAL, PALPAL): one row per word of the description and
    ' of the other texts given, words of fewer than three letters left out. On SQL Server the
    ' article table's triggers keep them, as they keep the customers' and suppliers' words.
    Public Sub Crea_Pal(ByVal Articulo As Object, ByVal Descripcion As Object, Optional ByVal Texto1 As String = "", Optional ByVal Texto2 As String = "", Optional ByVal Texto3 As String = "", Optional ByVal Texto4 As String = "")
        Dim Art As String = Cadena(Articulo)
        If Art = "" Or SqlServer Then Exit Sub
        Sql_Parametros("DELETE FROM PAL WHERE ARTPAL = @P0", Art)
        Dim Hechas As New List(Of String)
        Dim Todo As String = UCase(Cadena(Descripcion) & " " & Texto1 & " " & Texto2 & " " & Texto3 & " " & Texto4)
        For Each Palabra As String In System.Text.RegularExpressions.Regex.Split(Todo, "[^\p{L}\p{N}]+")
            If Len(Palabra) < 3 OrElse Hechas.Contains(Palabra) Then Continue For
            Hechas.Add(Palabra)
            Sql_Parametros("INSERT INTO PAL (ARTPAL, PALPAL) VALUES (@P0, @P1)", Art, Palabra)
        Next
    End Sub

    ' Every series of the eight document series tables gets its ACU counter, named SERIE-<table>-
    ' <third character of the series>, in the first free counter number from 900, starting at 0.
    Public Sub Crea_Series()
        For Each Tabla As String In {"CRC", "CPC", "CAC", "CFC", "CRP", "CPP", "CAP", "CFP"}
            Dim Series As DataSet = Sel_Parametros("SELECT CODSER" & Tabla & " FROM SER" & Tabla)
            For Each Fila As DataRow In Series.Tables(0).Rows
                Dim Nombre As String = "SERIE-" & Tabla & "-" & Mid(Cadena(Fila(0)), 3, 1)
                If Hay_Registro("ACU", {"DESACU"}, {Nombre}) Then Continue For
                Dim Libre As Integer = 900
                Do While Hay_Registro("ACU", {"DRNACU"}, {CDbl(Libre)})
                    Libre += 1
                Loop
                Sql_Parametros("INSERT INTO ACU (NUMACU, DESACU, DRNACU) VALUES (0, @P0, @P1)", Nombre, Libre)
            Next
        Next
    End Sub

    ' After a scale ticket load: every employee (EMPCAC, a user code) and till (CAJCAC) named on
    ' a delivery-note header that has no record yet gets one, so the till screens list them. The
    ' new user's password is a random text nobody knows, so the row opens no login.
    Public Sub Crea_Empleados_Cajas()
        Dim Ds As DataSet = Sel_Parametros("SELECT EMPCAC, MAX(CAJCAC) AS CAJCAC FROM CAC WHERE EMPCAC IS NOT NULL AND EMPCAC <> '' AND NOT EXISTS (SELECT CODUSU FROM USU WHERE CODUSU = EMPCAC) GROUP BY EMPCAC")
        For Each Fila As DataRow In Ds.Tables(0).Rows
            Dim Rw As DataRow = New_row("USU")
            If Rw Is Nothing Then Exit For
            Rw("CODUSU") = Cadena(Fila("EMPCAC"))
            If Rw.Table.Columns.Contains("NOMUSU") Then Rw("NOMUSU") = "EMPLEADO " & Cadena(Fila("EMPCAC"))
            If Rw.Table.Columns.Contains("CAJUSU") Then Rw("CAJUSU") = Valor(Fila("CAJCAC"))
            If Rw.Table.Columns.Contains("PASUSU") Then Rw("PASUSU") = Mid(Guid.NewGuid.ToString("N"), 1, Lon_Maxima(Rw, "PASUSU"))
            QuitarNulos(Rw, True, False, "")
            Graba("USU", Rw, "A", "")
        Next
        Ds = Sel_Parametros("SELECT DISTINCT CAJCAC FROM CAC WHERE CAJCAC IS NOT NULL AND CAJCAC <> 0 AND NOT EXISTS (SELECT CODCAJM FROM CAJM WHERE CODCAJM = CAJCAC)")
        For Each Fila As DataRow In Ds.Tables(0).Rows
            Dim Rw As DataRow = New_row("CAJM")
            If Rw Is Nothing Then Exit For
            Rw("CODCAJM") = Valor(Fila("CAJCAC"))
            Rw("NOMCAJM") = "CAJA " & Cadena(Fila("CAJCAC"))
            QuitarNulos(Rw, True, False, "")
            Graba("CAJM", Rw, "A", "")
        Next
    End Sub

End Module
