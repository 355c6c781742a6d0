' Rebuilds consolidated objects in the current SQL Server database so that each one reads the
' same-named table from every database listed in the RESEMP column of EMP row 1. For each object
' it drops any table or view already holding the name. It then reads the column list from the
' first listed database and creates a view over a UNION ALL of all listed databases, grouping by
' key columns and summing period figures. The locals W_ExcepTodo, Campos2 and Campos3 carry the
' union template and column lists between steps and are reset for each object. The work sits
' between two Version7.Restricciones calls and ends with a year-on-year view built on the new M01
' view.
Partial Module Version8
    ''' <summary>
    ''' Every listed database must hold each object below with the same column count and order,
    ''' because the column list is taken from the first database only and every UNION ALL branch
    ''' must return the same number of columns.
    ''' </summary>
    Public Sub Crea_Views_Resumen()
        Dim W_SelSql As String
        Dim ds As DataSet
        Dim W_RESEMP As String
        'Funciones para ver todas los estadisticos
        Dim a As Short
        Dim Lis_campos() As String
        Dim i As Short
        Dim W_ExcepTodo As String
        'Campos para crear los view sin encriptar
        Dim Campos2 As String
        Dim Campos3 As String

        ' Counts how many of ART, CLI and PRO already exist as views (TYPE 'V'). Views() runs only
        ' when all three are found; if any of them is still a table or is missing, it is skipped.
        W_SelSql = "SELECT NAME FROM SYSOBJECTS WHERE NAME IN ('ART','CLI','PRO') AND TYPE = 'V'"
        ds = Datos.Sel(W_SelSql, "", "", False, False, "", "", False)
        If ds.Tables(0).Rows.Count = 3 Then
            Views()
        End If
        W_SelSql = "SELECT RESEMP FROM EMP WHERE CODEMP = 1"

        ' EMP must have a row with CODEMP = 1, because Rows(0) is read without a check; the value
        ' is turned into a string before it is tested.
        W_RESEMP = Cadena(Datos.Sel(W_SelSql, "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0))
        ' When Nada returns True for the list, nothing below runs, including both Restricciones
        ' calls, so the existing objects are left as they are.
        If Nada(W_RESEMP, False) = False Then
            ' The loops below read indexes 1 to UBound, so index 0 never names a database, and
            ' Lis_campos(1) is the schema template for every view built later.
            Lis_campos = Get_Campos_Coma(W_RESEMP)
            For a = 1 To UBound(Lis_campos)
                ' Nothing in this loop changes ART, so the check gives the same answer for every
                ' database: warehouses are merged only while ART is not yet a view, which is
                ' before the first consolidation, and later runs skip ALM.
                W_SelSql = "SELECT NAME FROM SYSOBJECTS WHERE NAME = 'ART' AND TYPE = 'V'"
                If Datos.Sel(W_SelSql, "", "", False, False, "", "", False).Tables(0).Rows.Count = 0 Then
                    ' Copies warehouses whose CODALM is not yet present locally; SELECT * needs
                    ' the same column order in both tables. Each insert sees rows added by earlier
                    ' iterations, so when two databases share a code, the database listed first
                    ' wins.
                    Datos.Sql("INSERT INTO ALM SELECT * FROM " + Lis_campos(a) + "..ALM WHERE CODALM NOT IN (SELECT CODALM FROM ALM)", "", False, True)
                End If
                ' FAM is merged on every run whatever the state of ART, with the same
                ' first-listed-wins rule on CODFAM.
                Datos.Sql("INSERT INTO FAM SELECT * FROM " + Lis_campos(a) + "..FAM WHERE CODFAM NOT IN (SELECT CODFAM FROM FAM)", "", False, True)
            Next
            'Construimos la funcion para capturar la tala correcta en ellview de resumes totales            
            W_ExcepTodo = "("
            ' XXX and CAMPOS are placeholders, later replaced with the object name and its column
            ' list. For databases A and B the loop yields "((SELECT CAMPOS FROM A..XXX) UNION ALL
            ' (SELECT CAMPOS FROM B..XXX) UNION ALL ".
            For i = 1 To UBound(Lis_campos)
                W_ExcepTodo = W_ExcepTodo + "(SELECT CAMPOS FROM " + Lis_campos(i) + "..XXX) UNION ALL "
            Next
            ' Cuts 10 of the 11 characters of the final " UNION ALL ", leaving one trailing space
            ' before the closing parenthesis added next, so the result is a single derived table.
            W_ExcepTodo = Mid(W_ExcepTodo, 1, Len(W_ExcepTodo) - 10)
            W_ExcepTodo = W_ExcepTodo + ")"

            'Creacion de los view para las tablas de resumenes
            Version7.Restricciones(False, True, "")
            'Se crean la magnitudes del Resumen por Meses de Articulos Almacenes
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'M01' AND type = 'U') DROP TABLE M01", "", False, True)
            ' Both a table and a view of this name are dropped, so CREATE VIEW cannot clash
            ' whichever kind the name held before. If the schema read below returns no table, the
            ' name is left absent.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'M01' AND type = 'V') DROP VIEW M01", "", False, True)
            'Montamos la funcion para los views de resumen ya que varia la longitud de la tabla dependiendo  de la provincia

            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..M01 WHERE 1=0", "", "", False, False, "", "", False)
            ' Reset for each object, because both strings are appended to and would otherwise
            ' carry columns over from the previous object.
            Campos2 = ""
            Campos3 = ""
            ' The view is created only when the zero-row query (WHERE 1=0) returned a table; it
            ' supplies column names from the first database without reading any rows.
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    ' Every column starts out as MAX(col) AS col in the SELECT list and as a bare
                    ' name in the union list. For columns ANOM01, ARTM01 and UC01M01 this gives
                    ' "MAX(ANOM01) AS ANOM01, MAX(ARTM01) AS ARTM01, MAX(UC01M01) AS UC01M01, ".
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                ' Drops the trailing ", " (2 characters) here and the trailing "," (1 character)
                ' on the next line.
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' The grouping keys are unwrapped so they match the GROUP BY below. Replace
                ' matches only the MAX(...) part, so the AS alias stays.
                Campos2 = Replace(Campos2, "MAX(ANOM01)", "ANOM01")
                Campos2 = Replace(Campos2, "MAX(ARTM01)", "ARTM01")
                ' Format(i, "00") gives "01" to "12", so UC01M01 to IV12M01 are summed across
                ' databases; every other column keeps MAX. The example above becomes "ANOM01 AS
                ' ANOM01, ARTM01 AS ARTM01, SUM(UC01M01) AS UC01M01".
                For i = 1 To 12
                    Campos2 = Replace(Campos2, "MAX(UC" + Format(i, "00") + "M01)", "SUM(UC" + Format(i, "00") + "M01)")
                    Campos2 = Replace(Campos2, "MAX(UV" + Format(i, "00") + "M01)", "SUM(UV" + Format(i, "00") + "M01)")
                    Campos2 = Replace(Campos2, "MAX(IC" + Format(i, "00") + "M01)", "SUM(IC" + Format(i, "00") + "M01)")
                    Campos2 = Replace(Campos2, "MAX(IV" + Format(i, "00") + "M01)", "SUM(IV" + Format(i, "00") + "M01)")
                Next
                ' Substitutes the object name into XXX and the column list into CAMPOS, then
                ' groups by year and article, giving one row per year and article across all
                ' databases.
                Datos.Sql("CREATE VIEW M01 AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "M01"), "CAMPOS", Campos3) + " AS TODO GROUP BY ANOM01, ARTM01", "", False, True)
            End If

            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'M02' AND type = 'U') DROP TABLE M02", "", False, True)
            ' Same steps as M01, keyed by year and customer, with only the IV monthly columns
            ' summed.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'M02' AND type = 'V') DROP VIEW M02", "", False, True)
            'Montamos la funcion para los views de resumen ya que varia la longitud de la tabla dependiendo  de la provincia
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..M02 WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Campos2 = Replace(Campos2, "MAX(ANOM02)", "ANOM02")
                Campos2 = Replace(Campos2, "MAX(CLIM02)", "CLIM02")
                For i = 1 To 12
                    Campos2 = Replace(Campos2, "MAX(IV" + Format(i, "00") + "M02)", "SUM(IV" + Format(i, "00") + "M02)")
                Next
                ' One row per ANOM02 and CLIM02 pair over all databases.
                Datos.Sql("CREATE VIEW M02 AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "M02"), "CAMPOS", Campos3) + " AS TODO GROUP BY ANOM02, CLIM02", "", False, True)
            End If

            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'M03' AND type = 'U') DROP TABLE M03", "", False, True)
            ' Same steps as M01, keyed by year and supplier, with only the IC monthly columns
            ' summed.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'M03' AND type = 'V') DROP VIEW M03", "", False, True)
            'Montamos la funcion para los views de resumen ya que varia la longitud de la tabla dependiendo  de la provincia
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..M03 WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Campos2 = Replace(Campos2, "MAX(ANOM03)", "ANOM03")
                Campos2 = Replace(Campos2, "MAX(PROM03)", "PROM03")
                For i = 1 To 12
                    Campos2 = Replace(Campos2, "MAX(IC" + Format(i, "00") + "M03)", "SUM(IC" + Format(i, "00") + "M03)")
                Next
                ' One row per ANOM03 and PROM03 pair over all databases.
                Datos.Sql("CREATE VIEW M03 AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "M03"), "CAMPOS", Campos3) + " AS TODO GROUP BY ANOM03, PROM03", "", False, True)
            End If

            'Se crean las magnitudes del resumen de presupesto que es por Anos 
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PRE' AND type = 'U') DROP TABLE PRE", "", False, True)
            ' The budget object has 14 numbered periods, not 12, so its loop below runs to 14.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PRE' AND type = 'V') DROP VIEW PRE", "", False, True)
            'Montamos la funcion para los views de resumen ya que varia la longitud de la tabla dependiendo  de la provincia
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..PRE WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Campos2 = Replace(Campos2, "MAX(ANOPRE)", "ANOPRE")
                Campos2 = Replace(Campos2, "MAX(CUEPRE)", "CUEPRE")
                ' For each i from 01 to 14, the six column families PROPRE_, DEOPRE_, HEOPRE_,
                ' DEPPRE_, HEPPRE_ and PRPPRE_ are summed, for example SUM(PROPRE_13).
                For i = 1 To 14
                    Campos2 = Replace(Campos2, "MAX(PROPRE_" + Format(i, "00") + ")", "SUM(PROPRE_" + Format(i, "00") + ")")
                    Campos2 = Replace(Campos2, "MAX(DEOPRE_" + Format(i, "00") + ")", "SUM(DEOPRE_" + Format(i, "00") + ")")
                    Campos2 = Replace(Campos2, "MAX(HEOPRE_" + Format(i, "00") + ")", "SUM(HEOPRE_" + Format(i, "00") + ")")
                    Campos2 = Replace(Campos2, "MAX(DEPPRE_" + Format(i, "00") + ")", "SUM(DEPPRE_" + Format(i, "00") + ")")
                    Campos2 = Replace(Campos2, "MAX(HEPPRE_" + Format(i, "00") + ")", "SUM(HEPPRE_" + Format(i, "00") + ")")
                    Campos2 = Replace(Campos2, "MAX(PRPPRE_" + Format(i, "00") + ")", "SUM(PRPPRE_" + Format(i, "00") + ")")
                Next
                ' One row per year and account (ANOPRE, CUEPRE) over all databases.
                Datos.Sql("CREATE VIEW PRE AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "PRE"), "CAMPOS", Campos3) + " AS TODO GROUP BY ANOPRE, CUEPRE", "", False, True)
            End If
            'Tablas a las que hay que descargar las imgenes para grabas los field NoImages 971 Nuevas
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'ART' AND type = 'U') DROP TABLE ART", "", False, True)
            ' Articles use the same template, plus text casts and the removal of the image column.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'ART' AND type = 'V') DROP VIEW ART", "", False, True)
            'Montamos la funcion para los views de resumen ya que varia la longitud de la tabla dependiendo  de la provincia
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..ART WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' CODART is the only grouping key, so it alone is unwrapped.
                Campos2 = Replace(Campos2, "MAX(CODART)", "CODART")

                ' InStr looks for the text anywhere in the whole RESEMP list. If PROFESA or CELDA
                ' appears, ENTART and SALART keep MAX (the highest value from any database);
                ' otherwise they are added up across databases.
                If Not (InStr(W_RESEMP, "PROFESA") > 0 Or InStr(W_RESEMP, "CELDA") > 0) Then
                    Campos2 = Replace(Campos2, "MAX(ENTART)", "SUM(ENTART)")
                    Campos2 = Replace(Campos2, "MAX(SALART)", "SUM(SALART)")
                End If
                ' The pattern leaves the alias in place, giving "MAX(CAST(AVIART AS
                ' VARCHAR(8000))) AS AVIART", so MAX compares the value as varchar.
                Campos2 = Replace(Campos2, "MAX(AVIART)", "MAX(CAST(AVIART AS VARCHAR(8000)))")
                ' Removes the image column from the SELECT list. The pattern needs the trailing
                ' comma, so it matches only when IMAART is followed by another column.
                Campos2 = Replace(Campos2, "MAX(IMAART) AS IMAART,", "")
                ' Removes the image column from the union branches too, which keeps both lists
                ' consistent. The pattern needs a leading comma, so it matches only when IMAART is
                ' not the first column.
                Campos3 = Replace(Campos3, ",IMAART", "")
                ' These patterns include the alias and the trailing comma, so a listed column that
                ' happens to be last keeps its plain MAX with no cast.
                Campos2 = Replace(Campos2, "MAX(DTECART) AS DTECART,", "MAX(CAST (DTECART AS VARCHAR(1000))) AS DTECART,")
                Campos2 = Replace(Campos2, "MAX(FMUART) AS FMUART,", "MAX(CAST (FMUART AS VARCHAR(1000))) AS FMUART,")
                Campos2 = Replace(Campos2, "MAX(WEBDSSART) AS WEBDSSART,", "MAX(CAST (WEBDSSART AS VARCHAR(1000))) AS WEBDSSART,")
                Campos2 = Replace(Campos2, "MAX(WEBDELART) AS WEBDELART,", "MAX(CAST (WEBDELART AS VARCHAR(1000))) AS WEBDELART,")

                Campos2 = Replace(Campos2, "MAX(DTECIART) AS DTECIART,", "MAX(CAST (DTECIART AS VARCHAR(1000))) AS DTECIART,")
                Campos2 = Replace(Campos2, "MAX(DTECFART) AS DTECFART,", "MAX(CAST (DTECFART AS VARCHAR(1000))) AS DTECFART,")
                Campos2 = Replace(Campos2, "MAX(DTECOART) AS DTECOART,", "MAX(CAST (DTECOART AS VARCHAR(1000))) AS DTECOART,")
                Campos2 = Replace(Campos2, "MAX(DTECAART) AS DTECAART,", "MAX(CAST (DTECAART AS VARCHAR(1000))) AS DTECAART,")
                Campos2 = Replace(Campos2, "MAX(DTECTART) AS DTECTART,", "MAX(CAST (DTECTART AS VARCHAR(1000))) AS DTECTART,")


                ' One row per CODART over all databases.
                Datos.Sql("CREATE VIEW ART AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "ART"), "CAMPOS", Campos3) + " AS TODO GROUP BY CODART", "", False, True)
            End If


            ''Tablas a las que hay que descargar las imgenes para grabas los field NoImages 971 Nuevas
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CLI' AND type = 'U') DROP TABLE CLI", "", False, True)
            ' Customers: the text column is cast and the image column is removed, grouped by
            ' CODCLI.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CLI' AND type = 'V') DROP VIEW CLI", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..CLI WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Campos2 = Replace(Campos2, "MAX(AVICLI)", "MAX(CAST(AVICLI AS VARCHAR(8000)))")
                ' The pattern starts with ", ", so IMACLI is removed from the SELECT list only
                ' when it is not the first column.
                Campos2 = Replace(Campos2, ", MAX(IMACLI) AS IMACLI", "")
                Campos3 = Replace(Campos3, ",IMACLI", "")
                ' CODCLI stays wrapped in MAX, which returns the group's own code because the view
                ' groups by it.
                Datos.Sql("CREATE VIEW CLI AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "CLI"), "CAMPOS", Campos3) + " AS TODO GROUP BY CODCLI", "", False, True)
            End If

            ''Tablas a las que hay que descargar las imgenes para grabas los field NoImages 971 Nuevas
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PRO' AND type = 'U') DROP TABLE PRO", "", False, True)
            ' Suppliers follow the same steps as customers, with AVIPRO, IMAPRO and CODPRO in
            ' their place.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PRO' AND type = 'V') DROP VIEW PRO", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..PRO WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Campos2 = Replace(Campos2, "MAX(AVIPRO)", "MAX(CAST(AVIPRO AS VARCHAR(8000)))")
                Campos2 = Replace(Campos2, ", MAX(IMAPRO) AS IMAPRO", "")
                Campos3 = Replace(Campos3, ",IMAPRO", "")
                ' One row per CODPRO over all databases.
                Datos.Sql("CREATE VIEW PRO AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "PRO"), "CAMPOS", Campos3) + " AS TODO GROUP BY CODPRO", "", False, True)
            End If

            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'MAE' AND type = 'U') DROP TABLE MAE", "", False, True)
            ' Every column keeps MAX and the view groups by CLVMAE, so there is one row per CLVMAE
            ' value.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'MAE' AND type = 'V') DROP VIEW MAE", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..MAE WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Datos.Sql("CREATE VIEW MAE AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "MAE"), "CAMPOS", Campos3) + " AS TODO GROUP BY CLVMAE", "", False, True)
            End If

            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PAL' AND type = 'U') DROP TABLE PAL", "", False, True)
            ' This object and the next two expose only two columns each.
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PAL' AND type = 'V') DROP VIEW PAL", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..PAL WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' Only PALPAL and ARTPAL are returned. DISTINCT removes pairs repeated within or
                ' across databases, while CAMPOS still lists every column so the union branches
                ' match.
                Datos.Sql("CREATE VIEW PAL AS SELECT DISTINCT PALPAL, ARTPAL  FROM " + Replace(Replace(W_ExcepTodo, "XXX", "PAL"), "CAMPOS", Campos3) + " AS TODO", "", False, True)
            End If

            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PCL' AND type = 'U') DROP TABLE PCL", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PCL' AND type = 'V') DROP VIEW PCL", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..PCL WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' Distinct PCLPCL and CLIPCL pairs from all databases.
                Datos.Sql("CREATE VIEW PCL AS SELECT DISTINCT PCLPCL, CLIPCL  FROM " + Replace(Replace(W_ExcepTodo, "XXX", "PCL"), "CAMPOS", Campos3) + " AS TODO", "", False, True)
            End If


            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PPL' AND type = 'U') DROP TABLE PPL", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PPL' AND type = 'V') DROP VIEW PPL", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..PPL WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' Distinct PPLPPL and PROPPL pairs from all databases.
                Datos.Sql("CREATE VIEW PPL AS SELECT DISTINCT PPLPPL, PROPPL FROM " + Replace(Replace(W_ExcepTodo, "XXX", "PPL"), "CAMPOS", Campos3) + " AS TODO", "", False, True)
            End If

            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CCO' AND type = 'U') DROP TABLE CCO", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CCO' AND type = 'V') DROP VIEW CCO", "", False, True)
            'Montamos la funcion para los views de resumen ya que varia la longitud de la tabla dependiendo  de la provincia
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..CCO WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' The key is unwrapped for the GROUP BY, and the remarks column is cast to varchar
                ' before MAX.
                Campos2 = Replace(Campos2, "MAX(CODCCO)", "CODCCO")
                Campos2 = Replace(Campos2, "MAX(OBSCCO)", "MAX(CAST(OBSCCO AS VARCHAR(8000)))")
                Datos.Sql("CREATE VIEW CCO AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "CCO"), "CAMPOS", Campos3) + " AS TODO GROUP BY CODCCO", "", False, True)
            End If
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'DCO' AND type = 'U') DROP TABLE DCO", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'DCO' AND type = 'V') DROP VIEW DCO", "", False, True)
            'Montamos la funcion para los views de resumen ya que varia la longitud de la tabla dependiendo  de la provincia
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..DCO WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' CCODCO and FASDCO together form the key. The twelve amount columns from CPRDCO
                ' to PGADCO are added up across databases, and every other column keeps MAX.
                Campos2 = Replace(Campos2, "MAX(CCODCO)", "CCODCO")
                Campos2 = Replace(Campos2, "MAX(FASDCO)", "FASDCO")
                Campos2 = Replace(Campos2, "MAX(CPRDCO)", "SUM(CPRDCO)")
                Campos2 = Replace(Campos2, "MAX(PPRRDCO)", "SUM(PPRRDCO)")
                Campos2 = Replace(Campos2, "MAX(TPRDCO)", "SUM(TPRDCO)")
                Campos2 = Replace(Campos2, "MAX(CRRDCO)", "SUM(CRRDCO)")
                Campos2 = Replace(Campos2, "MAX(PRRRDCO)", "SUM(PRRRDCO)")
                Campos2 = Replace(Campos2, "MAX(TRRDCO)", "SUM(TRRDCO)")
                Campos2 = Replace(Campos2, "MAX(CFRDCO)", "SUM(CFRDCO)")
                Campos2 = Replace(Campos2, "MAX(PFRRDCO)", "SUM(PFRRDCO)")
                Campos2 = Replace(Campos2, "MAX(TFRDCO)", "SUM(TFRDCO)")
                Campos2 = Replace(Campos2, "MAX(PGADCO)", "SUM(PGADCO)")
                ' The pattern includes the alias, so the cast applies whatever the position of
                ' OBSDCO in the list.
                Campos2 = Replace(Campos2, "MAX(OBSDCO) AS OBSDCO", "MAX(CAST (OBSDCO AS VARCHAR(1000))) AS OBSDCO")
                ' One row per CCODCO and FASDCO pair.
                Datos.Sql("CREATE VIEW DCO AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "DCO"), "CAMPOS", Campos3) + " AS TODO GROUP BY CCODCO, FASDCO", "", False, True)
            End If
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'FAS' AND type = 'U') DROP TABLE FAS", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'FAS' AND type = 'V') DROP VIEW FAS", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..FAS WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Campos2 = Replace(Campos2, "MAX(CODFAS)", "CODFAS")
                ' One row per CODFAS over all databases.
                Datos.Sql("CREATE VIEW FAS AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "FAS"), "CAMPOS", Campos3) + " AS TODO GROUP BY CODFAS", "", False, True)
            End If
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CAR' AND type = 'U') DROP TABLE CAR", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CAR' AND type = 'V') DROP VIEW CAR", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..CAR WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    ' Each column is only put in parentheses, with no aggregate and no GROUP BY,
                    ' so the view returns every row of every database, duplicates included.
                    Campos2 = Campos2 + "(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                Datos.Sql("CREATE VIEW CAR AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "CAR"), "CAMPOS", Campos3) + " AS TODO", "", False, True)
            End If
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CPR' AND type = 'U') DROP TABLE CPR", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'CPR' AND type = 'V') DROP VIEW CPR", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..CPR WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' Like CAR, this is a plain union of every row from every database.
                Datos.Sql("CREATE VIEW CPR AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "CPR"), "CAMPOS", Campos3) + " AS TODO", "", False, True)
            End If

            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PRM' AND type = 'U') DROP TABLE PRM", "", False, True)
            Datos.Sql("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'PRM' AND type = 'V') DROP VIEW PRM", "", False, True)
            ds = Datos.Sel("SELECT * FROM " + Lis_campos(1) + "..PRM WHERE 1=0", "", "", False, False, "", "", False)
            Campos2 = ""
            Campos3 = ""
            If ds.Tables.Count > 0 Then
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    Campos2 = Campos2 + "MAX(" + UCase(ds.Tables(0).Columns(i).ColumnName) + ") AS " + UCase(ds.Tables(0).Columns(i).ColumnName) + ", "
                    Campos3 = Campos3 + UCase(ds.Tables(0).Columns(i).ColumnName) + ","
                Next
                Campos2 = Mid(Campos2, 1, Len(Campos2) - 2)
                Campos3 = Mid(Campos3, 1, Len(Campos3) - 1)
                ' PROPRM and ARTPRM form the key; every other column keeps MAX.
                Campos2 = Replace(Campos2, "MAX(PROPRM)", "PROPRM")
                Campos2 = Replace(Campos2, "MAX(ARTPRM)", "ARTPRM")
                ' One row per supplier and article pair.
                Datos.Sql("CREATE VIEW PRM AS SELECT " + Campos2 + " FROM " + Replace(Replace(W_ExcepTodo, "XXX", "PRM"), "CAMPOS", Campos3) + " AS TODO GROUP BY PROPRM,ARTPRM", "", False, True)
            End If
            Dim VIEW1 As String
            VIEW1 = "VI_M01_EJERCICIOS"
            ' Any previous view of this name is dropped so it can be created again.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" + VIEW1 + "' AND TYPE = 'V') DROP VIEW " + VIEW1 + " ", "", False, True)

            ' Reads the M01 view created above, so it must run after that view is built. With ANO
            ' equal to N, X holds year N-1 and Y holds year N: X months keep numbers 01 to 12 and
            ' Y months become 13 to 24 (Y.UV03M01 becomes UV15M01). The inner join drops articles
            ' present in only one of the two years.
            Datos.Sql("CREATE VIEW " + VIEW1 + " WITH ENCRYPTION AS SELECT X.ARTM01 AS ARTM01 ,X.UV01M01 AS UV01M01, X.UV02M01 AS UV02M01, X.UV03M01 AS UV03M01, X.UV04M01 AS UV04M01, X.UV05M01 AS UV05M01, X.UV06M01 AS UV06M01, X.UV07M01 AS UV07M01, X.UV08M01 AS UV08M01, X.UV09M01 AS UV09M01, X.UV10M01 AS UV10M01, X.UV11M01 AS UV11M01, X.UV12M01 AS UV12M01, Y.UV01M01 AS UV13M01, Y.UV02M01 AS UV14M01, Y.UV03M01 AS UV15M01, Y.UV04M01 AS UV16M01, Y.UV05M01 AS UV17M01, Y.UV06M01 AS UV18M01, Y.UV07M01 AS UV19M01, Y.UV08M01 AS UV20M01, Y.UV09M01 AS UV21M01, Y.UV10M01 AS UV22M01, Y.UV11M01 AS UV23M01, Y.UV12M01 AS UV24M01 ,X.IV01M01 AS IV01M01, X.IV02M01 AS IV02M01, X.IV03M01 AS IV03M01, X.IV04M01 AS IV04M01, X.IV05M01 AS IV05M01, X.IV06M01 AS IV06M01, X.IV07M01 AS IV07M01, X.IV08M01 AS IV08M01, X.IV09M01 AS IV09M01, X.IV10M01 AS IV10M01, X.IV11M01 AS IV11M01, X.IV12M01 AS IV12M01, Y.IV01M01 AS IV13M01, Y.IV02M01 AS IV14M01, Y.IV03M01 AS IV15M01, Y.IV04M01 AS IV16M01, Y.IV05M01 AS IV17M01, Y.IV06M01 AS IV18M01, Y.IV07M01 AS IV19M01, Y.IV08M01 AS IV20M01, Y.IV09M01 AS IV21M01, Y.IV10M01 AS IV22M01, Y.IV11M01 AS IV23M01, Y.IV12M01 AS IV24M01 FROM (SELECT * FROM M01 WHERE ANOM01 = DBO.FN_PAR('ANO')- 1 ) X INNER JOIN (SELECT * FROM M01 WHERE ANOM01 = DBO.FN_PAR('ANO') ) Y ON X.ARTM01 = Y.ARTM01 ", "", False, True)

            ' Closes the pair opened by the Restricciones call with False before the first drop.
            ' Any object added to this rebuild belongs between the two calls.
            Version7.Restricciones(True, True, "")
        End If
    End Sub

End Module
