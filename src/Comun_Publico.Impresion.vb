' Module Comun_Publico: printing and exports of reports.
'
' STAND-IN: the program's reports are Crystal Reports (.RPT) files chosen by a name pattern and a
' selection formula; no report engine can be had here. Imprime, Imprimir, Imprime_Docs_Uno_A_Uno
' and Exportar_Listado therefore do the part that needs no engine: they work out the table and
' the rows the selection names and write those rows to a file (CSV for prints, a plain PDF page
' listing for PDF exports) in the company's LISTADOS folder, open nothing and send nothing to a
' printer. Exporta_A_Excel writes a real spreadsheet through NPOI.
Partial Module Comun_Publico

    ' --- Report selections --------------------------------------------------------------------

    ' A report selection formula as an SQL condition: {TABLE.FIELD} becomes FIELD, "text" and
    ' 'text' literals become SQL literals, Date(y,m,d) becomes 'dd/mm/yyyy', the * and ? of LIKE
    ' become % and _, and Crystal's "in [a, b]" becomes IN (a, b).
    Public Function Condicion_Crystal_Sql(ByVal Condicion As String) As String
        Dim C As String = Cadena(Condicion)
        If C = "" Then Return ""
        C = System.Text.RegularExpressions.Regex.Replace(C, "\{[A-Za-z0-9_]+\.([A-Za-z0-9_]+)\}", "$1")
        C = System.Text.RegularExpressions.Regex.Replace(C, "Date\s*\(\s*(\d{4})\s*,\s*(\d{1,2})\s*,\s*(\d{1,2})\s*\)",
                                                          Function(M) "'" & Format(New Date(CInt(M.Groups(1).Value), CInt(M.Groups(2).Value), CInt(M.Groups(3).Value)), "dd/MM/yyyy") & "'",
                                                          System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        C = System.Text.RegularExpressions.Regex.Replace(C, """([^""]*)""", Function(M) "'" & Replace(M.Groups(1).Value, "'", "''") & "'")
        C = System.Text.RegularExpressions.Regex.Replace(C, "(LIKE\s+')([^']*)(')", Function(M) M.Groups(1).Value & Replace(Replace(M.Groups(2).Value, "*", "%"), "?", "_") & M.Groups(3).Value,
                                                          System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        C = System.Text.RegularExpressions.Regex.Replace(C, "\bin\s*\[([^\]]*)\]", "IN ($1)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return C
    End Function

    ' An SQL condition as a report selection formula: each field of the company's tables (three
    ' letters and the table code) becomes {TABLE.FIELD} and the % and _ of LIKE become * and ?.
    Public Function Condicion_Sql_Crystal(ByVal Condicion As String) As String
        Dim C As String = Cadena(Condicion)
        If C = "" Then Return ""
        Dim Reservadas As String() = {"AND", "OR", "NOT", "LIKE", "IN", "IS", "NULL", "BETWEEN", "ISNULL", "SUBSTRING", "UPPER", "LOWER", "LEN", "YEAR", "MONTH", "DAY", "GETDATE", "CONVERT", "CAST", "SELECT", "FROM", "WHERE", "DBO"}
        Dim Trozos() As String = Split(C, "'")
        For I As Integer = 0 To UBound(Trozos)
            If I Mod 2 = 0 Then
                Trozos(I) = System.Text.RegularExpressions.Regex.Replace(Trozos(I), "(?<![\{\.A-Za-z0-9_@!])\b([A-Z][A-Z0-9_]{4,})\b(?!\s*\()",
                    Function(M) If(Reservadas.Contains(M.Value), M.Value, "{" & Mid(M.Value, 4) & "." & M.Value & "}"))
            ElseIf I > 0 AndAlso System.Text.RegularExpressions.Regex.IsMatch(Trozos(I - 1), "LIKE\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Trozos(I) = Replace(Replace(Trozos(I), "%", "*"), "_", "?")
            End If
        Next
        Return Join(Trozos, "'")
    End Function

    ' The report prefix of a sizes-and-colours document: CDC (sales) or CDP (purchases), the
    ' document's letter (R quote, P order, A delivery note, F invoice), "_1" for type 1 and a
    ' trailing * when Todos is "S".
    Public Function Listados_Cdctc(ByVal Doc As String, ByVal Tipo As String, ByVal Todos As String, ByVal Eor As String) As String
        Dim Letra As String
        Select Case Doc
            Case "PRE" : Letra = "R"
            Case "PED" : Letra = "P"
            Case "ALB", "TIC" : Letra = "A"
            Case "FAC" : Letra = "F"
            Case Else : Letra = Mid(Doc, 1, 1)
        End Select
        Return IIf(Eor = "R", "CDP", "CDC") & Letra & IIf(Tipo = "1", "_1", "") & IIf(Todos = "S", "*", "")
    End Function

    ' --- Printing ---------------------------------------------------------------------------

    ' The table a report prints: the first {TABLE. of its formula, else the letters its name
    ' starts with (CAC_010.RPT, CDCA*.RPT ... with the sizes-and-colours prefixes read as CDCTC
    ' and CDPTC).
    Private Function Tabla_Listado(Plantilla As String, Cond_Crystal As String) As String
        Dim M = System.Text.RegularExpressions.Regex.Match(Cadena(Cond_Crystal), "\{([A-Za-z0-9_]+)\.")
        If M.Success Then Return UCase(M.Groups(1).Value)
        Dim Nombre As String = UCase(System.IO.Path.GetFileName(Cadena(Plantilla)))
        M = System.Text.RegularExpressions.Regex.Match(Nombre, "^[A-Z]+")
        If Not M.Success Then Return ""
        Dim T As String = M.Value
        If T.StartsWith("CDC") Then Return "CDCTC"
        If T.StartsWith("CDP") Then Return "CDPTC"
        Return T
    End Function

    Private Function Carpeta_Listados() As String
        Dim Carpeta As String = If(Glo_Path <> "", Glo_Path, WsofysPath & "\") & "LISTADOS"
        If Not System.IO.Directory.Exists(Carpeta) Then System.IO.Directory.CreateDirectory(Carpeta)
        Return Carpeta
    End Function

    ' Rows of the report's table that its selection picks: the SQL condition when there is one,
    ' else the formula turned into SQL.
    Private Function Filas_Listado(Tabla As String, Cond_Crystal As String, Cond_Sql As String) As DataTable
        If Tabla = "" Then Return New DataTable
        Dim Cond As String = Quita_and(Cadena(Cond_Sql))
        If Cond = "" OrElse InStr(Cond, "{") > 0 Then Cond = Quita_and(Condicion_Crystal_Sql(Cond_Crystal))
        Return Datos.Sel_Parametros("SELECT * FROM " & Tabla & If(Trim(Cond) <> "", " WHERE " & Cond, "")).Tables(0)
    End Function

    ' Writes a table as CSV (";" separated, header line first) to Fichero.
    Friend Sub Escribe_Csv(Tabla As DataTable, Fichero As String)
        Using W As New System.IO.StreamWriter(Fichero, False, System.Text.Encoding.UTF8)
            W.WriteLine(String.Join(";", Tabla.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName)))
            For Each R As DataRow In Tabla.Rows
                W.WriteLine(String.Join(";", R.ItemArray.Select(Function(V) Campo_Csv(V))))
            Next
        End Using
    End Sub

    Private Function Campo_Csv(V As Object) As String
        Dim S As String = Cadena(V)
        If TypeOf V Is Date Then S = Format(CDate(V), "dd/MM/yyyy")
        If InStr(S, ";") > 0 Or InStr(S, """") > 0 Or InStr(S, vbLf) > 0 Then S = """" & Replace(S, """", """""") & """"
        Return S
    End Function

    ' Prints report Plantilla (a name or pattern) with selection Cond_Crystal (Cond_Sql when it is
    ' given in SQL) and the report's formulas: the selected rows go to LISTADOS\<report>_<date>.CSV.
    ' Returns the file written, "" when nothing was selected.
    Public Function Imprime(ByVal Plantilla As String, ByVal Cond_Crystal As String, ByVal Cond_Sql As String, ByVal Impresora As String,
                            ByVal Formulas As String, ByVal Exporta As String, ByVal Copias As String, ByVal Modal As Boolean,
                            Optional ByVal P9 As String = "", Optional ByVal P10 As String = "", Optional ByVal P11 As String = "",
                            Optional ByVal P12 As Boolean = False, Optional ByVal P13 As Integer = -1) As String
        Dim Tabla As String = Tabla_Listado(Plantilla, Cond_Crystal)
        Dim Filas As DataTable = Filas_Listado(Tabla, Cond_Crystal, Cond_Sql)
        Depura("Imprime " & Plantilla & " [" & Cond_Crystal & "] " & Filas.Rows.Count & " filas", False)
        If Filas.Rows.Count = 0 Then Return ""
        Dim Nombre As String = System.Text.RegularExpressions.Regex.Replace(UCase(System.IO.Path.GetFileNameWithoutExtension(Cadena(Plantilla))), "[^A-Z0-9_]", "")
        If Nombre = "" Then Nombre = Tabla
        Dim Fichero As String = System.IO.Path.Combine(Carpeta_Listados(), Nombre & "_" & Format(Now, "yyyyMMdd_HHmmss_fff") & ".CSV")
        Escribe_Csv(Filas, Fichero)
        Return Fichero
    End Function

    ' The print dialog of a screen: the same work as Imprime for the reports of prefix or
    ' pattern Plantilla.
    Public Function Imprimir(ByVal Plantilla As String, ByVal Cond_Crystal As String, ByVal Cond_Sql As String, ByVal Impresora As String,
                             ByVal Formulas As String, ByVal Copias As String, ByVal Modal As Boolean) As String
        Return Imprime(Plantilla, Cond_Crystal, Cond_Sql, Impresora, Formulas, "", Copias, Modal)
    End Function

    ' Prints each document that the SQL condition Cond picks from header table Cab on its own:
    ' one file for each, named after the report and the document.
    Public Sub Imprime_Docs_Uno_A_Uno(ByVal Plantilla As String, ByVal Copias As String, ByVal Cond As String, ByVal Cab As String,
                                      Optional ByVal Formulas As String = "", Optional ByVal Impresora As String = "")
        Dim Ds As DataSet = Datos.Sel_Parametros("SELECT * FROM " & Cab & If(Trim(Quita_and(Cond)) <> "", " WHERE " & Quita_and(Cond), "") & " ORDER BY NUM" & Cab)
        Dim Nombre As String = System.Text.RegularExpressions.Regex.Replace(UCase(System.IO.Path.GetFileNameWithoutExtension(Cadena(Plantilla))), "[^A-Z0-9_]", "")
        If Nombre = "" Then Nombre = Cab
        For Each R As DataRow In Ds.Tables(0).Rows
            Dim Una As DataTable = Ds.Tables(0).Clone
            Una.ImportRow(R)
            Escribe_Csv(Una, System.IO.Path.Combine(Carpeta_Listados(), Nombre & "_" & Cadena(R("DOC" & Cab)) & Cadena(R("TIP" & Cab)) & "-" & Cadena(R("NUM" & Cab)) & ".CSV"))
        Next
    End Sub

    ' Exports report Formato to Fichero: "PDF" writes the rows of Ds_Comun (the report's data)
    ' as a plain PDF listing; any other kind writes them as CSV. Sincronizado turns True when the
    ' file was written.
    Public Sub Exportar_Listado(ByVal Tipo As String, ByVal Formato As String, ByVal Fichero As String, ByVal Abrir As Boolean,
                                ByVal P5 As String, ByVal P6 As String, ByVal P7 As String, ByVal P8 As String, ByVal P9 As String,
                                ByRef Sincronizado As Boolean)
        Sincronizado = False
        Dim Tabla As DataTable
        If Ds_Comun IsNot Nothing AndAlso Ds_Comun.Tables.Count > 0 Then
            Tabla = Ds_Comun.Tables(0)
        Else
            Tabla = New DataTable
        End If
        Dim Carpeta As String = System.IO.Path.GetDirectoryName(Fichero)
        If Carpeta <> "" AndAlso Not System.IO.Directory.Exists(Carpeta) Then System.IO.Directory.CreateDirectory(Carpeta)
        If UCase(Tipo) = "PDF" Then
            Dim Lineas As New List(Of String) From {UCase(System.IO.Path.GetFileNameWithoutExtension(Cadena(Formato))), ""}
            Lineas.Add(String.Join(" ", Tabla.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName)))
            For Each R As DataRow In Tabla.Rows
                Lineas.Add(String.Join(" ", R.ItemArray.Select(Function(V) Campo_Csv(V))))
            Next
            Escribe_Pdf(Lineas, Fichero)
        Else
            Escribe_Csv(Tabla, Fichero)
        End If
        Sincronizado = System.IO.File.Exists(Fichero)
    End Sub

    ' A PDF of plain text lines in Courier, 60 lines a page.
    Private Sub Escribe_Pdf(Lineas As List(Of String), Fichero As String)
        Dim Paginas As New List(Of List(Of String))
        For I As Integer = 0 To Math.Max(Lineas.Count - 1, 0) Step 60
            Paginas.Add(Lineas.Skip(I).Take(60).ToList)
        Next
        Dim Objetos As New List(Of String)
        Dim Kids As New System.Text.StringBuilder
        ' 1 catalog, 2 pages, 3 font, then a page and its content for each page.
        For P As Integer = 0 To Paginas.Count - 1
            Kids.Append((4 + P * 2) & " 0 R ")
        Next
        Objetos.Add("<< /Type /Catalog /Pages 2 0 R >>")
        Objetos.Add("<< /Type /Pages /Kids [" & Kids.ToString & "] /Count " & Paginas.Count & " >>")
        Objetos.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Courier >>")
        For P As Integer = 0 To Paginas.Count - 1
            Dim Contenido As New System.Text.StringBuilder("BT /F1 8 Tf 30 810 Td 10 TL")
            For Each L As String In Paginas(P)
                Dim Texto As String = Replace(Replace(Replace(Left(L, 140), "\", "\\"), "(", "\("), ")", "\)")
                Contenido.Append(" (" & Texto & ") '")
            Next
            Contenido.Append(" ET")
            Objetos.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + P * 2) & " 0 R >>")
            Dim Bytes As Integer = System.Text.Encoding.GetEncoding(28591).GetByteCount(Contenido.ToString)
            Objetos.Add("<< /Length " & Bytes & " >>" & vbLf & "stream" & vbLf & Contenido.ToString & vbLf & "endstream")
        Next
        Dim Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Using S As New System.IO.FileStream(Fichero, System.IO.FileMode.Create)
            Dim Posiciones As New List(Of Long)
            Dim Escribe = Sub(T As String)
                              Dim B() As Byte = Enc.GetBytes(T)
                              S.Write(B, 0, B.Length)
                          End Sub
            Escribe("%PDF-1.4" & vbLf)
            For I As Integer = 0 To Objetos.Count - 1
                Posiciones.Add(S.Position)
                Escribe((I + 1) & " 0 obj" & vbLf & Objetos(I) & vbLf & "endobj" & vbLf)
            Next
            Dim Xref As Long = S.Position
            Escribe("xref" & vbLf & "0 " & (Objetos.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each Pos As Long In Posiciones
                Escribe(Format(Pos, "0000000000") & " 00000 n " & vbLf)
            Next
            Escribe("trailer" & vbLf & "<< /Size " & (Objetos.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & Xref & vbLf & "%%EOF" & vbLf)
        End Using
    End Sub

    ' --- Spreadsheets and files -------------------------------------------------------------

    ' Writes the rows of Ds (table 0), the columns listed in Columnas under the headings in
    ' Cabeceras (both comma-separated, paired by position), to the spreadsheet Fichero: .xls as
    ' an Excel 97 workbook, anything else as .xlsx. Abrir opens it afterwards. Plantilla, when
    ' given, is a workbook whose first sheet the rows are written into.
    Public Sub Exporta_A_Excel(ByVal Plantilla As String, ByVal Cabeceras As String, ByVal Fichero As String, ByVal Abrir As Boolean,
                               ByVal Ds As DataSet, ByVal Columnas As String)
        Dim Titulos() As String = Split(Cabeceras, ",")
        Dim Nombres() As String = Split(Columnas, ",")
        Dim Libro As NPOI.SS.UserModel.IWorkbook
        If Plantilla <> "" AndAlso System.IO.File.Exists(Plantilla) Then
            Using F As New System.IO.FileStream(Plantilla, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Libro = NPOI.SS.UserModel.WorkbookFactory.Create(F)
            End Using
        ElseIf UCase(System.IO.Path.GetExtension(Fichero)) = ".XLS" Then
            Libro = New NPOI.HSSF.UserModel.HSSFWorkbook()
        Else
            Libro = New NPOI.XSSF.UserModel.XSSFWorkbook()
        End If
        Dim Hoja As NPOI.SS.UserModel.ISheet = If(Libro.NumberOfSheets > 0, Libro.GetSheetAt(0), Libro.CreateSheet("Hoja1"))
        Dim Cabecera As NPOI.SS.UserModel.IRow = Hoja.CreateRow(0)
        For C As Integer = 0 To UBound(Nombres)
            Cabecera.CreateCell(C).SetCellValue(If(C <= UBound(Titulos), Trim(Titulos(C)), Trim(Nombres(C))))
        Next
        Dim Fila As Integer = 1
        If Ds IsNot Nothing AndAlso Ds.Tables.Count > 0 Then
            For Each R As DataRow In Ds.Tables(0).Rows
                Dim Linea As NPOI.SS.UserModel.IRow = Hoja.CreateRow(Fila)
                For C As Integer = 0 To UBound(Nombres)
                    Dim Nombre As String = Trim(Nombres(C))
                    If Not R.Table.Columns.Contains(Nombre) OrElse IsDBNull(R(Nombre)) Then Continue For
                    Dim V As Object = R(Nombre)
                    Dim Celda As NPOI.SS.UserModel.ICell = Linea.CreateCell(C)
                    If TypeOf V Is Date Then
                        Celda.SetCellValue(Format(CDate(V), "dd/MM/yyyy"))
                    ElseIf TypeOf V Is String OrElse TypeOf V Is Boolean Then
                        Celda.SetCellValue(Cadena(V))
                    Else
                        Celda.SetCellValue(Valor(V))
                    End If
                Next
                Fila += 1
            Next
        End If
        Using F As New System.IO.FileStream(Fichero, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Libro.Write(F)
        End Using
        If Abrir Then Abre_Fichero(Fichero, "", False, "")
    End Sub

    ' Opens Fichero with the program the system gives its kind (Programa names another one), and
    ' waits for it when Espera. Programa "ACROBAT" with no file only finds the PDF reader: its
    ' path goes to Ruta (the ACROBAT parameter, else the usual install folders).
    Public Sub Abre_Fichero(ByVal Fichero As String, ByVal Programa As String, ByVal Espera As Boolean, ByRef Ruta As String)
        If UCase(Programa) = "ACROBAT" Then
            Ruta = Par("ACROBAT")
            If Ruta = "" OrElse Not System.IO.File.Exists(Ruta) Then
                Ruta = ""
                For Each Base As String In {AppDrive & "\Program Files\Adobe", AppDrive & "\Program Files (x86)\Adobe", AppDrive & "\Archivos de programa\Adobe"}
                    If Not System.IO.Directory.Exists(Base) Then Continue For
                    For Each Exe As String In System.IO.Directory.GetFiles(Base, "*.exe", System.IO.SearchOption.AllDirectories)
                        Dim N As String = UCase(System.IO.Path.GetFileName(Exe))
                        If N = "ACRORD32.EXE" Or N = "ACROBAT.EXE" Then Ruta = Exe : Exit For
                    Next
                    If Ruta <> "" Then Exit For
                Next
            End If
            If Fichero = "" Then Exit Sub
        End If
        If Fichero = "" Then Exit Sub
        Try
            Dim Inicio As New ProcessStartInfo
            If Programa <> "" AndAlso UCase(Programa) <> "ACROBAT" Then
                Inicio.FileName = Programa
                Inicio.Arguments = """" & Fichero & """"
            ElseIf UCase(Programa) = "ACROBAT" AndAlso Ruta <> "" Then
                Inicio.FileName = Ruta
                Inicio.Arguments = """" & Fichero & """"
            Else
                Inicio.FileName = Fichero
            End If
            Inicio.UseShellExecute = True
            Dim P As Process = Process.Start(Inicio)
            If Espera AndAlso P IsNot Nothing Then P.WaitForExit()
        Catch ex As Exception
            Depura("Abre_Fichero " & Fichero & ": " & ex.Message, False)
            If Not Ejecutando_Tarea Then MsgBox("No se pudo abrir " & Fichero & vbCrLf & ex.Message)
        End Try
    End Sub

    ' Waits, up to the CAPESPERA parameter's seconds (30 by default), for the collector's file to
    ' be there and finished (its size no longer changing).
    Public Sub Espera_Archivo(ByVal Fichero As String)
        Dim Segundos As Double = Valor(Par("CAPESPERA"))
        If Segundos <= 0 Then Segundos = 30
        Dim Fin As Date = Now.AddSeconds(Segundos)
        Dim Tamaño As Long = -1
        Do While Now < Fin
            If System.IO.File.Exists(Fichero) Then
                Dim Ahora As Long = New System.IO.FileInfo(Fichero).Length
                If Ahora = Tamaño Then Exit Do
                Tamaño = Ahora
            End If
            Application.DoEvents()
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    ' Summary of the sizes-and-colours documents of kind Doc per customer: one row per customer
    ' (CLIL55) with its units (TOTL55), pending to serve (C - S) when P(24) is "S". The ranges
    ' are the callers': P(2)-P(3) series, P(4)-P(5) number, P(6)-P(7) date, P(8)-P(9) delivery
    ' date, P(10)-P(11) customer, P(12)-P(13) address, P(14)-P(15) model, P(16)-P(17) colour,
    ' P(31) series and P(32) agents (lists separated by "|" or ",").
    Public Function Resumen_Documentos_Tallas_Colores_Cli(ByVal Doc As String, ByVal ParamArray P() As Object) As DataSet
        Dim Cond As New System.Text.StringBuilder("ESTCDCTC < 'X' AND DOCCDCTC = @P0")
        Dim Valores As New List(Of Object) From {Doc}
        Dim Rango = Sub(Campo As String, Desde As Integer, Hasta As Integer, Tipo As String)
                        If Desde > UBound(P) Or Hasta > UBound(P) Then Exit Sub
                        For Each Par_ In {New KeyValuePair(Of String, Object)(">=", P(Desde)), New KeyValuePair(Of String, Object)("<=", P(Hasta))}
                            If Nada(Par_.Value, False) Then Continue For
                            Dim V As Object = Par_.Value
                            If Tipo = "N" Then V = Valor(V)
                            If Tipo = "F" Then
                                If Not IsDate(V) Then Continue For
                                V = CDate(V)
                            End If
                            If Tipo = "A" Then V = Cadena(V)
                            Cond.Append(" AND " & Campo & " " & Par_.Key & " @P" & Valores.Count)
                            Valores.Add(V)
                        Next
                    End Sub
        Rango("SERCDCTC", 2, 3, "A")
        Rango("NUMCDCTC", 4, 5, "N")
        Rango("FECCDCTC", 6, 7, "F")
        Rango("FEECDCTC", 8, 9, "F")
        Rango("CLICDCTC", 10, 11, "N")
        Rango("DIECDCTC", 12, 13, "N")
        Rango("MODDDCTC", 14, 15, "A")
        Rango("COLDDCTC", 16, 17, "A")
        Dim Lista = Sub(Campo As String, Indice As Integer, Tipo As String)
                        If Indice > UBound(P) OrElse Nada(P(Indice), False) Then Exit Sub
                        Dim Marcas As New List(Of String)
                        For Each Elemento As String In Split(Replace(Cadena(P(Indice)), ",", "|"), "|")
                            If Trim(Elemento) = "" Then Continue For
                            Marcas.Add("@P" & Valores.Count)
                            Valores.Add(If(Tipo = "N", CObj(Valor(Elemento)), CObj(Trim(Elemento))))
                        Next
                        If Marcas.Count > 0 Then Cond.Append(" AND " & Campo & " IN (" & String.Join(", ", Marcas) & ")")
                    End Sub
        Lista("SERCDCTC", 31, "A")
        Lista("AGECDCTC", 32, "N")
        Dim Pendiente As Boolean = UBound(P) >= 24 AndAlso Cadena(P(24)) = "S"
        Dim Suma As New System.Text.StringBuilder
        For I As Integer = 1 To Max_Tallas
            If I > 1 Then Suma.Append(" + ")
            If Pendiente Then
                Suma.Append("ISNULL(C" & Format(I, "00") & "DDCTC, 0) - ISNULL(S" & Format(I, "00") & "DDCTC, 0)")
            Else
                Suma.Append("ISNULL(C" & Format(I, "00") & "DDCTC, 0)")
            End If
        Next
        Return Datos.Sel_Parametros("SELECT CLICDCTC AS CLIL55, SUM(" & Suma.ToString & ") AS TOTL55 FROM CDCTC INNER JOIN DDCTC ON DOCCDCTC = DOCDDCTC AND TIPCDCTC = TIPDDCTC AND SERCDCTC = SERDDCTC AND NUMCDCTC = NUMDDCTC WHERE " &
                                    Cond.ToString & " GROUP BY CLICDCTC ORDER BY CLICDCTC", Valores.ToArray)
    End Function

End Module
