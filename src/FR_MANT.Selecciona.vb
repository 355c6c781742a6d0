Imports System.Security.Cryptography
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing.Printing

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Builds the search filter from the form's text boxes, merges it with the base selection, the
    ''' form's configured condition and the extra conditions, then prints through Imprimir or
    ''' reloads ListaDs through Datos.Lee_Datos and binds it to Lista. Nothing runs unless Hay_Lista
    ''' is set. A non-empty Wcond replaces the text-box scan. No_Selec with an empty Wcond yields a
    ''' condition that matches nothing. A non-empty Parametros leaves both conditions empty and is
    ''' passed through to Lee_Datos.
    ''' </summary>
    Private Sub Selecciona(No_Selec As Boolean, Wcond As String, Optional Cond_Forzado As String = "", Optional Cond_Tambien As String = "", Optional Parametros As String = "")


        ' Of1 collects the conditions written with {table.field} references, which feed Imprimir.
        ' Of2 collects the forced condition and the form-configured one, and is appended to both
        ' final conditions.
        Dim Of1, Of2 As String
        ' Condi_Select is built with braced {table.field} names. Condi_Crys is built with bare
        ' column names and ends up in the condition that Lee_Datos receives. Tablas_Select is
        ' first reused for lookup table names and later holds the FROM clause.
        Dim Condi_Web, Cols_Select, Tablas_Select, Condi_Select, SRow As String
        Dim POSC, I As Short
        Dim Campo, Condicion_Campo As String
        Dim Arr_Fic As String()
        Dim Campos As String

        ' Cols_Select only ever receives a " DISTINCT " prefix; the real column list comes from
        ' Cols_Selec at the query step.
        Cols_Select = ""
        If Hay_Lista Then
            ' Ultima_Cond_Crystal is rebuilt on each call from the lookup-field fragments below,
            ' then prefixed with Of1 near the end.
            Ultima_Cond_Crystal = ""


            Dim Condi_Crys As String

            Dim TodasLasTablas As Boolean
            ' When Cond_Tambien already holds an " IN " subquery, lookup fields that belong to
            ' other tables are not added at all (see the TodasLasTablas test further down).
            TodasLasTablas = True
            If Cond_Tambien <> "" Then
                If InStr(Cond_Tambien, " IN ") > 0 And InStr(Cond_Tambien, "SELECT") > 0 Then
                    '@FILTROS de informes masivos
                    TodasLasTablas = False
                End If
            End If

            Condi_Web = ""
            ' Grid_Busqueda is indexed from 1 to Tot_Grids. A flag is set when a filled search
            ' field belongs to that grid, and flagged grids are LEFT JOINed into the query later.
            For I = 1 To Tot_Grids
                Grid_Busqueda(I) = False
            Next I

            ' Buscando is raised only while the conditions are being built and is lowered again
            ' right after the scan.
            Buscando = True

            If Parametros <> "" Then
                Condi_Select = ""
                Condi_Crys = ""
            Else

                If Wcond <> "" Then
                    ' A caller-supplied Wcond is used unchanged, apart from its leading "and", for
                    ' both the braced and the plain condition.
                    Condi_Select = Quita_and(Wcond)
                    Condi_Crys = Quita_and(Wcond)
                Else


                    If No_Selec Then
                        ' The literal "False" makes the query return no rows, so the list opens
                        ' empty.
                        Condi_Select = "False"
                        Condi_Crys = "False"
                    Else
                        Condi_Select = ""
                        Condi_Crys = ""
                        ' The loop stops at UBound(MTxt) - 1, so the last element of MTxt is never
                        ' scanned.
                        For I = 0 To UBound(MTxt) - 1
                            ' Plain or memo text that has no wildcard is wrapped in asterisks when
                            ' the field is wide (Max >= 20), is an unlimited memo, or is NOMFRM.
                            ' For example " abc" becomes "*abc*". This rewrites the text box's own
                            ' Text, so the user sees the stars.
                            If MTxt(I).Text <> "" And wilcard(MTxt(I).Text) = False And (MTxt(I).Tip = "A" Or MTxt(I).Tip = "M") Then
                                If MTxt(I).Max >= 20 Or (MTxt(I).Max = 0 And MTxt(I).Tip = "M") Or MTxt(I).Nombre = "NOMFRM" Then
                                    MTxt(I).Text = "*" & Trim(MTxt(I).Text) & "*"
                                End If
                            End If

                            Dim AceptaFichero As Boolean
                            AceptaFichero = False
                            ' AceptaFichero allows BORI01 fields that fail the name-length test
                            ' below to be filtered through the ElseIf branch at the end of the
                            ' loop.
                            If Fic = "BORI01" Then
                                If Es_Del_Fichero(MTxt(I).Nombre, "") Then
                                    AceptaFichero = True
                                End If
                            End If

                            ' The name must be longer than Lfic, or at least Lfic long when the
                            ' field has a Con lookup. With Lfic = 3, a field "COD" passes only if
                            ' it has a Con, because 3 - 3 + 1 = 1 > 0.
                            If Len(MTxt(I).Nombre) > Lfic Or (MTxt(I).Con <> "" And (Len(MTxt(I).Nombre) - Lfic + 1) > 0) Then

                                ' Text containing "FUN-" is either neutralised to "FUX-" under the
                                ' development flags or expanded by Traduce_Funciones, so the
                                ' function marker is never searched for literally.
                                If InStr(MTxt(I).Text, "FUN-") > 0 Then
                                    If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                                        MTxt(I).Text = Replace(MTxt(I).Text, "FUN-", "FUX-")
                                        MsgBox("En braletro, al buscar, no pongáis la FUN-XXXXXXX completa porque sino se ejecutará. Se cambiará FUN por FUX : " _
                                               & vbCrLf & MTxt(I).Text _
                                               & vbCrLf _
                                               & vbCrLf & "SI ESTE MENSAJE NO SALE AL ESTAR BUSCANDO UN TEXTO CON FUN- AVISAD A RAMIRO")
                                    Else
                                        MTxt(I).Text = Traduce_Funciones(MTxt(I).Text)
                                    End If

                                End If

                                ' A field belongs to this file when its last Lfic characters equal
                                ' Fic, or when it sits in a grid and Es_De_Este_Fichero accepts
                                ' it. With Fic "CLI" and Lfic 3, "NOMCLI" gives Mid("NOMCLI", 4,
                                ' 3) = "CLI". ENL_ fields and empty texts are always skipped.
                                If Mid(MTxt(I).Nombre, 1, 4) <> "ENL_" And MTxt(I).Text <> "" And (Mid(MTxt(I).Nombre, Len(MTxt(I).Nombre) - Lfic + 1, Lfic) = Fic Or (MTxt(I).Lis <> "" And Es_De_Este_Fichero(MTxt(I).Nombre, MTxt(I).Lis))) Then

                                    ' Grid fields are qualified with the grid's own table instead
                                    ' of Fic.
                                    If MTxt(I).Lis <> "" Then
                                        Condi_Select = Condi_Select & Construct(MTxt(I).Text, "{" & Grid(Gi(MTxt(I).Lis)).Fic & "." & MTxt(I).Nombre & "}", MTxt(I).Tip, True)
                                    Else
                                        Condi_Select = Condi_Select & Construct(MTxt(I).Text, "{" & Fic & "." & MTxt(I).Nombre & "}", MTxt(I).Tip, True)
                                    End If

                                    ' While printing, only the braced condition is built.
                                    ' Condi_Crys stays empty and is derived from Of1 afterwards
                                    ' through Condicion_Crystal_Sql.
                                    If Imprimiendo = False Then
                                        ' On SQL Server, memo fields are cast to VARCHAR(8000) so
                                        ' that Construct compares a character value rather than
                                        ' the raw memo column.
                                        If SqlServer And MTxt(I).Tip = "M" Then
                                            Condi_Crys = Condi_Crys & Construct(MTxt(I).Text, "CAST (" & MTxt(I).Nombre & " AS VARCHAR(8000) )", MTxt(I).Tip, False)
                                        Else
                                            Condi_Crys = Condi_Crys & Construct(MTxt(I).Text, MTxt(I).Nombre, MTxt(I).Tip, False)
                                        End If
                                    End If

                                    ' Flagging the grid makes its table be LEFT JOINed into the
                                    ' FROM clause later.
                                    If MTxt(I).Lis <> "" Then
                                        Grid_Busqueda(Gi(MTxt(I).Lis)) = True
                                    End If

                                Else

                                    ' Fields of other tables are filtered only through their Con
                                    ' lookup definition, and only when TodasLasTablas still holds.
                                    If TodasLasTablas And MTxt(I).Text <> "" Then
                                        If MTxt(I).Con <> "" Then


                                            '¿De otras tablas
                                            Arr_Fic = Get_Campos(Quita_Parentesis(MTxt(I).Con))
                                            ' Get_Campos splits the lookup definition. Element 1
                                            ' is the SELECT text, element 2 is an optional field
                                            ' name, and element 3 is an optional template
                                            ' containing @CONDCAMPO.
                                            Campos = Arr_Fic(1)
                                            Campo = MTxt(I).Nombre
                                            If UBound(Arr_Fic) > 1 Then
                                                Campo = Arr_Fic(2)
                                            End If

                                            ' A numbered copy of a field is mapped back to its
                                            ' base name. For "CODART1", "CODAR" is tried first,
                                            ' then "CODART". If neither text exists, a trailing
                                            ' digit alone is dropped, which also gives "CODART".
                                            If Existe_Texto(Mid(Campo, 1, Len(Campo) - 2)) Then
                                                Campo = Mid(Campo, 1, Len(Campo) - 2)
                                            ElseIf Existe_Texto(Mid(Campo, 1, Len(Campo) - 1)) Then
                                                Campo = Mid(Campo, 1, Len(Campo) - 1)
                                            ElseIf IsNumeric(Mid(Campo, Len(Campo), 1)) Then
                                                Campo = Mid(Campo, 1, Len(Campo) - 1)
                                            End If

                                            ' The "CCH0.." prefix is removed so that the table
                                            ' name after FROM can be read.
                                            If InStr(Campos, "CCH0..") > 0 Then Campos = Replace(Campos, "CCH0..", "")

                                            '(Algunas veces el sql tiene el formato antiguo  " SELECT CONCAT(CONCAT(LTRIM(RTRIM(NUMMODPRO))," " "),LTRIM(RTRIM(DESMODPRO))) as NUMMODPRO,NUMMODPRO,DESMODPRO FROM "
                                            '                                                      esta solución no vale para estos.
                                            POSC = InStr(Campos, "FROM")
                                            ' The table name is the three characters after "FROM
                                            ' ". For "SELECT X FROM CLI WHERE", POSC points at the
                                            ' F, so Mid(POSC + 5, 3) gives "CLI". Longer table
                                            ' names are cut to three characters.
                                            If POSC > 0 Then
                                                Tablas_Select = Trim(Mid(Campos, POSC + 5, 3))
                                            Else
                                                Tablas_Select = ""
                                            End If


                                            If Tablas_Select <> "" Then
                                                ' The table must be known to Clv. The column is
                                                ' searched first in that table and then in DsCOL by
                                                ' NOMCOL, where FICCOL of the first match gives the
                                                ' table. If neither matches, no fragment is added.
                                                If Clv.Tables.IndexOf(Tablas_Select) <> -1 Then
                                                    If Datos.New_row(Tablas_Select).Table.Columns.IndexOf(Campo) <> -1 Then
                                                        Ultima_Cond_Crystal = Ultima_Cond_Crystal & Construct(MTxt(I).Text, "{" & Tablas_Select & "." & Campo & "}", MTxt(I).Tip, Imprimiendo)
                                                    ElseIf UBound(DsCOL.Tables(0).Select("NOMCOL='" & Campo & "'")) <> -1 Then
                                                        Ultima_Cond_Crystal = Ultima_Cond_Crystal & Construct(MTxt(I).Text, "{" & DsCOL.Tables(0).Select("NOMCOL='" & Campo & "'")(0)("FICCOL") & "." & Campo & "}", MTxt(I).Tip, Imprimiendo)
                                                    End If
                                                End If

                                            ElseIf InStr(Campo, Fic & ".") > 0 Then
                                                Dim W As String
                                                W = Campo

                                                ' These three replacements brace a "Fic." reference.
                                                ' With Fic "CLI", "CLI.NOMCLI" becomes
                                                ' "CLI}.NOMCLI}", then "CLI.NOMCLI}", then
                                                ' "{CLI.NOMCLI}". This relies on the field name also
                                                ' ending in Fic.
                                                W = Replace(W, Fic, Fic & "}")
                                                W = Replace(W, "}.", ".")
                                                W = Replace(W, Fic & ".", "{" & Fic & ".")

                                                Ultima_Cond_Crystal = Ultima_Cond_Crystal & Construct(MTxt(I).Text, W, MTxt(I).Tip, Imprimiendo)
                                            Else
                                                ' Only definitions that carry a template (a third
                                                ' element) warn that they cannot be used for
                                                ' printing; the others are silently skipped.
                                                If UBound(Arr_Fic) >= 3 Then
                                                    MsgBox("El texto " & MTxt(I).Nombre & " no sirve para filtros de impresión", MsgBoxStyle.SystemModal)
                                                End If
                                            End If


                                            ' When printing, the same braced fragment is also
                                            ' appended to Cond_Tambien, in place of the SQL
                                            ' subquery built in the other branch.
                                            If Imprimiendo Then

                                                If InStr(Campos, "CCH0..") > 0 Then Campos = Replace(Campos, "CCH0..", "")
                                                POSC = InStr(Campos, "FROM")
                                                If POSC > 0 Then
                                                    Tablas_Select = Trim(Mid(Campos, POSC + 5, 3))
                                                Else
                                                    Tablas_Select = ""
                                                End If
                                                If Tablas_Select <> "" Then

                                                    If Clv.Tables.IndexOf(Tablas_Select) <> -1 Then
                                                        If Datos.New_row(Tablas_Select).Table.Columns.IndexOf(Campo) <> -1 Then
                                                            Cond_Tambien = Cond_Tambien & Construct(MTxt(I).Text, "{" & Tablas_Select & "." & Campo & "}", MTxt(I).Tip, Imprimiendo)
                                                        ElseIf UBound(DsCOL.Tables(0).Select("NOMCOL='" & Campo & "'")) <> -1 Then
                                                            Cond_Tambien = Cond_Tambien & Construct(MTxt(I).Text, "{" & DsCOL.Tables(0).Select("NOMCOL='" & Campo & "'")(0)("FICCOL") & "." & Campo & "}", MTxt(I).Tip, Imprimiendo)
                                                        End If
                                                    End If
                                                ElseIf InStr(Campo, Fic & ".") > 0 Then
                                                    Campo = Replace(Campo, Fic, Fic & "}")
                                                    Campo = Replace(Campo, "}.", ".")
                                                    Campo = Replace(Campo, Fic & ".", "{" & Fic & ".")
                                                    Cond_Tambien = Cond_Tambien & Construct(MTxt(I).Text, Campo, MTxt(I).Tip, Imprimiendo)
                                                Else
                                                    If UBound(Arr_Fic) >= 3 Then
                                                        MsgBox("El texto " & MTxt(I).Nombre & " no sirve para filtros de impresión", MsgBoxStyle.SystemModal)
                                                    End If
                                                End If
                                            Else

                                                ' When not printing, a subquery is assembled from
                                                ' the SELECT text plus the template, with @CONDCAMPO
                                                ' replaced by the field's condition and a closing
                                                ' parenthesis added. Traduce_Campos is then applied
                                                ' to the whole subquery.
                                                If UBound(Arr_Fic) >= 3 Then
                                                    Cond_Tambien = Cond_Tambien & " AND " _
                                                                                & Traduce_Campos(Campos _
                                                                                                 & Replace(Arr_Fic(3), "@CONDCAMPO", Quita_and(Construct(MTxt(I).Text, Campo, MTxt(I).Tip, Imprimiendo))) & ")", False)

                                                Else
                                                    ' When Empresa reports this option, a search on
                                                    ' RZSCLI also matches NOMCLI, joined with OR inside
                                                    ' the same subquery.
                                                    If Empresa("PELVIVIA") Then
                                                        If Campo = "RZSCLI" Then
                                                            Cond_Tambien = Cond_Tambien & " AND " _
                                                                            & Traduce_Campos(Campos _
                                                                                             & Construct(MTxt(I).Text, Campo, MTxt(I).Tip, Imprimiendo) _
                                                                                             & " OR " & Quita_and(Construct(MTxt(I).Text, "NOMCLI", MTxt(I).Tip, Imprimiendo)) & ")", False)
                                                        Else
                                                            Cond_Tambien = Cond_Tambien & " AND " _
                                                                            & Traduce_Campos(Campos _
                                                                                             & Construct(MTxt(I).Text, Campo, MTxt(I).Tip, Imprimiendo) & ")", False)
                                                        End If
                                                    Else
                                                        Cond_Tambien = Cond_Tambien & " AND " _
                                                                        & Traduce_Campos(Campos _
                                                                                         & Construct(MTxt(I).Text, Campo, MTxt(I).Tip, Imprimiendo) & ")", False)
                                                    End If

                                                End If

                                                If Campos <> "" Then

                                                    ' If the SELECT text ends with ")" but does not
                                                    ' start with "(", the inner ") and (" seams are
                                                    ' merged into " and ".
                                                    If Mid(Campos, 1, 1) <> "(" And Mid(Campos, Len(Campos), 1) = ")" Then
                                                        Cond_Tambien = Replace(Cond_Tambien, ") and (", " and ")
                                                    End If

                                                End If

                                                ' These replacements collapse doubled ANDs left by
                                                ' empty fragments. Each one uppercases the whole of
                                                ' Cond_Tambien, including any literal search values
                                                ' already in it.
                                                If InStr(UCase(Cond_Tambien), ") AND  AND (") > 0 Then
                                                    Cond_Tambien = Replace(UCase(Cond_Tambien), ") AND  AND (", ") AND (")
                                                End If

                                                If InStr(UCase(Cond_Tambien), "AND AND") > 0 Then
                                                    Cond_Tambien = Replace(UCase(Cond_Tambien), "AND AND", "AND")
                                                End If

                                                If InStr(UCase(Cond_Tambien), "AND  AND") > 0 Then
                                                    Cond_Tambien = Replace(UCase(Cond_Tambien), "AND  AND", "AND")
                                                End If

                                                ' A trailing ")" is dropped when the string does not
                                                ' open with "(".
                                                If Mid(Cond_Tambien, 1, 1) <> "(" And Mid(Cond_Tambien, Len(Cond_Tambien), 1) = ")" Then
                                                    Cond_Tambien = Mid(Cond_Tambien, 1, Len(Cond_Tambien) - 1)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            ElseIf Mid(MTxt(I).Nombre, 1, 4) <> "ENL_" And MTxt(I).Text <> "" And AceptaFichero Then

                                ' This branch adds the same fragments as the own-file branch, for
                                ' BORI01 fields accepted by Es_Del_Fichero.
                                If MTxt(I).Lis <> "" Then
                                    Condi_Select = Condi_Select & Construct(MTxt(I).Text, "{" & Grid(Gi(MTxt(I).Lis)).Fic & "." & MTxt(I).Nombre & "}", MTxt(I).Tip, True)
                                Else
                                    Condi_Select = Condi_Select & Construct(MTxt(I).Text, "{" & Fic & "." & MTxt(I).Nombre & "}", MTxt(I).Tip, True)
                                End If

                                If Imprimiendo = False Then
                                    If SqlServer And MTxt(I).Tip = "M" Then
                                        Condi_Crys = Condi_Crys & Construct(MTxt(I).Text, "CAST (" & MTxt(I).Nombre & " AS VARCHAR(8000) )", MTxt(I).Tip, False)
                                    Else
                                        Condi_Crys = Condi_Crys & Construct(MTxt(I).Text, MTxt(I).Nombre, MTxt(I).Tip, False)
                                    End If
                                End If

                                If MTxt(I).Lis <> "" Then
                                    Grid_Busqueda(Gi(MTxt(I).Lis)) = True
                                End If

                            End If
                        Next I

                        ' Construct output is chained with "and", so the leading one is removed
                        ' once the scan is over.
                        Condi_Select = Quita_and(Condi_Select)
                        Condi_Crys = Quita_and(Condi_Crys)
                    End If
                End If
            End If

            Buscando = False

            ' Cond_Selec is the base selection. If it is empty, the search conditions are used
            ' alone. If the search is empty, Cond_Selec is used alone. Otherwise they are joined
            ' as "search and (base)".
            Of1 = Cond_Selec
            Cond_Total_Sql = Cond_Selec
            If Cond_Total_Sql = "" Then
                Of1 = Condi_Select
                Cond_Total_Sql = Condi_Crys
                ' When printing, Condi_Crys is empty, so the plain condition is derived from the
                ' braced one.
                If Cond_Total_Sql = "" Then Cond_Total_Sql = Condicion_Crystal_Sql(Of1)
            Else
                If Condi_Select = "" Then
                    Of1 = Cond_Selec
                    Cond_Total_Sql = Cond_Selec
                Else
                    Of1 = Condi_Select & " and (" & Cond_Selec & ")"
                    Cond_Total_Sql = Condi_Crys & " and (" & Cond_Selec & ")"
                End If
            End If

            For I = 1 To Tot_Grids
                If Grid_Busqueda(I) Then
                    ' DISTINCT is added once when any grid is joined, so that one header row
                    ' joined to several grid rows is listed only once.
                    If InStr(Cols_Select, "DISTINCT") = 0 And InStr(Cols_Selec, "DISTINCT") = 0 Then
                        Cols_Select = " DISTINCT " & Cols_Select
                    End If
                    ' A table is joined only if it is not already in Fics_Selec. Padding with
                    ' spaces makes "CLI" fail to match inside "CLIX".
                    If InStr(" " & Fics_Selec, " " & Grid(I).Fic & " ") = 0 Then
                        ' On U-CFG-WEB, quotes around % patterns are first protected as #s#, and
                        ' after the loop every other quote is removed and #s# becomes a quote
                        ' again. Other screens do the same cleanup for each join condition.
                        If Pantalla = "U-CFG-WEB" Then
                            Condi_Web = Condi_Web + " LEFT JOIN " + Grid(I).Fic + " ON " + Condicion_Grid_Cabecera(I)
                            Condi_Web = Replace(Condi_Web, "'%", "#s#%")
                            Condi_Web = Replace(Condi_Web, "%'", "%#s#")
                        Else
                            SRow = Condicion_Grid_Cabecera(I)
                            SRow = Replace(SRow, "'", "")
                            SRow = Replace(SRow, "#s#", "'")
                            Condi_Web = Condi_Web + " LEFT JOIN " + Grid(I).Fic + " ON " + SRow
                        End If
                    End If
                End If
            Next I
            If Pantalla = "U-CFG-WEB" Then
                Condi_Web = Replace(Condi_Web, "'", "")
                Condi_Web = Replace(Condi_Web, "#s#", "'")
            End If

            If Condi_Web <> "" Then
                If InStr(Fics_Selec, ",") > 0 Then
                    ' A comma-separated table list is parenthesised so the LEFT JOINs attach to
                    ' the whole list.
                    Tablas_Select = "(" + Fics_Selec + ")" + Condi_Web
                Else
                    Tablas_Select = Fics_Selec + Condi_Web
                End If
            Else
                Tablas_Select = Fics_Selec + Condi_Web
            End If

            ' A forced condition discards both search-derived conditions and becomes the start of
            ' Of2.
            If Cond_Forzado <> "" Then
                Of1 = ""
                Cond_Total_Sql = ""
                Of2 = Cond_Forzado
            Else
                Of2 = ""
            End If

            If Cadena(Fila_Frm(0)("CFOFRM")) <> "" Then
                ' The form's configured condition (CFOFRM) is expanded by Procesa_Funcion. An
                ' empty result "()" counts as no condition. When printing, it is dropped if it
                ' mentions ESPALM and is otherwise converted with Condicion_Sql_Crystal.
                Condicion_Campo = Procesa_Funcion(Cadena(Fila_Frm(0)("CFOFRM")))
                If Condicion_Campo = "()" Then Condicion_Campo = ""

                If Imprimiendo And InStr(Condicion_Campo, "ESPALM") > 0 Then Condicion_Campo = ""
                If Condicion_Campo <> "" Then Condicion_Campo = "(" + Condicion_Campo + ")"
                If Imprimiendo Then Condicion_Campo = Condicion_Sql_Crystal(Condicion_Campo)
                Condicion_Campo = Cadena(Condicion_Campo)
                If Condicion_Campo <> "" Then
                    ' AND is added only when something already precedes the form condition.
                    If Cond_Total_Sql = "" And Of2 = "" Then
                        Of2 = Condicion_Campo
                    Else
                        Of2 = Of2 & " AND " & Condicion_Campo
                    End If
                End If
            End If

            If Cond_Tambien <> "" Then
                ' The extra condition is normalised to " and (...)" so it can be appended directly
                ' to both totals.
                Cond_Tambien = " and (" & Quita_and(Cond_Tambien) & ")"
                If Imprimiendo Then Cond_Tambien = Condicion_Sql_Crystal(Cond_Tambien)
            End If

            ' Print fragments are prefixed with Of1, and SQL % wildcards are turned into *.
            Ultima_Cond_Crystal = Of1 & " " & Ultima_Cond_Crystal
            Ultima_Cond_Crystal = Replace(Ultima_Cond_Crystal, "%", "*")


            ' An ORDER clause inside the extra condition is moved into Orde_Selec. For example "
            ' and (X=1 ORDER BY A)" leaves Orde_Selec = " ORDER BY A" and Cond_Tambien = " and
            ' (X=1 )".
            If InStr(Cond_Tambien, " ORDER ") > 0 Then
                Cond_Tambien = Trim(Quita_Parentesis(Trim(Quita_and(Cond_Tambien))))

                POSC = InStr(Cond_Tambien, "ORDER")
                Orde_Selec = " " & Mid(Cond_Tambien, POSC, Len(Cond_Tambien))
                Cond_Tambien = " and (" & Mid(Cond_Tambien, 1, POSC - 1) & ")"
            End If

            Dim Cond_Total As String
            Dim Cond_Total_crystal As String
            ' Cond_Total (braced) and Cond_Total_crystal (plain) share Of2 and Cond_Tambien. The
            ' plain one is remembered in Ultima_Cond_Sql and is the one used for the query.
            Cond_Total = Quita_and(Of1 & Of2 & Cond_Tambien)
            Cond_Total_crystal = Quita_and(Cond_Total_Sql & Of2 & Cond_Tambien)
            Ultima_Cond_Sql = Cond_Total_crystal

            ' Rarena comes before printing or querying, and Rnormal follows at the end of the
            ' normal path.
            Rarena()


            If Imprimiendo Then

                ' A CRYSTALFOR text box supplies the print formulas. The unreplaced placeholder
                ' "@CRYSTALFOR" is cleared when no such box exists.
                If Existe_Texto("CRYSTALFOR") Then Loc_Formulas = Texto("CRYSTALFOR").Text
                If Loc_Formulas = "@CRYSTALFOR" And Existe_Texto("CRYSTALFOR") = False Then Loc_Formulas = ""

                Dim FicImp As String
                FicImp = Fic

                ' Under Glo_Tallas, some screens print from a different file than Fic. Screens not
                ' listed keep Fic.
                If Glo_Tallas Then
                    Select Case Pantalla
                        Case "M-PRECLITC" : FicImp = "CDCR"
                        Case "M-PEDCLITC", "M-PEDCL1TC" : FicImp = "CDCP"
                        Case "M-ALBCLITC" : FicImp = "CDCA"
                        Case "M-FACCLITC" : FicImp = "CDCF"
                        Case "M-TPVPED" : FicImp = "PED"
                        '------------------------------
                        Case "M-PREPROTC" : FicImp = "CDPR"
                        Case "M-PEDPROTC" : FicImp = "CDPP"
                        Case "M-ALBPROTC" : FicImp = "CDPA"
                        Case "M-FACPROTC" : FicImp = "CDPF"

                    End Select
                End If

                If Pantalla = "M-DIE-DPY" Then FicImp = "DPY"
                ' Imprimir receives both the braced and the plain condition, plus the copy count
                ' taken from COPIAS.
                Imprimir(FicImp, Cond_Total, Cond_Total_crystal, "", Loc_Formulas, TextoText("COPIAS"), False)

            Else

                ' The consultation is passed to Controla together with the exact condition used.
                Controla("Consulta " & Pantalla & ". " & Cond_Total_crystal)

                Dim Datos_Solo_Consulta As Boolean
                Datos_Solo_Consulta = False

                ' A condition containing '_' skips the database read. DataSet.Clone keeps the
                ' existing schema without rows, so the list shows the same columns with no data.
                If ListaDs IsNot Nothing AndAlso InStr(Cond_Total_crystal, "'_'") > 0 And ListaDs.Tables.Count <> 0 Then
                    ListaDs = ListaDs.Clone
                    Datos_Solo_Consulta = True
                End If

                If Datos_Solo_Consulta = False Then

                    Dim Mis_Cols_Select As String

                    ' The real column list is Cols_Selec after Traduce_Campos, preceded by the
                    ' optional DISTINCT.
                    Mis_Cols_Select = Traduce_Campos(Cols_Selec, False)


                    Dim Es_Un_Group As Boolean
                    Es_Un_Group = InStr(Orde_Selec, "ORDER BY") > 0 And InStr(Cols_Select, "DISTINCT") > 0

                    Last_OrderBy = Orde_Selec
                    ' Last_OrderBy keeps the order used here. Lee_Datos receives the FROM clause
                    ' with its joins, the columns, the plain condition, the parameters and the
                    ' order.
                    ListaDs = Datos.Lee_Datos(Tablas_Select, Cols_Select & Mis_Cols_Select, Cond_Total_crystal, Parametros, Orde_Selec, Cnn, Fic_Logicos, Ultima_Select)

                End If

                ' A missing or table-less result is treated as a bad selection: the user is told
                ' and the edit is cancelled.
                If ListaDs Is Nothing Then
                    MsgBox("Selección de datos incorrecta en 'Selecciona'", MsgBoxStyle.SystemModal)
                    Cancelar()
                    Exit Sub
                ElseIf ListaDs.Tables.Count = 0 Then
                    MsgBox("Selección de datos incorrecta en 'Selecciona'", MsgBoxStyle.SystemModal)
                    Cancelar()
                    Exit Sub
                End If
                If Lista Is Nothing Then Exit Sub
                Lista.Enabled = True
                LisCtr_Enable(True)

                ' The old binding is cleared before ListaDs is bound to its "Table" member.
                Lista.SetDataBinding(Nothing, Nothing)

                Lista.DataSource = ListaDs
                Lista.DataMember = "Table"

                If ListaDs Is Nothing OrElse ListaDs.Tables.Count = 0 Then Exit Sub

                ' Ultima_Row_Lista is -1 for an empty result and 0 otherwise.
                If ListaDs.Tables(0).Rows.Count = 0 Then
                    Ultima_Row_Lista = -1
                Else
                    Ultima_Row_Lista = 0
                End If

                ' Each column's edit box, except ESTADOLG, gets Lista_KeyDown. This expects one
                ' FormattableTextBoxColumn style per column of the result, in the same order.
                coll = Lista.TableStyles.Item(0)

                For I = 0 To ListaDs.Tables(0).Columns.Count - 1
                    If coll.GridColumnStyles(I).MappingName <> "ESTADOLG" Then
                        AddHandler DirectCast(coll.GridColumnStyles(I), FormattableTextBoxColumn).TextBox.KeyDown, AddressOf Lista_KeyDown
                    End If
                Next
                ' Screens whose name contains WINC or PDAT show the list without row headers,
                ' column headers or caption.
                If InStr(Pantalla, "WINC") > 0 Or InStr(Pantalla, "PDAT") > 0 Then
                    Lista.TableStyles.Item(0).RowHeadersVisible = False
                    Lista.TableStyles.Item(0).ColumnHeadersVisible = False
                    Lista.CaptionVisible = False
                End If

                Registro()


            End If

            Rnormal()

        End If

    End Sub

End Class
