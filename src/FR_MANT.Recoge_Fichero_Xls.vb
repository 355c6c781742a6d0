' Imports a spreadsheet into one of the application's tables. The table key (Clv) comes from
' CargarEn or from the file name. The sheet is read into a DataSet by Excel_Ds, and its headers
' are matched against the columns of a template row from New_row. Once every column of the
' Comun_Publico.Clv table for that key is confirmed present, each sheet row is cleaned of
' apostrophes, copied into a fresh template row, adjusted by per-table rules and handed to Graba
' with the comma list of matched columns. No_Carga_Ram stays raised for the whole row loop and is
' cleared just before Carga_Ram reloads the table.
Imports Meltavia.Version7
Imports Meltavia.FR_MANT
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' CargarEn, when not empty, overrides the table key taken from the file name. HojaDatos is
    ''' passed straight to Excel_Ds. An Aviso value of "NOAVISA" turns off the column type warnings.
    ''' </summary>
    Sub Recoge_Fichero_Xls(ByVal Fichero As String, ByVal CargarEn As String, ByVal HojaDatos As String, ByVal Aviso As String)
        Dim DsExcel As DataSet
        Dim Campos As String
        Dim R2 As DataRow
        Dim RE As DataRow
        Dim Fila As Integer = 0
        Dim I As Short
        Dim J As Short
        Dim ExisteLEE As Boolean
        Dim ExisteLEE2 As Boolean
        Dim Clv As String
        ' AvisoPro is a scratch flag reused by the DMO rules. AvisoPro1 decides whether per-column
        ' load errors are still shown. Avisar keeps its default value, False, when it reaches
        ' Graba.
        Dim AvisoPro As Boolean
        Dim AvisoPro1 As Boolean
        Dim Avisar As Boolean
        Rarena()
        If CargarEn <> "" Then
            Clv = CargarEn
        Else
            ' Without CargarEn, the key is the upper-cased file name minus its .XLSX or .XLS
            ' extension, cut at the first underscore. For example, "ART_ENERO.XLSX" gives "ART".
            Clv = Replace(Replace(Nombre_Fichero(UCase(Fichero)), ".XLSX", ""), ".XLS", "")
            If InStr(Clv, "_") > 0 Then
                Clv = Mid(Clv, 1, InStr(Clv, "_") - 1)
            End If
        End If
        ' A Nothing result ends the import at once. A DataSet with no tables is reported to the
        ' user before leaving.
        DsExcel = Excel_Ds(Fichero, HojaDatos, True)
        If DsExcel Is Nothing Then
            Rnormal()
            Exit Sub
        End If
        If DsExcel.Tables.Count = 0 Then
            MsgBox("Error en fichero excel : " & Fichero)
            Rnormal()
            Exit Sub
        End If
        AvisoPro1 = True

        ' The template row tells the loop below which target columns exist and their data types.
        ' Without it the import stops with no further message.
        R2 = New_row(Clv)
        If R2 Is Nothing Then
            Exit Sub
        End If
        Campos = ""
        ' Trailing spaces are trimmed from the sheet headers so that a header like "CODART " still
        ' matches the target column name.
        For I = 0 To DsExcel.Tables(0).Columns.Count - 1
            DsExcel.Tables(0).Columns(I).ColumnName = RTrim(DsExcel.Tables(0).Columns(I).ColumnName)
        Next
        ' Campos collects each target column also found in the sheet, ending with a comma. The
        ' type warning is skipped when the target is Decimal or the sheet column is Double. After
        ' the warning the load carries on anyway.
        For I = 0 To R2.Table.Columns.Count - 1
            If DsExcel.Tables(0).Columns.IndexOf(R2.Table.Columns(I).ColumnName) <> -1 Then
                Campos = Campos & R2.Table.Columns(I).ColumnName & ","
                If Aviso <> "NOAVISA" And InStr(UCase(R2.Table.Columns(I).DataType.ToString), "DECIMAL") = 0 And InStr(UCase(DsExcel.Tables(0).Columns(R2.Table.Columns(I).ColumnName).DataType.ToString), "DOUBLE") = 0 Then
                    If R2.Table.Columns(I).DataType.ToString <> DsExcel.Tables(0).Columns(R2.Table.Columns(I).ColumnName).DataType.ToString Then
                        MsgBox("AVISO: El tipo de datos de la columna " & UCase(R2.Table.Columns(I).ColumnName) & " es " & vbCrLf & vbCrLf & R2.Table.Columns(R2.Table.Columns(I).ColumnName).DataType.ToString & vbCrLf & vbCrLf & "  y debería ser " & vbCrLf & vbCrLf & DsExcel.Tables(0).Columns(R2.Table.Columns(I).ColumnName).DataType.ToString & vbCrLf & vbCrLf & "Se intentará cargar los datos con esta diferencia de tipos", MsgBoxStyle.Exclamation)
                    End If
                End If
            End If
        Next
        ' Every column of the Clv table must appear in the sheet, or the import stops. For the
        ' message, Campos is overwritten with the sheet's own header list. For ARA, a missing
        ' LOTARA can be accepted with Yes; Campos then holds that header list plus LOTARA.
        For I = 0 To Comun_Publico.Clv.Tables.Item(Clv).Columns.Count - 1
            If DsExcel.Tables(0).Columns.IndexOf(Comun_Publico.Clv.Tables.Item(Clv).Columns(I).ColumnName) = -1 Then
                Campos = ""
                For J = 0 To DsExcel.Tables(0).Columns.Count - 1
                    Campos = Campos & DsExcel.Tables(0).Columns(J).ColumnName & ", "
                Next
                If Clv = "ARA" And Comun_Publico.Clv.Tables.Item(Clv).Columns(I).ColumnName = "LOTARA" Then
                    If vbYes = MsgBox("AVISO IMPORTANTE: La columna " & Comun_Publico.Clv.Tables.Item(Clv).Columns(I).ColumnName & " debe estar en el fichero " & Fichero & vbCrLf & "La lista de campos detectada es :" & vbCrLf & Campos & vbCrLf & "¿Desea continuar cargando el fichero igualmente?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                        Campos = Campos & "LOTARA, "
                        Continue For
                    End If
                End If
                MsgBox("AVISO IMPORTANTE: La columna " & Comun_Publico.Clv.Tables.Item(Clv).Columns(I).ColumnName & " debe estar en el fichero " & Fichero & vbCrLf & "La lista de campos detectada es :" & vbCrLf & Campos & vbCrLf & "Se interrumpirá el proceso")
                Exit Sub
            End If
        Next
        ' An empty Campos means no header matched a target column, so nothing is loaded.
        If Nada(Campos, False) Then
            MsgBox("AVISO: No se ha definido ninguna columna que pertenezca al fichero " & Clv & vbCrLf & "La primera fila debe tener los nombres de los campos")
        Else
            ' The trailing separator is dropped, so "CODART,DESART," becomes "CODART,DESART".
            Campos = Mid(Campos, 1, Len(Campos) - 1)

            ' GLOART, FECDF1 and FECDF5 are added to the field list when absent because the row
            ' loop fills them itself further down. This way Graba receives them even though the
            ' sheet lacks them.
            If Clv = "ART" And Par("LOT") = "S" Then
                If InStr(UCase(Campos), "GLOART") = 0 Then
                    Campos = Campos & ",GLOART"
                End If
            End If
            If Clv = "DF1" Then
                If InStr(UCase(Campos), "FECDF1") = 0 Then
                    Campos = Campos & ",FECDF1"
                End If
            End If
            If Clv = "DF5" Then
                If InStr(UCase(Campos), "FECDF5") = 0 Then
                    Campos = Campos & ",FECDF5"
                End If
            End If
            ' Spaces are removed, which also strips the ", " separators used in the header list
            ' built for a missing column.
            Campos = Replace(Campos, " ", "")
            No_Carga_Ram = True
            For Each RE In DsExcel.Tables(0).Rows
                Fila = Fila + 1
                ' QuitarNulos runs on the sheet row before any of its cells are read.
                QuitarNulos(RE, True, False, "")
                ' A new template row is built for every sheet row, so no values carry over between
                ' rows.
                R2 = New_row(Clv)
                ' ExisteLEE turns True once any copied value is something other than "0", "" or "
                ' ". It drives Avisa_Error below.
                ExisteLEE = False
                For I = 0 To R2.Table.Columns.Count - 1
                    ExisteLEE2 = False
                    If RE.Table.Columns.IndexOf(R2.Table.Columns(I).ColumnName) <> -1 Then
                        If Not Nada(RE(R2.Table.Columns(I).ColumnName), False) Then
                            If Len(RE(R2.Table.Columns(I).ColumnName)) > 0 Then
                                ' A cell starting or ending with an apostrophe has every
                                ' apostrophe removed. For numeric targets, a cell that is nothing
                                ' but apostrophes becomes 0; for example, "''" gives 0 and "'12'"
                                ' gives "12".
                                If Mid(RE(R2.Table.Columns(I).ColumnName), 1, 1) = "'" Or Mid(RE(R2.Table.Columns(I).ColumnName), Len(RE(R2.Table.Columns(I).ColumnName)), 1) = "'" Then
                                    Select Case R2.Table.Columns(I).DataType.ToString
                                        Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte"
                                            If Nada(Replace(RE(R2.Table.Columns(I).ColumnName), "'", ""), False) Then
                                                RE(R2.Table.Columns(I).ColumnName) = 0
                                            Else
                                                RE(R2.Table.Columns(I).ColumnName) = Replace(RE(R2.Table.Columns(I).ColumnName), "'", "")
                                            End If
                                        Case Else
                                            RE(R2.Table.Columns(I).ColumnName) = Replace(RE(R2.Table.Columns(I).ColumnName), "'", "")
                                    End Select
                                End If
                            End If
                        Else
                            ' This branch handles cells that Nada reports as empty. Numeric
                            ' targets get 0. DateTime cells are touched only when they are neither
                            ' DBNull nor empty. All other types are passed through Valor.
                            Select Case R2.Table.Columns(I).DataType.ToString
                                Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte"
                                    If Nada(Replace(RE(R2.Table.Columns(I).ColumnName), "'", ""), False) Then
                                        RE(R2.Table.Columns(I).ColumnName) = 0
                                    Else
                                        RE(R2.Table.Columns(I).ColumnName) = Replace(RE(R2.Table.Columns(I).ColumnName), "'", "")
                                    End If
                                Case "System.DateTime"
                                    If Not RE(R2.Table.Columns(I).ColumnName) Is DBNull.Value And Not Nada(RE(R2.Table.Columns(I).ColumnName), False) Then
                                        RE(R2.Table.Columns(I).ColumnName) = Replace(RE(R2.Table.Columns(I).ColumnName), "'", "")
                                    End If
                                Case Else
                                    RE(R2.Table.Columns(I).ColumnName) = Valor(Replace(RE(R2.Table.Columns(I).ColumnName), "'", ""))
                            End Select
                        End If
                        ' Any error from the conversions and assignments below is recorded in Err
                        ' instead of halting the load. It is checked after the copy.
                        On Error Resume Next
                        If Not ExisteLEE2 Then
                            If Not Nada(RE(R2.Table.Columns(I).ColumnName), False) Then
                                ' Only non-empty cells are copied, so empty ones keep the template
                                ' row's value.
                                R2(I) = RE(R2.Table.Columns(I).ColumnName)
                                If R2(I) IsNot DBNull.Value Then
                                    ' Strings longer than the column's Lon_Campo are truncated.
                                    ' With a limit of 10, "ABCDEFGHIJKL" is stored as
                                    ' "ABCDEFGHIJ".
                                    If R2.Table.Columns(I).DataType.ToString = "System.String" And Len(R2(I)) > Lon_Campo(R2.Table.Columns(I).ColumnName) Then
                                        R2(I) = Mid(R2(I), 1, Lon_Campo(R2.Table.Columns(I).ColumnName))
                                    End If
                                End If
                            End If
                        End If
                        If R2(I).ToString <> "0" And R2(I).ToString <> "" And R2(I).ToString <> " " Then
                            ExisteLEE = True
                        End If
                        ' Each recorded error is shown with the column name. Answering No, the
                        ' default button, sets AvisoPro1 to False and silences all later errors
                        ' for this file.
                        If Err.Number <> 0 And AvisoPro1 Then
                            MsgBox("AVISO: Columna " & R2.Table.Columns(I).ColumnName & " " & Err.Description)
                            Err.Clear()
                            If vbYes <> MsgBox("¿Desea seguir recibiendo avisos en la carga del fichero?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                                AvisoPro1 = False
                            End If
                        End If
                        On Error GoTo 0
                    End If
                Next
                ' A WEBDELART2 sheet column, when filled, is appended to the end of WEBDELART.
                If DsExcel.Tables(0).Columns.IndexOf("WEBDELART2") <> -1 Then
                    If Not Nada(RE("WEBDELART2"), False) Then
                        R2("WEBDELART") = Cadena(R2("WEBDELART")) & Cadena(RE("WEBDELART2"))
                    End If
                End If
                ' A row whose copied values are all 0 or blank sets Avisa_Error to False before
                ' Graba is called. Any other row sets it to True.
                If Not ExisteLEE Then
                    Avisa_Error = False
                Else
                    Avisa_Error = True
                End If
                If Clv = "ART" Then

                    ' Under this Empresa setting, an article that already exists is not saved. The
                    ' GoTo jumps past Graba but still updates the progress title.
                    If Empresa("PRILALIX") Then
                        If Existe_Art(R2("CODART")) Then
                            GoTo NO_CARGA_ESTE_FICHERO
                        End If

                        ' Codes longer than 15 characters lose their "-", "/" and "." characters
                        ' and are then cut to 15. For example, "ABC-123/456.789-XYZ" becomes
                        ' "ABC123456789XYZ".
                        If Len(R2("CODART")) > 15 Then
                            J = 48
                            R2("CODART") = Replace(R2("CODART"), "-", "")
                            R2("CODART") = Replace(R2("CODART"), "/", "")
                            R2("CODART") = Replace(R2("CODART"), ".", "")
                            If Len(R2("CODART")) > 15 Then
                                R2("CODART") = Mid(R2("CODART"), 1, 15)
                            End If
                            ' The loop stops when the code is free in ART or already belongs to an
                            ' article with the same DESART. Otherwise the 15th character is
                            ' replaced by Chr(J), starting at "0" (48) and then "1", "2" and so
                            ' on. So "ABC123456789XYZ" is tried next as "ABC123456789XY0".
                            Do
                                Dim Ds1 As DataSet

                                Ds1 = Sel("SELECT DESART FROM ART WHERE CODART = '" & Replace(R2("CODART") & "", "'", "''") & "'", "", "", False, False, "", "", False)
                                If Ds1.Tables(0).Rows.Count = 0 Then
                                    Exit Do
                                End If
                                If Cadena(Ds1.Tables(0).Rows(0).Item("DESART")) = Cadena(R2("DESART")) Then
                                    Exit Do
                                End If
                                R2("CODART") = Mid(R2("CODART"), 1, 14) & Chr(J)
                                J = J + 1
                            Loop
                        End If
                    End If
                End If
                ' With the LOT parameter set to "S", a LOTARA of "0" (for example, from an empty
                ' numeric cell) is stored as an empty lot.
                If Clv = "ARA" And Par("LOT") = "S" Then
                    If Cadena(R2("LOTARA")) = "0" Then
                        R2("LOTARA") = ""
                    End If
                End If
                ' When the sheet has no GLOART column, the current value is read from ART. A null
                ' value, or an article not yet in ART, gives "N".
                If Clv = "ART" And Par("LOT") = "S" Then
                    If RE.Table.Columns.IndexOf("GLOART") = -1 Then
                        Dim DsArt As DataSet
                        DsArt = Sel("SELECT ISNULL(GLOART,'N') AS GLOART FROM ART WHERE CODART = '" & Replace(R2("CODART") & "", "'", "''") & "'", "", "", False, False, "", "", False)
                        If DsArt.Tables(0).Rows.Count > 0 Then
                            R2("GLOART") = DsArt.Tables(0).Rows(0).Item("GLOART")
                        Else
                            R2("GLOART") = "N"
                        End If
                    End If
                End If
                ' For DMO, a missing or blank DESDMO is filled with DESART from ART for CODDMO.
                ' When no such article exists, the text "ARTÍCULO NO EXISTE" is used instead.
                If Clv = "DMO" Then
                    AvisoPro = False
                    If RE.Table.Columns.IndexOf("DESDMO") = -1 Then
                        AvisoPro = True
                    Else
                        If Nada(RE.Item("DESDMO"), False) Or Nada(RE.Item("DESDMO"), True) Then
                            AvisoPro = True
                        End If
                    End If
                    If AvisoPro Then
                        Dim DsArt As DataSet
                        DsArt = Sel("SELECT DESART FROM ART WHERE CODART = '" & Replace(R2("CODDMO") & "", "'", "''") & "'", "", "", False, False, "", "", False)
                        If DsArt.Tables(0).Rows.Count > 0 Then
                            R2("DESDMO") = DsArt.Tables(0).Rows(0).Item("DESART")
                        Else
                            R2("DESDMO") = "ARTÍCULO NO EXISTE"
                        End If
                    End If
                    AvisoPro = False
                    ' A missing or blank UPCDMO is looked up in ARA by matching ARTARA, ALMARA and
                    ' LOTARA to CODDMO, AORDMO and LOTDMO. It is 0 when no ARA row matches.
                    If RE.Table.Columns.IndexOf("UPCDMO") = -1 Then
                        AvisoPro = True
                    Else
                        If Nada(RE.Item("UPCDMO"), True) Then
                            AvisoPro = True
                        End If
                    End If
                    If AvisoPro Then
                        Dim DsArt As DataSet
                        DsArt = Sel("SELECT UPCARA FROM ARA WHERE ARTARA = '" & Replace(R2("CODDMO") & "", "'", "''") & "' AND ALMARA = " & R2("AORDMO") & " AND LOTARA = '" & Replace(R2("LOTDMO") & "", "'", "''") & "'", "", "", False, False, "", "", False)
                        If DsArt.Tables(0).Rows.Count > 0 Then
                            R2("UPCDMO") = DsArt.Tables(0).Rows(0).Item("UPCARA")
                        Else
                            R2("UPCDMO") = 0
                        End If
                    End If
                End If
                If Clv = "DF1" Then

                    ' When the sheet has no date column, the row gets Glo_Hoy, matching the field
                    ' already appended to Campos.
                    If RE.Table.Columns.IndexOf("FECDF1") = -1 Then
                        R2("FECDF1") = Glo_Hoy
                    End If
                End If
                If Clv = "DF5" Then

                    If RE.Table.Columns.IndexOf("FECDF5") = -1 Then
                        R2("FECDF5") = Glo_Hoy
                    End If
                End If
                If Clv = "CLA" Then
                    ' When Nada(…, True) holds for the initial value and the final value starts
                    ' with "z" or "Z", the initial value is set to an empty string. The same rule
                    ' applies to both the SUICLA/SUFCLA pair and the CPAICLA/CPAFCLA pair.
                    If Nada(R2("SUICLA"), True) And UCase(Mid(R2("SUFCLA"), 1, 1)) = "Z" Then
                        R2("SUICLA") = ""
                    End If
                    If Nada(R2("CPAICLA"), True) And UCase(Mid(R2("CPAFCLA"), 1, 1)) = "Z" Then
                        R2("CPAICLA") = ""
                    End If
                    ' Under this Empresa setting, NETCLA is passed through Valor_00 before saving.
                    If Empresa("BELDERIX") Then
                        R2("NETCLA") = Valor_00(R2("NETCLA"))
                    End If
                End If
                ' Campos limits the save to the matched and appended columns.
                Graba(Clv, R2, "", "", Avisar, "", Campos, "", "", "")
NO_CARGA_ESTE_FICHERO:
                ' The title shows progress, such as "Cargando ART Fila 3 de 120". DoEvents lets
                ' the form repaint between rows.
                Titulo_Pantalla("Cargando " & Clv & " Fila " & Fila & " de " & DsExcel.Tables(0).Rows.Count)
                Application.DoEvents()
            Next
            ' No_Carga_Ram must be cleared before Carga_Ram reloads the Clv table once all rows
            ' are saved.
            No_Carga_Ram = False
            Carga_Ram(Clv, "*")
            ' Under this Empresa setting, a loaded DRC sheet is copied into Glo_Path as "DRC" plus
            ' the current date in yyMMdd format, with a .bak extension.
            If Empresa("DALDETRA") And Clv = "DRC" Then
                FileCopy(Fichero, Glo_Path & "DRC" & Format(Date.Today, "yyMMdd") & ".bak")
            End If
            DsExcel = Nothing
            Titulo_Pantalla("")
            Rnormal()
        End If
    End Sub

End Class
