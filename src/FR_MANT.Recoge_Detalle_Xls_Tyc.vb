' Loads the first sheet of a spreadsheet as detail lines of the form's detail section selected by
' Ddc. The section's pending line is first saved or cancelled, and the column layout is checked.
' For DPC the columns may also be renamed from a pair of parameter lists. Each row then goes
' through the same steps: insert a new line, copy the cells into the same-named fields, fill gaps
' from the item lookup, then save the line.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    Public Sub Recoge_Detalle_Xls_Tyc(Fichero As String, Ddc As String, CliPro As String)
        Rarena()

        Select Case Ddc
            Case "DDCTC"
        End Select
        ' Before new rows are added, the line still open in Gi(Ddc) is saved if Linea_ok accepts
        ' it, and cancelled otherwise; a failed save is also cancelled.
        Graba_Grids("")
        If Linea_ok(Gi(Ddc)) Then
            If Not Graba_Detalle(Gi(Ddc), True, True) Then
                Cancela_Detalle(Gi(Ddc), "")
            End If
        Else
            Cancela_Detalle(Gi(Ddc), "")
        End If
        Dim Dsx As DataSet
        Dim Dr As DataRow
        Dim a, i As Short


        ' When Excel_Ds returns Nothing, the method does nothing more.
        Dsx = Excel_Ds(Fichero, "", True)
        If Not Dsx Is Nothing Then
            If Dsx.Tables.Count = 0 Then
                MsgBox("ERROR al cargar excel")
                Exit Sub
            End If
            ' The ordering checks run only when the CANACT column is present. ALM, LOT and MOD
            ' must each come before it, because cells are later copied into fields in column
            ' order. For example, with Ddc = "DPC", MODDPC at index 3 and CANACTDPC at index 1
            ' stops the load.
            If Dsx.Tables(0).Columns.IndexOf("CANACT" & Ddc) <> -1 Then
                If Dsx.Tables(0).Columns.IndexOf("ALM" & Ddc) <> -1 Then
                    If Dsx.Tables(0).Columns.IndexOf("CANACT" & Ddc) < Dsx.Tables(0).Columns.IndexOf("ALM" & Ddc) Then
                        MsgBox("AVISO: La columna ALM" & Ddc & " tiene que estar antes que la columna CANACT" & Ddc)
                        Exit Sub
                    End If
                End If
                If Dsx.Tables(0).Columns.IndexOf("LOT" & Ddc) <> -1 Then
                    If Dsx.Tables(0).Columns.IndexOf("CANACT" & Ddc) < Dsx.Tables(0).Columns.IndexOf("LOT" & Ddc) Then
                        MsgBox("AVISO: La columna LOT" & Ddc & " tiene que estar antes que la columna CANACT" & Ddc)
                        Exit Sub
                    End If
                End If
                If Dsx.Tables(0).Columns.IndexOf("MOD" & Ddc) <> -1 Then
                    If Dsx.Tables(0).Columns.IndexOf("CANACT" & Ddc) < Dsx.Tables(0).Columns.IndexOf("MOD" & Ddc) Then
                        MsgBox("AVISO: La columna MOD" & Ddc & " tiene que estar antes que la columna CANACT" & Ddc)
                        Exit Sub
                    End If
                End If
            End If
            ' The file name fills SRE only when it is empty, and never for TALSAVIO.
            If Texto("SRE" & Fic).Text = "" Then
                If Not Empresa("TALSAVIO") Then Texto("SRE" & Fic).Text = Nombre_Fichero(Fichero)
            End If
            Dim CamposTm0 As String() = Get_Campos("")
            Dim CamposTm1 As String() = Get_Campos("")
            ' Renaming happens only for DPC, and only when both the N and S parameters are
            ' non-empty. A column whose name matches entry i of the S list, ignoring case, takes
            ' entry i of the N list. Entry 0 is never used.
            If Ddc = "DPC" AndAlso (Not Nada(Par("XLS" & Ddc & "N"), False) And Not Nada(Par("XLS" & Ddc & "S"), False)) Then
                CamposTm0 = Get_Campos(Par("XLS" & Ddc & "N"))
                CamposTm1 = Get_Campos(Par("XLS" & Ddc & "S"))
            End If
            For a = 0 To Dsx.Tables(0).Columns.Count - 1
                For i = 1 To UBound(CamposTm0)
                    If UCase(Dsx.Tables(0).Columns(a).ColumnName) = UCase(CamposTm1(i)) Then Dsx.Tables(0).Columns(a).ColumnName = CamposTm0(i)
                Next
            Next

            ' Without a MOD column, the load stops after listing the detected column names.
            If Dsx.Tables(0).Columns.IndexOf("MOD" & Ddc) = -1 Then
                MsgBox("AVISO: La hoja1 de Excel tiene que tener al menos las columnas " & "MOD" & Ddc)
                Dim ColuTm As String = ""
                For a = 0 To Dsx.Tables(0).Columns.Count - 1
                    ColuTm = ColuTm & Dsx.Tables(0).Columns(a).ColumnName & " "
                Next
                If Not Nada(ColuTm, False) Then
                    MsgBox("COLUMNAS DETECTADAS: " & ColuTm)
                    Exit Sub
                End If
            Else
                Dim ds1 As DataSet = Nothing
                Dim Lin As Integer = 0
                If Empresa("BELROTIX") Then
                    Sql("ALTER TABLE DAP DISABLE TRIGGER TR_DAP_AFT_COSTE", "", False, True)
                End If
                Procesando_Bucle = True
                For Each Dr In Dsx.Tables(0).Rows
                    Avisa_Error = False
                    ' Lin counts every row, including rows that are skipped, so messages and the
                    ' title use the row's position in the sheet.
                    Lin += 1
                    If Empresa("BELROTIX") Then
                        If Dsx.Tables(0).Columns.IndexOf("MOD" & Ddc) <> -1 Then
                            ' Only BELROTIX rejects a "0" or blank item code here.
                            If Cadena(Dr("MOD" & Ddc)) = "0" Then
                                MsgBox("ERROR IMPORTANTE CÓDIGO DE ARTÍCULO 0. NO SE CARGA LA FILA " & Lin)
                                Continue For
                            Else
                                If Nada(Dr("MOD" & Ddc), False) Then
                                    MsgBox("ERROR IMPORTANTE CÓDIGO DE ARTÍCULO EN BLANCO. NO SE CARGA LA FILA " & Lin)
                                    Continue For
                                End If
                            End If
                        End If
                    End If

                    QuitarNulos(Dr, True, False, "")
                    Dim fue As Boolean = False
                    ' A row is loaded only if fue is still False after the lookup. A row with an
                    ' empty MOD cell skips the lookup and is loaded with ds1 left as Nothing.
                    ds1 = Nothing
                    If Dsx.Tables(0).Columns.IndexOf("MOD" & Ddc) <> -1 Then
                        If Not Nada(Dr("MOD" & Ddc), False) Then
                            ds1 = Get_Mode(fue, CStr(Dr("MOD" & Ddc)), "*", False)
                        End If
                    End If
                    If Not fue Then

                        Inserta_Linea(Gi(Ddc))

                        ' Events are processed until the new line's MOD field is no longer
                        ' read-only, so the copied values land in an editable line.
                        Do While Texto("MOD" & Ddc).ReadOnly
                            Application.DoEvents()
                        Loop
                        Application.DoEvents()

                        ' Any column whose name equals a field on the form is written into that
                        ' field, renamed columns included.
                        For a = 0 To Dr.Table.Columns.Count - 1
                            If Existe_Texto(Dr.Table.Columns(a).ColumnName) Then
                                Texto(Dr.Table.Columns(a).ColumnName).Text = CStr(Dr(a))
                            End If
                        Next

                        ' The lookup supplies COL only when the sheet has no COL column.
                        If Dsx.Tables(0).Columns.IndexOf("COL" & Ddc) = -1 Then
                            If Not ds1 Is Nothing Then
                                Texto("COL" & Ddc).Text = CStr(ds1.Tables(0).Rows(0).Item("C01MODE"))
                            End If
                        End If


                        Procesa_Acciones(Texto("MOD" & Ddc).Acd)
                        Haz_Enlazas(Texto("MOD" & Ddc), True, False)

                        ' DES is set after the MOD actions and links have run, so whatever they
                        ' put in DES is replaced. The sheet's DES cell takes precedence over the
                        ' lookup's DESMODE.
                        If Dr.Table.Columns.IndexOf("DES" & Ddc) <> -1 Then
                            Texto("DES" & Ddc).Text = CStr(Dr("DES" & Ddc))
                        ElseIf Not ds1 Is Nothing Then
                            Texto("DES" & Ddc).Text = CStr(ds1.Tables(0).Rows(0).Item("DESMODE"))
                        End If


                        ' With 10 rows, the third row shows "Cargando Fila 3 de 10".
                        Titulo_Pantalla("Cargando Fila " & Lin & " de " & Dsx.Tables(0).Rows.Count)
                        Application.DoEvents()
                        ' Each row is saved on its own; a row that fails to save is cancelled and
                        ' the loop continues.
                        If Not Graba_Detalle(Gi(Ddc), True, True) Then
                            Cancela_Detalle(Gi(Ddc), "")
                        End If
                        Application.DoEvents()
                    End If
                Next
                Procesando_Bucle = False
                ' A new empty line is inserted after the last row.
                Inserta_Linea(Gi(Ddc))


                ds1 = Nothing

                Dsx = Nothing
                Rnormal()
            End If
        End If
    End Sub

End Class
