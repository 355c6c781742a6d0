' Builds the data grids of the current screen from list-definition rows in DsLIS, then checks the
' result. For each row it sets the grid found through Gi by NOMLIS: position, size, column styles,
' colours, font, query text and configuration fields, and puts it on a tab page or on the form. A
' second pass over all Tot_Grids entries then sets Grid_Editable and Grid_Borrable from Fic and
' Ins, and checks editable grids against their Clv table. A last pass warns about MTxt entries
' bound to editable lists whose Sel lacks them. The passes must run in this order, because the
' later ones read Fic, Ins and Sel as the first pass leaves them. A failed check closes the form
' and stops the method.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works only on shared form state (Pantalla, DsLIS, Clv, DsCFGPRE, Grid, MTxt) and changes
    ''' some DsLIS rows in place. It either finishes every pass or sets Saliendo, closes the form
    ''' and returns early.
    ''' </summary>
    Private Sub AddGrids()
        ' Sorting by TABLIS then ORDLIS means the first row seen for each tab has the lowest
        ' ORDLIS, which the Grid_Tab step below depends on. If no row matches, UBound is -1 and
        ' the loop does not run.
        Dim W_Rows() As DataRow = DsLIS.Tables(0).Select("FRMLIS = '" & Pantalla & "'", "TABLIS,ORDLIS")
        Dim W_NumGrid As Short
        Dim W_Numcol As Short
        Dim W_Numcamp As Short
        Dim W_Posic As Short
        Dim W_Campos() As String
        Dim W_TitColumnas() As String
        Dim W_ColumnSize() As String
        Dim W_Tab As Short
        Dim W_NomFic As String
        Dim W_ConSel As String
        Dim W_FonLis As String
        Dim W_TipoFont As FontStyle
        Dim W_Salir As Boolean
        Dim W_Datarow As DataRow
        Dim W_GridTableStyle As DataGridTableStyle
        Dim W_Txtcol As FormattableTextBoxColumn
        Dim W_Col_Titulo As String
        Dim W_NumColumnas As Short
        Dim Etc As Boolean

        For W_NumGrid = 0 To UBound(W_Rows)
            W_Datarow = W_Rows(W_NumGrid)

            ' The grid slot is looked up by NOMLIS through Gi on every access, so a slot for that
            ' name must already exist in Grid.
            Grid(Gi(W_Datarow("NOMLIS"))).TabStop = False
            Grid(Gi(W_Datarow("NOMLIS"))).Nombre = W_Datarow("NOMLIS")
            Grid(Gi(W_Datarow("NOMLIS"))).Name = Grid(Gi(W_Datarow("NOMLIS"))).Nombre

            ' Location and size come from POXLIS/POYLIS and TAXLIS/TAYLIS, each passed through
            ' Resolu with its axis and PantaOriginalX/PantaOriginalY.
            Grid(Gi(W_Datarow("NOMLIS"))).Location = New Point(Resolu(W_Datarow("POXLIS"), "X", PantaOriginalX, PantaOriginalY, "GRIDLOCATION"), Resolu(W_Datarow("POYLIS"), "Y", PantaOriginalX, PantaOriginalY, "GRIDLOCATION"))
            Grid(Gi(W_Datarow("NOMLIS"))).Size = New Size(Resolu(W_Datarow("TAXLIS"), "X", PantaOriginalX, PantaOriginalY, "GRIDSIZE"), Resolu(W_Datarow("TAYLIS"), "Y", PantaOriginalX, PantaOriginalY, "GRIDSIZE"))
            Grid(Gi(W_Datarow("NOMLIS"))).ReadOnly = True
            ' A DataGrid uses a table style only when the style's MappingName matches the bound
            ' table's name. "Table" is the name a DataAdapter gives a filled table by default.
            W_GridTableStyle = New DataGridTableStyle
            W_GridTableStyle.MappingName = "Table"

            ' FICLIS becomes the mapping name only when all of these hold: the screen is not
            ' M-CRC-CERT, FICLIS is non-empty, it is not "XXX", Clv has no table with that name,
            ' and neither development flag is set.
            If Pantalla <> "M-CRC-CERT" AndAlso (Cadena(W_Datarow("FICLIS")) <> "" And Cadena(W_Datarow("FICLIS")) <> "XXX" And Clv.Tables.IndexOf(Cadena(W_Datarow("FICLIS"))) = -1) Then
                If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                    MsgBox("Activado en braletro en pantalla " & Pantalla & " lista " & W_Datarow("NOMLIS") & " el tamaño TSELIS" & vbCrLf & " si algo se ve mal, por favor decídmelo (Toni)")
                Else
                    W_GridTableStyle.MappingName = Cadena(W_Datarow("FICLIS"))
                End If
            End If

            W_Numcol = 0
            ' Only the CPC, DPC and DPCPREP lists on the two U-ETI-CPC screens get a taller
            ' preferred row height.
            If (Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2") And W_Datarow("NOMLIS") = "CPC" Then W_GridTableStyle.PreferredRowHeight = 100
            If (Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2") And W_Datarow("NOMLIS") = "DPC" Then W_GridTableStyle.PreferredRowHeight = 75
            If (Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2") And W_Datarow("NOMLIS") = "DPCPREP" Then W_GridTableStyle.PreferredRowHeight = 50
            ' The translated NSELIS is written back into the DsLIS row, so the shared table itself
            ' changes.
            If InStr(W_Datarow("NSELIS"), "!") > 0 Then W_Datarow("NSELIS") = Traduce_Campos(W_Datarow("NSELIS"), False)
            ' These three arrays are read in parallel from index 1. Entries from NSELIS become
            ' header titles, TSELIS values become column widths, and SELLIS items become the
            ' select expressions used for mapping names.
            W_Campos = Get_Campos(Quita_Parentesis(Quita_Intros(W_Datarow("NSELIS"))))
            W_TitColumnas = Get_Campos(Quita_Parentesis(Quita_Intros(W_Datarow("TSELIS"))))
            W_ColumnSize = Get_Campos(Quita_Parentesis(Quita_Intros(W_Datarow("SELLIS"))))
            ' Etc stays True unless SELLIS has an " AS " alias and none of the listed suffixes.
            ' When it is False, suffix parsing and the later stripping of suffixes from Sel are
            ' both skipped.
            Etc = True


            If InStr(UCase(W_Datarow("SELLIS")), " AS ") > 0 Then
                If InStr(UCase(W_Datarow("SELLIS")), "_NK") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_ND") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_NN") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_NC") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_NB") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N0") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N1") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N2") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N2") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N3") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N4") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N5") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N6") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N7") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N8") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_N9") = 0 And InStr(UCase(W_Datarow("SELLIS")), "_AD") = 0 Then
                    Etc = False
                End If
            End If

            ' A count mismatch only shows a warning. The column loop still follows the SELLIS
            ' count.
            If UBound(W_Campos) <> UBound(W_TitColumnas) Or UBound(W_Campos) <> UBound(W_ColumnSize) Then
                MsgBox("AVISO: Definición incorrecta de la lista " & W_Datarow("NOMLIS") & ". El número de campos de SELLIS(" & UBound(W_ColumnSize) & "),NSELIS(" & UBound(W_Campos) & "),TSELIS(" & UBound(W_TitColumnas) & ") debe ser igual.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
            End If
            ' Since the column count comes from SELLIS, a column past the end of the title or
            ' width array gets an empty header or a width of Resolu(50).
            W_NumColumnas = UBound(W_ColumnSize)
            For W_Numcamp = 1 To W_NumColumnas
                W_Txtcol = New FormattableTextBoxColumn
                W_Txtcol.NombreGrid = W_Datarow("NOMLIS")
                AddHandler W_Txtcol.SetCellFormat, AddressOf FormatGridRow
                W_Col_Titulo = ""
                W_Numcol = W_Numcol + 1
                ' A column whose width entry has a Valor of 0 gets an empty header. For example, a
                ' width entry "0" blanks the title taken from NSELIS.
                If W_Numcol <= UBound(W_Campos) Then
                    W_Col_Titulo = W_Campos(W_Numcol)
                    If W_Numcol <= UBound(W_TitColumnas) AndAlso Valor(W_TitColumnas(W_Numcol)) = 0 Then W_Col_Titulo = ""
                Else
                    W_Col_Titulo = ""
                End If
                ' With no alias, the mapping name is the whole expression with "DISTINCT" removed
                ' and then trimmed.
                W_Txtcol.MappingName = Trim(Replace(W_ColumnSize(W_Numcol), "DISTINCT", ""))

                ' With an alias, up to 20 characters after " AS " are taken. While that text still
                ' holds " AS ", the search moves to the next one. For example, "CAST(A AS INTEGER)
                ' AS COD" first yields "INTEGER) AS COD" and then "COD".
                W_Posic = InStr(W_ColumnSize(W_Numcol), " AS ")
                If W_Posic > 0 Then
                    W_Txtcol.MappingName = Trim(Mid(W_ColumnSize(W_Numcol), W_Posic + 4, 20))
                    Do While InStr(W_Txtcol.MappingName, " AS ") > 0
                        W_Posic = InStr(W_Posic + 1, W_ColumnSize(W_Numcol), " AS ")
                        W_Txtcol.MappingName = Trim(Mid(W_ColumnSize(W_Numcol), W_Posic + 4, 20))
                    Loop
                End If

                ' This catches a nested type alias whose 20-character window ended before the next
                ' " AS ". It keeps advancing while a further " AS " exists. W_Posic is left at the
                ' last alias found, and the suffix test below relies on that.
                If Etc AndAlso (InStr(W_Txtcol.MappingName, "VARCHAR") > 0 Or InStr(W_Txtcol.MappingName, "INTEGER") > 0) Then
                    Do While W_Posic > 0 AndAlso InStr(W_Posic, W_ColumnSize(W_Numcol), " AS ") > 0
                        W_Posic = InStr(W_Posic + 1, W_ColumnSize(W_Numcol), " AS ")
                        If W_Posic = 0 Then Exit Do
                        W_Txtcol.MappingName = Trim(Mid(W_ColumnSize(W_Numcol), W_Posic + 4, 20))
                    Loop
                End If
                Dim W_Tip As String = ""
                Dim W_Formato As String = ""
                ' Type and format defined through Texto for the mapping name take precedence over
                ' any name suffix.
                If Existe_Texto(W_Txtcol.MappingName) Then
                    W_Tip = Texto(W_Txtcol.MappingName).Tip
                    W_Formato = Texto(W_Txtcol.MappingName).Formato
                Else
                    ' Suffix parsing applies only to aliased columns (W_Posic still holds the " AS
                    ' " position). The last two characters give type and format. The name is then
                    ' cut at the last "_". For example, "IMPORTE_N2"
                    ' gives type N, format 2 and mapping "IMPORTE", and "COD_ART_N2" gives mapping
                    ' "COD_ART".
                    If Etc And W_Posic > 0 And InStr(W_Txtcol.MappingName, "_") > 0 Then
                        W_Tip = Mid(W_Txtcol.MappingName, Len(W_Txtcol.MappingName) - 1, 1)
                        W_Formato = Mid(W_Txtcol.MappingName, Len(W_Txtcol.MappingName), 1)
                        W_Posic = InStrRev(W_Txtcol.MappingName, "_")
                        If W_Posic > 0 Then W_Txtcol.MappingName = Trim(Mid(W_Txtcol.MappingName, 1, W_Posic - 1))
                    End If
                End If
                ' The suffix has already been cut at the last "_", so "_AD" matches here only
                ' where it remains inside the mapping name.
                If W_Tip = "N" Or InStr(W_Txtcol.MappingName, "_AD") > 0 Then
                    W_Txtcol.Alignment = HorizontalAlignment.Right
                End If
                ' The format codes accepted are the digits 1 to 9 and the letters A, D, K, N, C, T
                ' and U. T is handed to Formato_Numero as "3" and U as "1". Because this is a
                ' string comparison, a code of "0" or an empty code leaves the column unformatted.
                If W_Formato >= "1" And W_Formato <= "9" Or W_Formato = "A" Or W_Formato = "D" Or W_Formato = "K" Or W_Formato = "N" Or W_Formato = "C" Or W_Formato = "T" Or W_Formato = "U" Then
                    If W_Formato = "T" Then W_Formato = "3"
                    If W_Formato = "U" Then W_Formato = "1"
                    W_Txtcol.Format = Formato_Numero(W_Formato)
                End If
                If Glo_Idioma Then
                    W_Col_Titulo = Idioma(W_Col_Titulo)
                End If
                ' W_Numcamp and W_Numcol advance together from 1, so both index the same column.
                ' For the COSTE column on M-ART, when the INICIO-PANT-COSTES key exists, the
                ' header is blanked and the width entry is set to 0. The width step below then
                ' passes that 0 to Resolu.
                If UBound(DsCFGPRE.Tables(0).Select("CLACFGPRE='INICIO-PANT-COSTES'")) <> -1 Then
                    If Pantalla = "M-ART" AndAlso W_Numcamp <= UBound(W_Campos) AndAlso W_Campos(W_Numcamp) = "COSTE" Then
                        If W_Numcamp <= UBound(W_TitColumnas) Then W_TitColumnas(W_Numcamp) = 0
                        W_Col_Titulo = ""
                    End If
                End If

                W_Txtcol.HeaderText = W_Col_Titulo
                If W_Numcol <= UBound(W_TitColumnas) Then
                    W_Txtcol.Width = Val(Resolu(W_TitColumnas(W_Numcol), "X", PantaOriginalX, PantaOriginalY, "GRIDCOLSIZE"))
                Else
                    W_Txtcol.Width = Resolu(50, "X", PantaOriginalX, PantaOriginalY, "GRIDCOLSIZE")
                End If
                W_GridTableStyle.GridColumnStyles.Add(W_Txtcol)
            Next

            ' Each colour field is applied only when Nada returns False for it. COLLIS sets text,
            ' header text and caption text. COFLIS sets backgrounds, but on a PDA the style
            ' backgrounds are forced to white while the caption still uses COFLIS.
            If Nada(W_Datarow("COLLIS"), False) = False Then
                W_GridTableStyle.ForeColor = MiColor(W_Datarow("COLLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                W_GridTableStyle.HeaderForeColor = MiColor(W_Datarow("COLLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionForeColor = MiColor(W_Datarow("COLLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
            End If
            If Nada(W_Datarow("COFLIS"), False) = False Then
                If Glo_Pda Then
                    W_GridTableStyle.BackColor = System.Drawing.Color.White
                    W_GridTableStyle.HeaderBackColor = System.Drawing.Color.White
                Else
                    W_GridTableStyle.BackColor = MiColor(W_Datarow("COFLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                    W_GridTableStyle.HeaderBackColor = MiColor(W_Datarow("COFLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                End If
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionBackColor = MiColor(W_Datarow("COFLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
            End If
            ' In Version11, the caption colours are overridden here and again after the
            ' header-colour block, because that block can change them in the meantime.
            If Version11(EstFrm) Then
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionBackColor = MiColor("801", "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionForeColor = System.Drawing.Color.White
            End If

            ' CLTLIS and CFTLIS take precedence for header and caption colours, and COLLIS and
            ' COFLIS are the fallback. MiColor is given empty context strings for the first two.
            If Nada(W_Datarow("CLTLIS"), False) = False Then
                W_GridTableStyle.HeaderForeColor = MiColor(W_Datarow("CLTLIS"), "", "")
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionForeColor = MiColor(W_Datarow("CLTLIS"), "", "")
            ElseIf Nada(W_Datarow("COLLIS"), False) = False Then
                W_GridTableStyle.HeaderForeColor = MiColor(W_Datarow("COLLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionForeColor = MiColor(W_Datarow("COLLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
            End If
            If Nada(W_Datarow("CFTLIS"), False) = False Then
                If Glo_Pda Then
                    W_GridTableStyle.HeaderBackColor = System.Drawing.Color.White
                Else
                    W_GridTableStyle.HeaderBackColor = MiColor(W_Datarow("CFTLIS"), "", "")
                End If
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionBackColor = MiColor(W_Datarow("CFTLIS"), "", "")
            ElseIf Nada(W_Datarow("COFLIS"), False) = False Then
                If Glo_Pda Then
                    W_GridTableStyle.HeaderBackColor = System.Drawing.Color.White
                Else
                    W_GridTableStyle.HeaderBackColor = MiColor(W_Datarow("COFLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                End If
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionBackColor = MiColor(W_Datarow("COFLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
            End If

            If Version11(EstFrm) Then
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionBackColor = MiColor("801", "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
                Grid(Gi(W_Datarow("NOMLIS"))).CaptionForeColor = System.Drawing.Color.White
            End If

            If Nada(W_Datarow("CSLLIS"), False) = False Then
                W_GridTableStyle.SelectionForeColor = MiColor(W_Datarow("CSLLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
            End If
            If Nada(W_Datarow("CSFLIS"), False) = False Then
                W_GridTableStyle.SelectionBackColor = MiColor(W_Datarow("CSFLIS"), "LISTA " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre, Pantalla)
            End If
            ' Column sorting is turned off for the listed screens. The ADMIN exception for
            ' U-ETI-DPC must come after this step to turn sorting back on.
            If Pantalla = "U-ETI-DPC" Or Pantalla = "U-CHO-T" Or Pantalla = "U-CPAR-T" Or Pantalla = "C-LISTA" Or Pantalla = "U-UNI-CAR" Or Pantalla = "U-UNI-CPR" Or Pantalla = "U-TRA-CFA" Or Pantalla = "U-CLI-DPCR" Then
                W_GridTableStyle.AllowSorting = False
            End If
            If Pantalla = "U-ETI-DPC" And Glo_Usu = "ADMIN" Then
                W_GridTableStyle.AllowSorting = True
            End If
            ' The selection colours are set on TableStyles item 0 after the add. Where that item
            ' is this style, they replace any CSLLIS and CSFLIS values with white on blue.
            Grid(Gi(W_Datarow("NOMLIS"))).TableStyles.Add(W_GridTableStyle)
            Grid(Gi(W_Datarow("NOMLIS"))).TableStyles.Item(0).SelectionForeColor = System.Drawing.Color.White
            Grid(Gi(W_Datarow("NOMLIS"))).TableStyles.Item(0).SelectionBackColor = Color.Blue

            ' FSELIS is used when filled. Otherwise FICLIS is used, and the result is stored in
            ' Fse.
            If Nada(W_Datarow("FSELIS"), False) Then
                W_NomFic = Cadena(W_Datarow("FICLIS"))
            Else
                W_NomFic = Cadena(W_Datarow("FSELIS"))
            End If
            W_NomFic = Replace(W_NomFic, Cadena(W_Datarow("FICLIS")), Cadena(W_Datarow("FICLIS")))

            ' An empty CORLIS leaves Cor empty, so no ORDER BY clause is produced.
            W_ConSel = Cadena(W_Datarow("CORLIS"))
            If W_ConSel <> "" Then
                ' " D," is expanded, so "FECHA D,CODIGO" becomes " ORDER BY FECHA
                ' DESC,CODIGO". A " D" at the very end is expanded too.
                W_ConSel = Replace(W_ConSel, " D,", " DESC,")
                If W_ConSel.EndsWith(" D") Then W_ConSel = W_ConSel & "ESC"
                W_ConSel = " ORDER BY " & W_ConSel
            End If


            ' A CONLIS longer than 10 characters that ends in "ACTUALIZA)" is passed through
            ' Quita_Parentesis before it is stored in Con.
            Grid(Gi(W_Datarow("NOMLIS"))).Con = Cadena(W_Datarow("CONLIS"))
            If Grid(Gi(W_Datarow("NOMLIS"))).Con <> "" Then
                If Len(Grid(Gi(W_Datarow("NOMLIS"))).Con) > 10 Then
                    If Mid(Grid(Gi(W_Datarow("NOMLIS"))).Con, Len(Grid(Gi(W_Datarow("NOMLIS"))).Con) - 9, 10) = "ACTUALIZA)" Then
                        Grid(Gi(W_Datarow("NOMLIS"))).Con = Quita_Parentesis(Grid(Gi(W_Datarow("NOMLIS"))).Con)
                    End If
                End If
            End If
            ' Sel is SELLIS with line breaks and parentheses handled by Quita_Intros and
            ' Quita_Parentesis, and with "|" replaced by ",".
            Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Quita_Parentesis(Quita_Intros(W_Datarow("SELLIS"))), "|", ",")
            ' When not on SQL Server, every select item containing "DBO.FN" is replaced by 0,
            ' including its alias, and the items are joined again. For example, items "COD" and
            ' "DBO.FNX(A) AS B" give "COD,0". The final Mid removes the trailing comma.
            If SqlServer = False Then
                If InStr(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "DBO.FN") > 0 Then
                    W_Campos = Get_Campos(Quita_Parentesis(Quita_Intros(W_Datarow("SELLIS"))))
                    Grid(Gi(W_Datarow("NOMLIS"))).Sel = ""
                    For W_Numcamp = 1 To UBound(W_Campos)
                        If InStr(W_Campos(W_Numcamp), "DBO.FN") > 0 Then
                            W_Campos(W_Numcamp) = 0
                        End If
                        Grid(Gi(W_Datarow("NOMLIS"))).Sel = Grid(Gi(W_Datarow("NOMLIS"))).Sel & W_Campos(W_Numcamp) & ","
                    Next
                    Grid(Gi(W_Datarow("NOMLIS"))).Sel = Mid(Grid(Gi(W_Datarow("NOMLIS"))).Sel, 1, Len(Grid(Gi(W_Datarow("NOMLIS"))).Sel) - 1)
                End If
            End If

            Grid(Gi(W_Datarow("NOMLIS"))).Bda = Cadena(W_Datarow("BDALIS"))

            ' The column styles map to names with their suffix cut off, so the suffixes are
            ' stripped from Sel here as well. That way the query returns columns with those same
            ' names. "_NA" is removed here even though the Etc test does not list it.
            If Etc And InStr(Grid(Gi(W_Datarow("NOMLIS"))).Sel, " AS ") > 0 Then
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_NA", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_NB", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_NC", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_NN", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_ND", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_NK", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N0", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N1", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N2", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N3", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N4", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N5", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N6", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N7", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N8", "")
                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N9", "")
                ' Only the first remaining "_N" is inspected. It raises a development warning
                ' unless it begins "_NPAL" or Sel contains "_NOPESADOS".
                W_Posic = InStr(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_N")
                If W_Posic <> 0 Then
                    If Mid(Grid(Gi(W_Datarow("NOMLIS"))).Sel, W_Posic, 5) = "_NPAL" Then
                        W_Posic = 0
                    End If
                End If
                If InStr(Grid(Gi(W_Datarow("NOMLIS"))).Sel, "_NOPESADOS") > 0 Then
                    W_Posic = 0
                End If
                If W_Posic <> 0 Then
                    If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                        MsgBox("Posible Tipo Numérico de lista no contemplado : " & Mid(Grid(Gi(W_Datarow("NOMLIS"))).Sel, W_Posic, 3))
                    End If
                End If
                ' This collapses "X AS X" into "X". The text between " AS " and the next comma is
                ' compared with the same-length text just before " AS ". For "COD AS COD,NOM", "
                ' AS " is at 4 and the comma at 11, so both pieces are "COD" and the pair becomes
                ' "COD". The loop stops at the first alias with no comma after it, so the last
                ' field is left as it is.
                W_Salir = False
                W_Posic = 1
                Do While Not W_Salir
                    W_Posic = InStr(W_Posic, Grid(Gi(W_Datarow("NOMLIS"))).Sel, " AS ")
                    If W_Posic > 0 Then
                        Dim W_PosiValor As Short = InStr(W_Posic, Grid(Gi(W_Datarow("NOMLIS"))).Sel, ",")
                        If W_PosiValor > 0 Then
                            Dim W_Campo As String = Mid(Grid(Gi(W_Datarow("NOMLIS"))).Sel, W_Posic + 4, W_PosiValor - W_Posic - 4)
                            Dim W_Campo_Antes As String = ""
                            If W_Posic - (W_PosiValor - W_Posic) + 4 > 0 And W_PosiValor - W_Posic - 4 > 0 Then
                                W_Campo_Antes = Mid(Grid(Gi(W_Datarow("NOMLIS"))).Sel, W_Posic - (W_PosiValor - W_Posic) + 4, W_PosiValor - W_Posic - 4)
                            End If
                            If W_Campo = W_Campo_Antes Then
                                Grid(Gi(W_Datarow("NOMLIS"))).Sel = Replace(Grid(Gi(W_Datarow("NOMLIS"))).Sel, W_Campo & " AS " & W_Campo, W_Campo)
                            End If
                        Else
                            W_Salir = True
                        End If
                    Else
                        W_Salir = True
                    End If
                    If W_Posic = Len(Grid(Gi(W_Datarow("NOMLIS"))).Sel) Then
                        W_Salir = True
                    Else
                        W_Posic = W_Posic + 1
                    End If
                Loop
            End If
            ' TabOrd is assigned only for a non-zero ORTLIS.
            If Valor(W_Datarow("ORTLIS")) <> 0 Then
                Grid(Gi(W_Datarow("NOMLIS"))).TabOrd = W_Datarow("ORTLIS")
            End If
            Grid(Gi(W_Datarow("NOMLIS"))).Fic = Cadena(W_Datarow("FICLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Fse = W_NomFic
            Grid(Gi(W_Datarow("NOMLIS"))).Acc = Cadena(W_Datarow("ACCLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Foa = Cadena(W_Datarow("FOALIS"))
            ' A FOALIS with no matching Texto entry only produces a warning. The value is kept in
            ' Foa.
            If Grid(Gi(W_Datarow("NOMLIS"))).Foa <> "" Then
                If Existe_Texto(Grid(Gi(W_Datarow("NOMLIS"))).Foa) = False Then
                    MsgBox("AVISO: No existe el texto " & Grid(Gi(W_Datarow("NOMLIS"))).Foa & " en pantalla " & Pantalla & " lista " & W_Datarow("NOMLIS") & " campo FOALIS")
                End If
            End If
            Grid(Gi(W_Datarow("NOMLIS"))).Ult = Cadena(W_Datarow("ULTLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Acm = Cadena(W_Datarow("ACMLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Cor = W_ConSel
            Grid(Gi(W_Datarow("NOMLIS"))).Aac = Cadena(W_Datarow("AACLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Ado = Cadena(W_Datarow("ADOLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Pa1 = Cadena(W_Datarow("PA1LIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Pa2 = Cadena(W_Datarow("PA2LIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Aag = Cadena(W_Datarow("AAGLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Aan = Cadena(W_Datarow("AANLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Bor = Cadena(W_Datarow("BORLIS"))
            Grid(Gi(W_Datarow("NOMLIS"))).Ins = Cadena(W_Datarow("INSLIS"))
            ' The missing-definition warning appears only in development mode and is suppressed by
            ' INSLIS "N" or "X". It checks Clv by Fic when Fic is set and by the grid name
            ' otherwise, and two fruit screens are excluded from the second case.
            If Grid(Gi(W_Datarow("NOMLIS"))).Fic <> "" Then
                If Clv.Tables.IndexOf(Grid(Gi(W_Datarow("NOMLIS"))).Fic) = -1 And Not (Grid(Gi(W_Datarow("NOMLIS"))).Ins = "N" Or Grid(Gi(W_Datarow("NOMLIS"))).Ins = "X") Then
                    If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                        MsgBox("AVISO IMPORTANTE: El fichero " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre & " no está definido en el CONFIG" & vbCrLf & "Ponga INSLIS = N ó X en el CONFIG para evitar este mensaje", MsgBoxStyle.SystemModal)
                    End If
                End If
            Else
                If Clv.Tables.IndexOf(Grid(Gi(W_Datarow("NOMLIS"))).Nombre) = -1 And Not (Grid(Gi(W_Datarow("NOMLIS"))).Ins = "N" Or Grid(Gi(W_Datarow("NOMLIS"))).Ins = "X") Then
                    If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                        If Pantalla <> "U-COM-FRUT" And Pantalla <> "U-COM-FRUF" Then
                            MsgBox("AVISO IMPORTANTE: El fichero " & Grid(Gi(W_Datarow("NOMLIS"))).Nombre & " no está definido en el CONFIG" & vbCrLf & "Ponga INSLIS = N ó X en el CONFIG para evitar este mensaje", MsgBoxStyle.SystemModal)
                        End If
                    End If
                End If
            End If
            ' The font style is reset for each row, so a row without FNOLIS gets the default ARIAL
            ' font in Regular style.
            W_TipoFont = FontStyle.Regular
            If Nada(W_Datarow("FNOLIS"), False) = False Then

                W_FonLis = W_Datarow("FNOLIS")
                ' W_TipoFont is reset per row, so an FTILIS outside 1-9 gives Regular. The
                ' default ARIAL fonts below also use it.
                If W_Datarow("FTILIS") = "1" Then W_TipoFont = FontStyle.Bold
                If W_Datarow("FTILIS") = "2" Then W_TipoFont = FontStyle.Italic
                If W_Datarow("FTILIS") = "3" Then W_TipoFont = FontStyle.Regular
                If W_Datarow("FTILIS") = "4" Then W_TipoFont = FontStyle.Strikeout
                If W_Datarow("FTILIS") = "5" Then W_TipoFont = FontStyle.Underline
                If W_Datarow("FTILIS") = "6" Then W_TipoFont = FontStyle.Bold Or FontStyle.Underline
                If W_Datarow("FTILIS") = "7" Then W_TipoFont = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
                If W_Datarow("FTILIS") = "8" Then W_TipoFont = FontStyle.Italic Or FontStyle.Underline
                If W_Datarow("FTILIS") = "9" Then W_TipoFont = FontStyle.Bold Or FontStyle.Italic
                ' A FTALIS below GridFontSize is raised to it in the DsLIS row itself. Version11
                ' uses that size as is, while other styles scale it through Resolu.
                If GridFontSize <> 0 Then
                    If W_Datarow("FTALIS") < GridFontSize Then
                        W_Datarow("FTALIS") = GridFontSize
                    End If
                End If

                If Version11(EstFrm) Then
                    Grid(Gi(W_Datarow("NOMLIS"))).Font = New System.Drawing.Font(W_FonLis, W_Datarow("FTALIS"), W_TipoFont)
                Else
                    Grid(Gi(W_Datarow("NOMLIS"))).Font = New System.Drawing.Font(W_FonLis, Resolu(W_Datarow("FTALIS"), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), W_TipoFont)
                End If
            Else
                If GridFontSize = 0 Then
                    Grid(Gi(W_Datarow("NOMLIS"))).Font = New System.Drawing.Font("ARIAL", Resolu(10, "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), W_TipoFont)
                Else
                    Grid(Gi(W_Datarow("NOMLIS"))).Font = New System.Drawing.Font("ARIAL", Resolu(GridFontSize, "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), W_TipoFont)
                End If
            End If
            ' TABLIS counts tab pages from 1, so the grid goes on TabPages(W_Tab - 1). Thanks to
            ' the sort order, Grid_Tab keeps the first grid of each tab. A TABLIS of 0 places the
            ' grid on the form.
            W_Tab = Val(W_Datarow("TABLIS"))
            If W_Tab <> 0 Then
                If Nada(Grid_Tab(W_Tab), False) Then
                    Grid_Tab(W_Tab) = W_Datarow("NOMLIS")
                End If
                Tab.TabPages(W_Tab - 1).Controls.Add(Grid(Gi(W_Datarow("NOMLIS"))))
            Else
                Me.Controls.Add(Grid(Gi(W_Datarow("NOMLIS"))))
            End If
            Grid(Gi(W_Datarow("NOMLIS"))).Tab = W_Tab
            ' If Grid_Config_Ok fails, the remaining rows and both later passes are skipped.
            If Grid_Config_Ok(Gi(W_Datarow("NOMLIS"))) = False Then
                Saliendo = True
                Me.Close()
                Exit Sub
            End If

            If UBound(DsCFGPRE.Tables(0).Select("CLACFGPRE='INICIO-PANT-COSTES'")) <> -1 Then
                ' And binds tighter than Or here, so this reads as M-ART with HCOM, or M-ART with
                ' HART.
                If Pantalla = "M-ART" And Grid(Gi(W_Datarow("NOMLIS"))).Nombre = "HCOM" Or Pantalla = "M-ART" And Grid(Gi(W_Datarow("NOMLIS"))).Nombre = "HART" Then
                    Grid(Gi(W_Datarow("NOMLIS"))).Visible = False

                End If
            End If

            W_Datarow = Nothing

        Next

        ' The order of these tests matters. An empty Fic or an Ins of "X" makes the grid
        ' read-only, then an Ins of "M" forces it editable again even when Fic is empty. Only an
        ' Ins of "B" makes the grid non-deletable.
        For W_NumGrid = 1 To Tot_Grids
            Dim W_Campos_Grid As String = ""
            Dim W_Campos_Grid_Select As String = ""

            If Grid(W_NumGrid).Fic = "" Then
                Grid_Editable(W_NumGrid) = False
            End If

            If Grid(W_NumGrid).Ins = "X" Then
                Grid_Editable(W_NumGrid) = False
            End If

            If Grid(W_NumGrid).Ins = "M" And Grid_Editable(W_NumGrid) = False Then
                Grid_Editable(W_NumGrid) = True
            End If

            If Grid(W_NumGrid).Ins = "B" Then
                Grid_Borrable(W_NumGrid) = False
            Else
                Grid_Borrable(W_NumGrid) = True
            End If

            ' Each column of the grid's Clv table must occur in Sel, checked with InStr, so a name
            ' that is part of a longer field also passes. The first column missing closes the
            ' form.
            If Grid_Editable(W_NumGrid) And Clv.Tables.IndexOf(Grid(W_NumGrid).Fic) <> -1 Then
                For W_Numcol = 0 To Clv.Tables(Grid(W_NumGrid).Fic).Columns.Count - 1
                    If InStr(Grid(W_NumGrid).Sel, Clv.Tables(Grid(W_NumGrid).Fic).Columns(W_Numcol).ColumnName) = 0 Then
                        MsgBox("Error en la configuración de la lista " & Grid(W_NumGrid).Nombre & ". El campo " & Clv.Tables(Grid(W_NumGrid).Fic).Columns(W_Numcol).ColumnName & " debe pertenecer a la lista, ya que es una lista modificable.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                        Saliendo = True
                        Me.Close()
                        Exit Sub
                    End If
                    ' The two comma lists compare Clv column order with Campos_Grid order,
                    ' position by position. Mid drops the leading comma, and a mismatch shows a
                    ' warning only for the M-MODETC and M-CRC cases named.
                    W_Campos_Grid = W_Campos_Grid & "," & Clv.Tables(Grid(W_NumGrid).Fic).Columns(W_Numcol).ColumnName
                    If W_Numcol <= Campos_Grid(W_NumGrid).Columns.Count - 1 Then
                        W_Campos_Grid_Select = W_Campos_Grid_Select & "," & Campos_Grid(W_NumGrid).Columns(W_Numcol).ColumnName
                    End If
                Next
                W_Campos_Grid = Mid(W_Campos_Grid, 2, Len(W_Campos_Grid) - 1)
                W_Campos_Grid_Select = Mid(W_Campos_Grid_Select, 2, Len(W_Campos_Grid_Select) - 1)
                If W_Campos_Grid <> W_Campos_Grid_Select Then
                    If Pantalla = "M-MODETC" And Grid(W_NumGrid).Nombre <> "ARACO2" Or Pantalla = "M-CRC" And Grid(W_NumGrid).Nombre <> "DRC2" Then
                        MsgBox("AVISO: Pantalla " & Pantalla & ".Lista " & Grid(W_NumGrid).Nombre & " El orden de los campos " & W_Campos_Grid_Select & " debería ser " & W_Campos_Grid, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                    End If

                End If
            End If
        Next

        ' The loop ends at UBound - 1, so the last MTxt entry is not checked. A warning appears
        ' only on SQL Server, for a visible text bound to an editable list whose Sel lacks its
        ' name.
        For W_NumGrid = 0 To UBound(MTxt) - 1
            If MTxt(W_NumGrid).Lis <> "" Then
                If Grid_Editable(Gi(MTxt(W_NumGrid).Lis)) = True Then
                    If MTxt(W_NumGrid).VisSN And InStr(Grid(Gi(MTxt(W_NumGrid).Lis)).Sel, MTxt(W_NumGrid).Nombre) = 0 Then
                        If SqlServer Then
                            MsgBox("AVISO : Texto " & MTxt(W_NumGrid).Nombre & " edición incorrecta. No está en la lista " & MTxt(W_NumGrid).Lis & Chr(13) & "Compruebe si tiene alguna Preferencia en la pantalla " & Pantalla & " y en la lista " & MTxt(W_NumGrid).Lis, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                        End If
                    End If
                End If
            End If
        Next

    End Sub

End Class
