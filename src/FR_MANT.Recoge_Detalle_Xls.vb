' Imports a spreadsheet into the form's detail grid. The sheet is read into a DataSet, and its
' headers are checked, renamed and completed: missing code, warehouse, unit and quantity columns
' are filled in from ART and ARA lookups. Each accepted row then gets a new grid line, and every
' textbox whose name matches a column receives that row's value. The code, quantity and price
' steps run on top of that before Graba_Detalle saves the line. Procesando_Bucle is true while the
' rows are processed. Rarena and Rnormal bracket the whole import on the paths that reach the end.
Imports Meltavia.Comun_Publico


Partial Public Class FR_MANT
    Inherits Form

    ''' <summary>
    ''' Fichero is the workbook path. Ddc is the suffix added to column and textbox names: with
    ''' "DAP", the code column is CODDAP. CliPro is the code placed in the CLN query and in saved
    ''' CLN rows.
    ''' </summary>
    Sub Recoge_Detalle_Xls(ByVal Fichero As String, ByVal Ddc As String, ByVal CliPro As String)

        ' Pre, Dt1, Dt2, Dt3, Pro and RecPre are passed to Version7.Precios, and Pre and the three
        ' discounts are read back afterwards into the price textboxes.
        Dim Pre As Double
        Dim Dt1 As Double, Dt2 As Double, Dt3 As Double, Pro As Double, PorIva As Double
        Dim RecPre As Boolean
        Dim SndPre As Double
        ' Can holds the quantity parsed from the row's CAN column and is passed to the price
        ' lookup.
        Dim Can As Double

        Rarena()

        Dim Ds As DataSet, Ds_Art As DataSet, Ds_Sel As DataSet, Dr As DataRow, Dr_Cln As DataRow, Found As Boolean
        Dim Tabla As String

        Dim Eor As String, Cab As String
        ' Eor decides the direction of the document. "E" selects the client fields; any other
        ' value selects the supplier fields.
        Eor = Set_Eor(Ddc)
        Cab = Set_Fic_Cab(Ddc, Eor)

        Dim Tcl As String, Pre_Fij As String, I As Short
        ' Tcl is the prefix of the client or supplier textboxes, for example "CLI" & Cab. Pre_Fij
        ' names the fixed-price field passed to pricing.
        If Eor = "E" Then
            Tcl = "CLI" : Pre_Fij = "CPEDIE"
        Else
            Tcl = "PRO" : Pre_Fij = "CPEDIP"
        End If


        ' Pending grid edits are saved first. The current detail line is then saved if valid, or
        ' cancelled otherwise, so that imported rows do not mix with a half-edited line.
        Graba_Grids("")

        If Linea_ok(Gi(Ddc)) Then
            If Not Graba_Detalle(Gi(Ddc), True, True) Then Cancela_Detalle(Gi(Ddc), "")
        Else
            Cancela_Detalle(Gi(Ddc), "")
        End If

        Ds = Datos_Access.Excel_Ds(Fichero, "", True)

        ' A Nothing result ends the import silently, while a DataSet with no tables shows an error
        ' first.
        If Ds Is Nothing Then Exit Sub
        If Ds.Tables.Count = 0 Then MsgBox("ERROR al cargar excel") : Exit Sub


        ' The per-row copy writes textboxes in sheet column order, so ALM, LOT and COD must be
        ' written before CANACT. For example, headers CANACTDAP, CODDAP stop the import. This
        ' check uses the raw headers, before any renaming.
        If Ds.Tables(0).Columns.IndexOf("CANACT" & Ddc) <> -1 Then

            If Ds.Tables(0).Columns.IndexOf("ALM" & Ddc) <> -1 AndAlso Ds.Tables(0).Columns.IndexOf("CANACT" & Ddc) < Ds.Tables(0).Columns.IndexOf("ALM" & Ddc) Then
                MsgBox("AVISO: La columna " & "ALM" & Ddc & " tiene que estar antes que la columna CANACT" & Ddc)
                Exit Sub
            End If

            If Ds.Tables(0).Columns.IndexOf("LOT" & Ddc) <> -1 AndAlso Ds.Tables(0).Columns.IndexOf("CANACT" & Ddc) < Ds.Tables(0).Columns.IndexOf("LOT" & Ddc) Then
                MsgBox("AVISO: La columna " & "LOT" & Ddc & " tiene que estar antes que la columna CANACT" & Ddc)
                Exit Sub
            End If

            If Ds.Tables(0).Columns.IndexOf("COD" & Ddc) <> -1 AndAlso Ds.Tables(0).Columns.IndexOf("CANACT" & Ddc) < Ds.Tables(0).Columns.IndexOf("COD" & Ddc) Then
                MsgBox("AVISO: La columna " & "COD" & Ddc & " tiene que estar antes que la columna CANACT" & Ddc)
                Exit Sub
            End If


        End If

        ' The file name becomes the document reference only when that field is empty, except for
        ' TALSAVIO.
        If Texto("SRE" & Fic).Text = "" AndAlso Not Empresa("TALSAVIO") Then
            Texto("SRE" & Fic).Text = Nombre_Fichero(Fichero)
        End If

        Dim Campos() As String, CamposXLS() As String
        Dim Col As Short, I_col As Short, Col_Ant As String, M As Short

        ' Both lists start out the same, so by default the renaming loop changes no header. For
        ' DPC, when both parameters are set, XLSDPCS holds the sheet headers and XLSDPCN holds the
        ' internal names, paired by position.
        Campos = Get_Campos("")
        CamposXLS = Get_Campos("")

        If Ddc = "DPC" AndAlso (Not Nada(Par("XLS" & Ddc & "N"), False) And Not Nada(Par("XLS" & Ddc & "S"), False)) Then
            Campos = Get_Campos(Par("XLS" & Ddc & "N"))
            CamposXLS = Get_Campos(Par("XLS" & Ddc & "S"))
        End If

        For Col = 0 To Ds.Tables(0).Columns.Count - 1
            ' Index 0 is never compared. CamposXLS needs at least as many entries as Campos,
            ' because both are read up to UBound(Campos). Matching ignores case, so if entry 1 is
            ' "REF" and its name is "CODDPC", a header "ref" becomes CODDPC.
            For I_col = 1 To UBound(Campos)
                If UCase(Ds.Tables(0).Columns(Col).ColumnName) = UCase(CamposXLS(I_col)) Then
                    Ds.Tables(0).Columns(Col).ColumnName = Campos(I_col)
                End If
            Next
        Next

        ' On stock screens for DAP, the sheet needs a code or EAN column plus CANACT, CAN or
        ' STOCK. A LOT column on its own is also accepted.
        If Ddc = "DAP" And Mid(Pantalla, 1, 5) = "M-STO" Then
            If ((Ds.Tables(0).Columns.IndexOf("COD" & Ddc) = -1 And Ds.Tables(0).Columns.IndexOf("EANART") = -1) _
                Or (Ds.Tables(0).Columns.IndexOf("CANACT" & Ddc) = -1 And Ds.Tables(0).Columns.IndexOf("CAN" & Ddc) = -1 And Ds.Tables(0).Columns.IndexOf("STOCK") = -1)) _
                AndAlso Ds.Tables(0).Columns.IndexOf("LOT" & Ddc) = -1 Then
                MsgBox("AVISO: La hoja1 de Excel tiene que tener al menos las columnas CODDAP y CANACTDAP o CANDAP o STOCK / También puede poner sólo LOTDAP")
                Exit Sub
            End If
            ' In fruit and vegetable mode, a unit column is built from each article's KOUART.
            ' Codes not found in ART default to "K".
            If Glo_FrutasVerduras And Ds.Tables(0).Columns.IndexOf("CODDAP") <> -1 And Ds.Tables(0).Columns.IndexOf("KOUDAP") = -1 Then
                Dim Dc As DataColumn = New DataColumn
                Dc.ColumnName = "KOU" & Ddc
                Dc.DataType = Type.GetType("System.String")
                Dc.ColumnName = "KOU" & Ddc : Dc.MaxLength = 1
                Ds.Tables(0).Columns.Add(Dc)
                For Each Dr In Ds.Tables(0).Rows
                    Tabla = "SELECT KOUART FROM ART WHERE CODART = '" & Replace(Dr("CODDAP").ToString(), "'", "''") & "'"
                    Ds_Art = Datos.Sel(Tabla, "", "", False, False, "", "", False)
                    If Ds_Art.Tables(0).Rows.Count = 0 Then
                        Dr("KOU" & Ddc) = "K"
                    Else
                        Dr("KOU" & Ddc) = Ds_Art.Tables(0).Rows(0)("KOUART")
                    End If
                Next
            End If
        Else
            ' On other screens, the sheet needs a code or EAN column and CAN, unless SRECLN or PES
            ' is present. On failure, the detected headers are listed to help the user.
            If ((Ds.Tables(0).Columns.IndexOf("COD" & Ddc) = -1 And Ds.Tables(0).Columns.IndexOf("EANART") = -1) _
                Or Ds.Tables(0).Columns.IndexOf("CAN" & Ddc) = -1) AndAlso (Ds.Tables(0).Columns.IndexOf("SRECLN") = -1 And Ds.Tables(0).Columns.IndexOf("PES" & Ddc) = -1) Then
                MsgBox("AVISO: La hoja1 de Excel tiene que tener al menos las columnas COD" & Ddc & " o EANART y CAN" & Ddc)
                Dim Cad As String = ""
                For M = 0 To Ds.Tables(0).Columns.Count - 1
                    Cad = Cad & Ds.Tables(0).Columns(M).ColumnName & " "
                Next
                If Not Nada(Cad, False) Then MsgBox("COLUMNAS DETECTADAS: " & Cad)
                Exit Sub
            End If
        End If


        ' A code column is derived from EAN through ART. An unknown EAN gets "-", which is not
        ' blank, so that row still goes to the article lookup in the loop.
        If Ds.Tables(0).Columns.IndexOf("COD" & Ddc) = -1 And Ds.Tables(0).Columns.IndexOf("EANART") <> -1 Then

            Dim Dc As DataColumn = New DataColumn
            Dc.ColumnName = "COD" & Ddc
            Dc.DataType = Type.GetType("System.String")
            Dc.ColumnName = "COD" & Ddc : Dc.MaxLength = 15
            Ds.Tables(0).Columns.Add(Dc)
            For Each Dr In Ds.Tables(0).Rows
                Tabla = "SELECT CODART FROM ART WHERE EANART = '" & Replace(Dr("EANART").ToString(), "'", "''") & "'"
                Ds_Art = Datos.Sel(Tabla, "", "", False, False, "", "", False)
                If Ds_Art.Tables(0).Rows.Count = 0 Then
                    Dr("COD" & Ddc) = "-"
                Else
                    Dr("COD" & Ddc) = Ds_Art.Tables(0).Rows(0)("CODART")
                End If
            Next
        End If


        ' A code is derived from the lot through ARA, taking the first record ordered by ENTARA
        ' minus SALARA descending, then PESARA descending. A warehouse column is added only when
        ' the sheet has none. Lots not found get code "-" and warehouse Par("WAL").
        If Ds.Tables(0).Columns.IndexOf("COD" & Ddc) = -1 And Ds.Tables(0).Columns.IndexOf("LOT" & Ddc) <> -1 Then

            Dim Dc As DataColumn = New DataColumn
            Dc.ColumnName = "COD" & Ddc
            Dc.DataType = Type.GetType("System.String")
            Dc.ColumnName = "COD" & Ddc : Dc.MaxLength = 15
            Ds.Tables(0).Columns.Add(Dc)

            Dim Sin_Alm As Boolean = Ds.Tables(0).Columns.IndexOf("ALM" & Ddc) = -1
            If Sin_Alm Then
                Dc = New DataColumn
                Dc.ColumnName = "ALM" & Ddc
                Dc.DataType = Type.GetType("System.Double")
                Dc.ColumnName = "ALM" & Ddc
                Ds.Tables(0).Columns.Add(Dc)
            End If

            For Each Dr In Ds.Tables(0).Rows
                Tabla = "SELECT ARTARA, ALMARA FROM ARA WHERE LOTARA = '" & Replace(Dr("LOT" & Ddc).ToString(), "'", "''") & "' ORDER BY ENTARA-SALARA DESC, PESARA DESC"
                Ds_Art = Datos.Sel(Tabla, "", "", False, False, "", "", False)
                If Ds_Art.Tables(0).Rows.Count = 0 Then
                    Dr("COD" & Ddc) = "-"
                    If Sin_Alm Then
                        Dr("ALM" & Ddc) = Par("WAL")
                    End If
                Else
                    Dr("COD" & Ddc) = Ds_Art.Tables(0).Rows(0)("ARTARA")
                    If Sin_Alm Then
                        Dr("ALM" & Ddc) = Ds_Art.Tables(0).Rows(0)("ALMARA")
                    End If
                End If
            Next
        End If

        ' On the exact "M-STO" screen, a STOCK column is split by the article's KOUART. "K" goes
        ' to weight and anything else to quantity, so STOCK 12 for a "K" article sets weight 12
        ' and leaves quantity empty. Articles not in ART leave both columns empty.
        If Pantalla = "M-STO" Then
            ' When SRECAP reads "STOCK", the values fill CANDAP and PESDAP; otherwise they fill
            ' the counted columns CANACTDAP and PESACTDAP.
            If Texto("SRECAP").Text = "STOCK" Then
                If Ds.Tables(0).Columns.IndexOf("STOCK") <> -1 And Ds.Tables(0).Columns.IndexOf("CANDAP") = -1 And Ds.Tables(0).Columns.IndexOf("PESDAP") = -1 Then
                    Dim Dc As DataColumn = New DataColumn
                    Dc.DataType = Type.GetType("System.Double")
                    Dc.ColumnName = "CANDAP"
                    Ds.Tables(0).Columns.Add(Dc)
                    Dc = New DataColumn
                    Dc.DataType = Type.GetType("System.Double")
                    Dc.ColumnName = "PESDAP"
                    Ds.Tables(0).Columns.Add(Dc)

                    For Each Dr In Ds.Tables(0).Rows
                        Tabla = "SELECT KOUART FROM ART WHERE CODART = '" & Replace(Dr("CODDAP").ToString(), "'", "''") & "'"
                        Ds_Art = Datos.Sel(Tabla, "", "", False, False, "", "", False)
                        If Ds_Art.Tables(0).Rows.Count > 0 Then
                            If Ds_Art.Tables(0).Rows(0)("KOUART") = "K" Then
                                Dr("PESDAP") = Dr("STOCK")
                            Else
                                Dr("CANDAP") = Dr("STOCK")
                            End If
                        End If
                    Next
                End If
            Else
                If Ds.Tables(0).Columns.IndexOf("STOCK") <> -1 And Ds.Tables(0).Columns.IndexOf("CANACTDAP") = -1 And Ds.Tables(0).Columns.IndexOf("PESACTDAP") = -1 Then
                    Dim Dc As DataColumn = New DataColumn
                    Dc.DataType = Type.GetType("System.Double")
                    Dc.ColumnName = "CANACTDAP"
                    Ds.Tables(0).Columns.Add(Dc)
                    Dc = New DataColumn
                    Dc.DataType = Type.GetType("System.Double")
                    Dc.ColumnName = "PESACTDAP"
                    Ds.Tables(0).Columns.Add(Dc)

                    For Each Dr In Ds.Tables(0).Rows
                        Tabla = "SELECT KOUART FROM ART WHERE CODART = '" & Replace(Dr("CODDAP").ToString(), "'", "''") & "'"
                        Ds_Art = Datos.Sel(Tabla, "", "", False, False, "", "", False)
                        If Ds_Art.Tables(0).Rows.Count > 0 Then
                            If Ds_Art.Tables(0).Rows(0)("KOUART") = "K" Then
                                Dr("PESACTDAP") = Dr("STOCK")
                            Else
                                Dr("CANACTDAP") = Dr("STOCK")
                            End If
                        End If
                    Next
                End If
            End If
        End If


        ' Li is the 1-based row number used in error messages and in the progress title.
        Dim Li As Integer = 0

        ' The cost trigger stays disabled for the whole load and is re-enabled when the loop
        ' ends, whether it completes or fails.
        If Empresa("BELROTIX") Then Datos.Sql("ALTER TABLE " & _
        "DAP" & " DISABLE TRIGGER TR_DAP_AFT_COSTE", "", False, True)

        Try
        Procesando_Bucle = True
        For Each Dr In Ds.Tables(0).Rows
            ' Avisa_Error is cleared on every row, so a flag raised while one row is processed
            ' does not carry into the next.
            Avisa_Error = False
            Li = Li + 1
            ' For BELROTIX, rows whose code is "0" or blank are reported and skipped before
            ' anything is inserted.
            If Empresa("BELROTIX") AndAlso Ds.Tables(0).Columns.IndexOf("COD" & Ddc) <> -1 Then
                If Cadena(Dr("COD" & Ddc)) = "0" Then
                    MsgBox("ERROR IMPORTANTE CÓDIGO DE ARTÍCULO 0. NO SE CARGA LA FILA " & Li)
                    Continue For
                End If
                If Nada(Dr("COD" & Ddc), False) Then
                    MsgBox("ERROR IMPORTANTE CÓDIGO DE ARTÍCULO EN BLANCO. NO SE CARGA LA FILA " & Li)
                    Continue For
                End If
            End If
            Version7.QuitarNulos(Dr, True, False, "")
            ' Short codes are padded on the left with spaces to six characters, so "123" becomes "
            ' 123".
            If Empresa("ORTO") AndAlso Len(Cadena(Dr("COD" & Ddc))) < 6 Then
                Dr("COD" & Ddc) = Space(6 - Len(Cadena(Dr("COD" & Ddc)))) & Cadena(Dr("COD" & Ddc))
            End If

            Found = False
            Ds_Sel = Nothing

            ' With a code column, Get_Art_Codigos looks up the article and sets Found, while a
            ' blank code leaves Ds_Sel as Nothing. Without a code column, client documents can
            ' look the article up through the client's own reference in CLN.
            If Ds.Tables(0).Columns.IndexOf("COD" & Ddc) <> -1 Then
                If Not Nada(Dr("COD" & Ddc), False) Then Ds_Sel = Datos.Get_Art_Codigos(Found, CStr(Dr("COD" & Ddc)), 0, "*", False, 0)
            Else
                If Eor = "E" AndAlso Ds.Tables(0).Columns.IndexOf("SRECLN") <> -1 Then
                    Tabla = "SELECT ART.* FROM ART INNER JOIN CLN ON ARTCLN = CODART WHERE SRECLN = '" & Replace(Dr("SRECLN").ToString(), "'", "''") & "' AND CLICLN = " & CliPro
                    Ds_Sel = Datos.Sel(Tabla, "", "", False, False, "", "", False)
                    ' When the reference matches nothing, Found becomes True and the row gets no
                    ' grid line. Only rows left with Found = False are inserted.
                    If Ds_Sel.Tables(0).Rows.Count = 0 Then Found = True
                End If
            End If

            If Found = False Then
                Inserta_Linea(Gi(Ddc))

                ' The new line's code textbox starts read-only. Messages are pumped until it
                ' becomes editable, and the loop waits as long as it stays read-only.
                Do While Texto("COD" & Ddc).ReadOnly
                    Application.DoEvents()
                Loop

                Application.DoEvents()


                ' Every column whose name matches a textbox is copied as-is, in column order,
                ' before any article processing runs.
                For Col = 0 To Dr.Table.Columns.Count - 1
                    If Existe_Texto(Dr.Table.Columns(Col).ColumnName) Then Texto(Dr.Table.Columns(Col).ColumnName).Text = Dr.Item(Col)
                Next

                ' Without an article dataset, the row stops here. It gets no pricing, no
                ' Graba_Detalle call and no CLN record.
                If Ds_Sel Is Nothing Then
                    Continue For
                End If

                ' The code is set and its actions and links are run before quantities are written,
                ' so the article-dependent fields are in place first.
                Texto("COD" & Ddc).Text = Ds_Sel.Tables(0).Rows(0)("CODART")
                Procesa_Acciones(Texto("COD" & Ddc).Acd)
                Haz_Enlazas(Texto("COD" & Ddc), True, False)

                If Dr.Table.Columns.IndexOf("DES" & Ddc) <> -1 Then
                    Texto("DES" & Ddc).Text = Dr("DES" & Ddc)
                Else
                    Texto("DES" & Ddc).Text = Ds_Sel.Tables(0).Rows(0)("DESART")
                End If

                If Dr.Table.Columns.IndexOf("CAN" & Ddc) <> -1 Then
                    ' Points are turned into commas before parsing, so "2.5" is read as 2,5.
                    Can = Valor_00(Replace(CStr(Dr("CAN" & Ddc)), ".", ","))
                    Texto("CAN" & Ddc).Text = CStr(Can)
                End If

                If Dr.Table.Columns.IndexOf("PES" & Ddc) <> -1 Then
                    Texto("PES" & Ddc).Text = Dr("PES" & Ddc)
                End If

                ' In fruit and vegetable mode, the unit defaults to "K" and becomes "U" for "BOL".
                ' CANTIDAD then goes to quantity for "U" and to weight otherwise.
                If Glo_FrutasVerduras Then
                    Texto("KOU" & Ddc).Text = "K"
                    If Dr.Table.Columns.IndexOf("UNIDADES") <> -1 AndAlso Dr("UNIDADES") = "BOL" Then Texto("KOU" & Ddc).Text = "U"
                    If Dr.Table.Columns.IndexOf("CANTIDAD") <> -1 Then
                        If Texto("KOU" & Ddc).Text = "U" Then
                            Texto("CAN" & Ddc).Text = CStr(Dr("CANTIDAD"))
                        Else
                            Texto("PES" & Ddc).Text = CStr(Dr("CANTIDAD"))
                        End If
                    End If
                End If

                Procesa_Acciones(Texto("CAN" & Ddc).Acd)

                Application.DoEvents()

                ' Prices are looked up only when the sheet has no PRE column. On DAP stock
                ' screens, they are looked up only while the price field is still zero.
                If Dr.Table.Columns.IndexOf("PRE" & Ddc) = -1 AndAlso (Not (Ddc = "DAP" And Mid(Pantalla, 1, 5) = "M-STO") Or Valor(TextoText("PRE" & Ddc)) = 0) Then
                    Call Version7.Precios(Eor, Ds_Sel.Tables(0).Rows(0)("CODART"), Can, Texto(Tcl & Cab).Text, Texto("FEC" & Cab).Text, Texto(Pre_Fij).Text, Cab, 0, Ds_Sel.Tables(0).Rows(0)("PROART"), Ds_Sel.Tables(0).Rows(0)("FAMART"), Ds_Sel.Tables(0).Rows(0)("PV1ART"), Ds_Sel.Tables(0).Rows(0)("PV2ART"), Ds_Sel.Tables(0).Rows(0)("PV3ART"), Ds_Sel.Tables(0).Rows(0)("PV4ART"), Ds_Sel.Tables(0).Rows(0)("PV5ART"), Ds_Sel.Tables(0).Rows(0)("PV6ART"), Ds_Sel.Tables(0).Rows(0)("IVAART"), Ds_Sel.Tables(0).Rows(0)("UNCART"), Ds_Sel.Tables(0).Rows(0)("DT1ART"), Texto("TAR" & Tcl).Text, Texto("TTA" & Tcl).Text, Pre, Dt1, Dt2, Dt3, Pro, RecPre, "", Cadena(Ds_Sel.Tables(0).Rows(0)("IOFART")), Cadena(Ds_Sel.Tables(0).Rows(0)("FOFART")), TextoText("DIE" & Fic), IdPantalla, False, 0, "", TextoText("ALM" & Ddc))
                    If Dr.Table.Columns.IndexOf("PRE" & Ddc) = -1 Then
                        Texto("PRE" & Ddc).Text = CStr(Pre)
                        Texto("DT1" & Ddc).Text = CStr(Dt1)
                        Texto("DT2" & Ddc).Text = CStr(Dt2)
                        Texto("DT3" & Ddc).Text = CStr(Dt3)
                    End If
                End If
                If Mid(Pantalla, 1, 5) = "M-STO" AndAlso Ds.Tables(0).Columns.IndexOf("LOT" & Ddc) <> -1 Then Call Existe_Texto("LOT" & Ddc)
                If Existe_Texto("AOD" & Ddc) AndAlso Texto("AOD" & Ddc).Visible Then Texto("AOD" & Ddc).Text = Ds_Sel.Tables(0).Rows(0)("AODART")


                ' The line's warehouse is created when it does not exist yet, so that it exists
                ' before the line is saved.
                If Not Datos.Existe_Alm(TextoText("ALM" & Ddc)) Then Datos.Crea_Alm(TextoText("ALM" & Ddc), False, "S")

                ' These explicit sheet values are written after the actions and the price lookup,
                ' so they override whatever those steps filled in.
                If Dr.Table.Columns.IndexOf("CANACT" & Ddc) <> -1 Then Texto("CANACT" & Ddc).Text = CStr(Dr("CANACT" & Ddc))
                If Dr.Table.Columns.IndexOf("PESACT" & Ddc) <> -1 Then Texto("PESACT" & Ddc).Text = CStr(Dr("PESACT" & Ddc))
                ' Boxes are derived when the sheet gives neither CAJ nor UNICAJ and the units per
                ' box are nonzero. For example, CAN 24 with UNICAJ 6 gives CAJ 4.
                If Dr.Table.Columns.IndexOf("CAJ" & Ddc) = -1 And Dr.Table.Columns.IndexOf("UNICAJ" & Ddc) = -1 AndAlso Valor(Texto("UNICAJ" & Ddc).Text) <> 0 Then Texto("CAJ" & Ddc).Text = CStr(Valor(Texto("CAN" & Ddc).Text) / Valor(Texto("UNICAJ" & Ddc).Text))
                If Dr.Table.Columns.IndexOf("PRE" & Ddc) <> -1 Then Texto("PRE" & Ddc).Text = CStr(Dr("PRE" & Ddc))
                If Dr.Table.Columns.IndexOf("DT1" & Ddc) <> -1 Then Texto("DT1" & Ddc).Text = CStr(Dr("DT1" & Ddc))
                If Dr.Table.Columns.IndexOf("DT2" & Ddc) <> -1 Then Texto("DT2" & Ddc).Text = CStr(Dr("DT2" & Ddc))
                If Dr.Table.Columns.IndexOf("DT3" & Ddc) <> -1 Then Texto("DT3" & Ddc).Text = CStr(Dr("DT3" & Ddc))


                If Dr.Table.Columns.IndexOf("COM" & Ddc) <> -1 Then Texto("COM" & Ddc).Text = CStr(Dr("COM" & Ddc))

                ' For BELDERIX, a nonzero quantity sets unit "U" and a nonzero weight sets "K";
                ' when both are nonzero, "K" wins because it is checked last.
                If Empresa("BELDERIX") Then
                    If Valor(TextoText("CAN" & Ddc)) <> 0 And TextoText("KOU" & Ddc) <> "U" Then Texto("KOU" & Ddc).Text = "U"
                    If Valor(TextoText("PES" & Ddc)) <> 0 And TextoText("KOU" & Ddc) <> "K" Then Texto("KOU" & Ddc).Text = "K"

                End If

                ' The window title shows progress, for example "Cargando Fila 3 de 40".
                Titulo_Pantalla("Cargando Fila " & Li & " de " & Ds.Tables(0).Rows.Count)

                Application.DoEvents()

                ' Each line is saved as it is built. A line that fails to save is cancelled, and
                ' the loop continues with the next row.
                If Not Graba_Detalle(Gi(Ddc), True, True) Then Cancela_Detalle(Gi(Ddc), "")

            End If


            ' For client documents whose sheet has both SRECLN and a code, the client's reference
            ' for the article is saved to CLN, passing SRECLN to Graba. This runs whether or not a
            ' grid line was added for the row.
            If Eor = "E" AndAlso Ds.Tables(0).Columns.IndexOf("SRECLN") <> -1 And Ds.Tables(0).Columns.IndexOf("COD" & Ddc) <> -1 AndAlso Ds_Sel IsNot Nothing AndAlso Ds_Sel.Tables(0).Rows.Count > 0 Then
                Dr_Cln = Datos.New_row("CLN")
                Dr_Cln("CLICLN") = CliPro
                Dr_Cln("ARTCLN") = Ds_Sel.Tables(0).Rows(0)("CODART")
                Dr_Cln("SRECLN") = Cadena(Dr("SRECLN"))
                Datos.Graba("CLN", Dr_Cln, "", "", False, Nothing, "SRECLN", "", "", "")
            End If

        Next
        Finally
        ' This cleanup sits in Finally, so the flag and the trigger are restored even when a row
        ' throws.
        Procesando_Bucle = False

        If Empresa("BELROTIX") Then Datos.Sql("ALTER TABLE " & _
        "DAP" & " ENABLE TRIGGER TR_DAP_AFT_COSTE", "", False, True)
        End Try

        ' A fresh line is opened after the last imported row.
        Call Inserta_Linea(Gi(Ddc))

        Ds_Sel = Nothing
        Ds = Nothing

        ' Rnormal pairs with the Rarena call made at the start of the import.
        Rnormal()


    End Sub

End Class
