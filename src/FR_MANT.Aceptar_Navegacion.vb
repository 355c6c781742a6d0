Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the filter for grid Num_Grid from its Con definition and returns it through
    ''' Wcondicion; Wpcampos receives the field list on every path except the one for a leading
    ''' WHERE. On the early exit below, Wcondicion and Estaban_Vacios keep whatever the caller
    ''' passed in.
    ''' </summary>
    Private Sub Condicion_Grid(ByVal Num_Grid As Short, ByVal Asigna_Textos_Cabecera_Detalle As Boolean, ByRef Estaban_Vacios As Boolean, ByRef Wcondicion As String, ByRef Wpcampos() As String)
        Dim Es_Campo As Boolean
        Dim Wres As String
        If Grid(Num_Grid).Con = "" OrElse Grid(Num_Grid).Con = "NO ACTUALIZA" OrElse Grid(Num_Grid).Con = "NO ACTUALIZA INICIO" OrElse Grid(Num_Grid).Con = "ACTUALIZA SOLO INICIO" OrElse Grid(Num_Grid).Fic = "XXX" Then Exit Sub
        Dim I, I2 As Short
        Estaban_Vacios = False
        Dim Pcampos() As String
        Dim Condicion As String

        ' Con is translated first. The "NO ACTUALIZA INICIO|" marker is then removed, so the rest
        ' of the text is parsed like any other condition.
        Condicion = Traduce_Campos(Grid(Num_Grid).Con, False)
        If InStr(Condicion, "NO ACTUALIZA INICIO") > 0 Then
            Condicion = Replace(Condicion, "NO ACTUALIZA INICIO|", "")
        End If

        If InStr(Condicion, "WHERE") > 0 And InStr(Condicion, "GROUP") > 0 Then Condicion = Quita_Parentesis(Condicion)

        ' A condition that begins with WHERE is returned with the keyword still in place. When it
        ' carries a "|" list with NO ACTUALIZA, only element 1 of that list is kept.
        If Mid(Condicion, 1, 5) = "WHERE" Then
            If InStr(Condicion, "|") > 0 And InStr(Condicion, "NO ACTUALIZA") > 0 Then
                Pcampos = Get_Campos(Condicion)
                Condicion = Pcampos(1)
            End If
            Wcondicion = Condicion
            Exit Sub
        End If

        ' This takes the raw Con, not the translated Condicion.
        Wpcampos = Get_Campos(Grid(Num_Grid).Con)

        If InStr(Condicion, "FUN-") > 0 Or InStr(Condicion, "WHERE ") > 0 Then
            ' Traduce_Funciones runs only when CONDVALOR appears within the first 15 characters.
            If InStr(Mid(Condicion, 1, 15), "CONDVALOR") > 0 Then
                Condicion = Traduce_Funciones(Condicion)
            End If
            If InStr(Condicion, "|") > 0 And InStr(Condicion, "NO ACTUALIZA") > 0 Then
                Pcampos = Get_Campos(Condicion)
                Condicion = Pcampos(1)
            End If
            ' Each part from Get_Partes, starting at index 1, goes through Procesa_Funcion. The
            ' outputs are joined, passed through Quita_and, and returned.
            If InStr(Condicion, "FUN-") > 0 Then
                Dim Vfncs() As String
                Vfncs = Get_Partes(Condicion)
                Wres = ""
                For I = 1 To UBound(Vfncs)
                    Wres = Wres & Procesa_Funcion(Vfncs(I))
                Next
                Wres = Quita_and(Wres)
                Wcondicion = Wres
                Exit Sub
            End If

            ' A subquery keeps its inner WHERE, because only the first five characters are cut
            ' off. For "WHERE A IN (SELECT B FROM T WHERE C=1)" the result is " A IN (SELECT B
            ' FROM T WHERE C=1)". Without a subquery, every WHERE is removed.
            If InStr(Condicion, " IN (SELECT") > 0 Then
                If Mid(Condicion, 1, 5) = "WHERE" Then
                    Wcondicion = Mid(Condicion, 6, Len(Condicion))
                Else
                    Wcondicion = Condicion
                End If
            Else
                Wcondicion = Replace(Condicion, "WHERE", "")
            End If

            ' Any "@" left after the WHERE handling sends the text through Traduce_Campos a second
            ' time.
            If InStr(Wcondicion, "@") > 0 Then
                Wcondicion = Traduce_Campos(Wcondicion, False)
            End If
            Exit Sub
        End If

        Wres = ""
        Pcampos = Get_Campos(Condicion)

        ' Pcampos is read from index 1 as field/value pairs, so an even UBound means complete
        ' pairs. For example, ("CLI","'5'") gives " and CLI = '5'".
        If UBound(Pcampos) Mod 2 = 0 Then
            For I = 1 To UBound(Pcampos) Step 2
                If Pcampos(I) <> "NO ACTUALIZA" Then
                    ' An empty value becomes 0. A quoted empty value becomes '01/01/1900' when the
                    ' field's text box has Tip "F", and '_' in every other case.
                    If Pcampos(I + 1) = "" Then
                        Pcampos(I + 1) = "0"
                    ElseIf Pcampos(I + 1) = "''" Then
                        If Existe_Texto(Pcampos(I)) Then
                            If Texto(Pcampos(I)).Tip = "F" Then
                                Pcampos(I + 1) = "'01/01/1900'"
                            Else
                                Pcampos(I + 1) = "'_'"
                            End If
                        Else
                            Pcampos(I + 1) = "'_'"
                        End If

                    End If

                    ' A value that holds < or > loses its outer quotes and is appended with no " =
                    ' ". For example, F with "'>5'" becomes " and F>5".
                    If InStr(Pcampos(I + 1), ">") > 0 Or InStr(Pcampos(I + 1), "<") > 0 Then
                        If Mid(Pcampos(I + 1), 1, 1) = "'" And Mid(Pcampos(I + 1), Len(Pcampos(I + 1)), 1) = "'" Then
                            Pcampos(I + 1) = Mid(Pcampos(I + 1), 2, Len(Pcampos(I + 1)) - 2)
                        End If
                        Wres = Wres & " and " & Pcampos(I) & Pcampos(I + 1)
                    Else
                        Wres = Wres & " and " & Pcampos(I) & " = " & Pcampos(I + 1)
                    End If

                    ' The header or detail text box takes the value with its quotes removed.
                    ' Estaban_Vacios turns True if Nada held for any such box before it was
                    ' overwritten.
                    If Asigna_Textos_Cabecera_Detalle AndAlso Existe_Texto(Pcampos(I)) Then
                        If Nada(Texto(Pcampos(I)).Text, False) Then
                            Estaban_Vacios = True
                        End If
                        Texto(Pcampos(I)).Text = Replace(Replace(Pcampos(I + 1), "'", ""), """", "")
                    End If
                End If
            Next
        Else
            ' With an odd UBound, only element 1 is used. If it holds "=", it is taken as a full
            ' expression; otherwise it is compared with '0'.
            If InStr(Pcampos(1), "=") > 0 Then
                Wres = Wres & " and " & Pcampos(1)
            Else
                Wres = Wres & " and " & Pcampos(1) & " = '0'"
            End If
        End If
        Condicion = Quita_and(Wres)
        Wcondicion = Condicion

    End Sub

    ''' <summary>
    ''' Returns the join that links the grid's table to the screen's table Fic, built from the
    ''' grid's Con pairs with every "@" removed.
    ''' </summary>
    Private Function Condicion_Grid_Cabecera(ByVal Num_Grid As Short) As String

        Dim Wcondicion As String
        Dim Condicion As String
        Dim Pcampos() As String
        Dim I As Short
        ' On U-CFG-WEB, @MODULO is replaced with the MODULO text box before the remaining "@"
        ' signs are stripped.
        If Pantalla = "U-CFG-WEB" Then
            Condicion = Replace(Grid(Num_Grid).Con, "@MODULO", TextoText("MODULO"))
            Condicion = Replace(Condicion, "@", "")
        Else
            Condicion = Replace(Grid(Num_Grid).Con, "@", "")
        End If
        Condicion = Replace(Condicion, "''", "#dob#")
        Condicion = Replace(Condicion, "#dob#", "''")

        Wcondicion = ""

        Pcampos = Get_Campos(Condicion)
        ' An odd UBound is accepted only when the text contains AND or OR. In that case the whole
        ' uppercased condition is translated and returned. Otherwise a warning is shown for
        ' non-empty text, and the last element is dropped so the rest form pairs; UBound 3 becomes
        ' 2.
        If UBound(Pcampos) Mod 2 <> 0 Then
            Condicion = UCase(Condicion)

            If InStr(Condicion, " AND ") > 0 Or InStr(Condicion, " OR ") > 0 Then
                Wcondicion = Traduce_Campos((Condicion), False)
                Return Quita_and(Wcondicion)
            Else
                If Not Condicion = "" Then
                    MsgBox("Aviso definición incorrecta de CONLIS. Lista " & Grid(Num_Grid).Nombre & " debe tener un número par de campos", MsgBoxStyle.SystemModal)
                End If
            End If

            ReDim Preserve Pcampos(UBound(Pcampos) - 1)
        End If

        For I = 1 To UBound(Pcampos) Step 2
            If Pcampos(I) <> "NO ACTUALIZA" Then
                If Pcampos(I + 1) = "" Then
                    Pcampos(I + 1) = "0"
                End If
                ' A field that contains WHERE replaces everything collected so far, instead of
                ' adding to it.
                If InStr(Pcampos(I), "WHERE") > 0 Then
                    Wcondicion = Replace(Pcampos(I), "WHERE", "")
                Else
                    Condicion = Replace(Pcampos(I + 1), "'", "")
                    ' When the unquoted value names a column of Fic in DsCOL, the two tables are
                    ' joined. For example, pair (A,"B") gives " and Fic.B = GridFic.A"; if B is
                    ' not such a column, the value is compared as a literal.
                    If UBound(DsCOL.Tables(0).Select("FICCOL='" & Fic & "' AND NOMCOL='" & Condicion & "'")) <> -1 Then
                        Wcondicion = Wcondicion & " and " & Fic & "." & Condicion & " = " & Grid(Num_Grid).Fic & "." & Pcampos(I)
                    Else
                        Wcondicion = Wcondicion & " and " & Pcampos(I + 1) & " = " & Grid(Num_Grid).Fic & "." & Pcampos(I)
                    End If
                End If
            End If
        Next
        Return Quita_and(Wcondicion)
    End Function


    ''' <summary>
    ''' Runs the list query through Selecciona and then refreshes the screen from ListaDs. It does
    ''' nothing on screens without a list.
    ''' </summary>
    Private Sub Aceptar(ByVal Fic_forzado As String, ByVal Cond_Tambien As String, ByVal Parametros As String)
        If Not Hay_Lista Then Exit Sub
        If Empresa("IXNERIO") Then
            If Not Fichado_Inicio() Then
                MsgBox("Usuario " & Glo_Usu & ". Debe fichar inicio jornada. Operación cancelada.")
                Exit Sub
            End If
        End If
        Dim Hay_Acciones As Boolean


        Dim Nres As Short
        Dim Cadena_Set As String
        Dim Data() As DataRow

        ' Text typed in CONDADIC is added to the extra condition with " and ".
        Dim Str_Temp As String = Cadena(TextoText("CONDADIC"))
        If Str_Temp <> "" Then
            Cond_Tambien = Cond_Tambien & " and " & Str_Temp
        End If

        Depura("Aceptar en pantalla : " & Pantalla, False)
        Normal_Msg2()
        Msg2.Text = ""


        Buscando = False
        Aceptando = True
        ' Habilitando_Aceptar is True only for the duration of the Mk_Enabled(False) call.
        Habilitando_Aceptar = True
        Mk_Enabled(False)
        Habilitando_Aceptar = False
        Mk_Normal()
        Datos_ok = False
        ' "\(" and "\)" in the extra condition become plain parentheses before the query runs.
        Cond_Tambien = Replace(Cond_Tambien, "\(", "(")
        Cond_Tambien = Replace(Cond_Tambien, "\)", ")")
        Selecciona(False, Cond_Total, Fic_forzado, Cond_Tambien, Parametros)

        ' When Selecciona leaves Imprimiendo set, the flag is cleared and the toolbar reset, and
        ' the screen is not refreshed.
        If Imprimiendo Then
            Imprimiendo = False
            Tb_Normal()
            Aceptando = False
            Exit Sub

        End If

        Scr_Init(False, False)
        Dim Nohay As Boolean = False
        ' An empty result, with no table or no rows, shows the message and moves focus back to the
        ' last text box.
        If ListaDs.Tables.Count = 0 Then
            Nohay = True
        ElseIf ListaDs.Tables(0).Rows.Count = 0 Then
            Nohay = True
        End If
        If Nohay Then
            Resalta_Msg2()
            Msg2.Text = "NO HAY REGISTROS PARA MOSTRAR"
            If Not Ultimo_Txt = "" Then Texto(Ultimo_Txt).Focus()
            Aceptando = False
            Enfoque_Defecto(True, "")
            ' On M-CAC or M-TPV screens, the number after "NUMCAC = " up to ")" names a ticket
            ' PDF. "(NUMCAC = 125)" gives Nres just past the 9-character prefix and the file
            ' TICKETS\TIC_125.PDF under Glo_Path, which is opened if it exists.
            If Empresa("MELLENIA") AndAlso (Mid(Pantalla, 1, 5) = "M-CAC" Or Mid(Pantalla, 1, 5) = "M-TPV") Then
                Nres = InStr(Cond_Total_Sql, "NUMCAC = ")
                If Nres > 0 Then
                    Nres = Nres + 9
                    Dim Posfin As Short
                    Posfin = InStr(Nres, Cond_Total_Sql, ")")
                    If Posfin > 0 Then
                        Dim Fic_tic As String
                        Fic_tic = Glo_Path & "TICKETS\TIC_" & Mid(Cond_Total_Sql, Nres, (Posfin - Nres)) & ".PDF"
                        If Existe_fic(Fic_tic, False) Then
                            Abre_Fichero(Fic_tic, "", False, "")
                            Exit Sub
                        End If
                    End If
                End If
            End If

        Else

            ' AACFRM actions run first, then ACLFRM actions, both before the row values are copied
            ' into the controls.
            Dim Formulario_Acciones As String
            Formulario_Acciones = Cadena(Fila_Frm(0)("AACFRM"))
            If Formulario_Acciones <> "" Then
                Depura("     #### PROCESA ACCIONES ACTUALIZAR LA LISTA AACFRM ####", False)
                Procesa_Acciones(Formulario_Acciones)
            End If
            Formulario_Acciones = Cadena(Fila_Frm(0)("ACLFRM"))
            If Formulario_Acciones <> "" Then
                Depura("     #### PROCESA ACCIONES AL CAMBIAR DE LINEA EN LA LISTA ACLFRM ####", False)
                Procesa_Acciones(Formulario_Acciones)
            End If
            Tb_Consulta()
            ' Row values are copied on a single-tab screen, during actions, or on M-PAR with texts
            ' on tab 1, unless the screen is being activated on tab 0. On activation with no tabs,
            ' they are copied during Aceptar.
            If (Activando_Pantalla = False Or Tab_Act() > 0) And (Tabs < 2 Or Procesando_Acciones Or (Textos_En_Pestaña1 And Pantalla = "M-PAR")) Then
                Copy_Dt_Mk(True, False)
            ElseIf Activando_Pantalla And Aceptando And Tabs = 0 Then
                Copy_Dt_Mk(True, False)
            End If
            ' The first tab is selected again unless actions are running and the result has just
            ' one row.
            If Not Tabs = 0 And (Not Procesando_Acciones Or ListaDs.Tables(0).Rows.Count > 1) Then
                Tab.SelectedIndex = 0
            End If
            ' No_Listafocus skips the list focus once and is then cleared.
            If No_Listafocus = False Then
                Texto("LISCTR").Focus()
                If Lista.CurrentRowIndex > -1 Then
                    Lista.Select(Lista.CurrentRowIndex)
                End If
            Else
                No_Listafocus = False
            End If
            If Lista.CurrentRowIndex > -1 Then
                Lista.Select(Lista.CurrentRowIndex)
                Ultimo_Txt = ""
            End If
            Aceptando = False
        End If
    End Sub

    ''' <summary>
    ''' Leaves the current mode, which is modify, insert, search or plain view, and restores the
    ''' screen. Cancelando stays True until the end, except on the path with nothing to cancel.
    ''' </summary>
    Private Sub Cancelar()
        Depura("      Cancelar en pantalla : " & Pantalla, False)
        Cancelando = True
        Documento_Avisado = ""
        Ha_Enfocado_Txt_En_Acciones = False
        Dim I As Short

        ' Every column caption is passed back through Set_Campos_Mod with False.
        For I = 0 To Campos.Columns.Count - 1
            Campos.Columns(I).Caption = Set_Campos_Mod(Campos.Columns(I).Caption, False, Campos.Columns(I).ColumnName)
        Next

        If Buscando Then
            Mk_Normal()
            Buscando = False
            Imprimiendo = False
        End If

        ' Modify mode saves the grids, reloads the row into the controls and restores the grids.
        ' Insert mode clears the screen instead.
        If Es_Modi Then
            Graba_Grids("")
            Copy_Dt_Mk(True, False)
            Tb_Consulta()
            Es_Modi = False
            Mk_Enabled(False)
            Restaura_Grids()
            Registro()
            Fas_Bot(IBot("HER-GRA")) = 1
        ElseIf Es_Alta Then
            Scr_Init(True, False)
            Tb_Normal()
            Es_Alta = False
            Mk_Enabled(False)
            Select_Actual = ""
            Restaura_Grids()
            Fas_Bot(IBot("HER-GRA")) = 1
        ElseIf Not Existe_Boton("HER-CAN") Then
            MsgBox("Aviso : No existe el botón cancelar", MsgBoxStyle.SystemModal)
        ElseIf Boton("HER-CAN").Enabled Then
            Scr_Init(True, False)
            Tb_Normal()
            Mk_Enabled(False)
            Select_Actual = ""
        Else
            Cancelando = False
            Exit Sub
        End If
        ' A message marked "<< AVISO >>" is kept.
        If InStr(Msg2.Text, "<< AVISO >>") = 0 Then
            Normal_Msg2()
            Msg2.Text = ""
        End If
        Ultimo_Txt_Clickeado = ""
        ' No_CambiaTab is forced True only while the default focus is set, and its previous value
        ' is then restored.
        Dim No_CambiaTab00 As Boolean = No_CambiaTab
        No_CambiaTab = True
        Enfoque_Defecto(False, "")
        No_CambiaTab = No_CambiaTab00
        Cancelando = False
    End Sub

    Private Sub Enfoca_Lista()

        ' Grd numbers tabs from 1. The main list takes focus on tab 1 or when there are no tabs;
        ' otherwise the grid mapped to the tab through Grid_Tab and Gi takes focus.
        Dim Grd As Short = Tab_Act() + 1
        If (Grd = 1 Or Tabs = 0) And Hay_Lista Then
            Texto("LISCTR").Focus()
        Else
            If Not Nada(Grid_Tab(Grd), False) Then
                Texto("LISCTR_" & Grid(Gi(Grid_Tab(Grd))).Nombre).Focus()
                If Grid(Gi(Grid_Tab(Grd))).CurrentRowIndex > -1 Then
                    Grid(Gi(Grid_Tab(Grd))).Select(Grid(Gi(Grid_Tab(Grd))).CurrentRowIndex)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each move clears Datos_ok and is bracketed by Rarena and Rnormal. Positions are shown from
    ''' 1, so index 0 of 20 rows reads "1 DE 20".
    ''' </summary>
    Private Sub MoveFirst()

        Rarena()
        Datos_ok = False
        If Lista.CurrentRowIndex <> -1 Then
            Lista.UnSelect(Lista.CurrentRowIndex)
        End If
        Lista.CurrentRowIndex = 0
        Lista.Select(Lista.CurrentRowIndex)
        Normal_Msg2()
        Msg2.Text = Fic & " PRIMER REGISTRO " & CStr(Lista.CurrentRowIndex + 1) & " DE " & CStr(ListaDs.Tables(0).Rows.Count)
        Enfoca_Lista()
        Rnormal()

    End Sub

    Private Sub MovePrevious()

        Rarena()
        ' At row 0 only the first-record message is shown, and the row is not moved.
        If Lista.CurrentRowIndex = 0 Then
            Normal_Msg2()
            Msg2.Text = Fic & " PRIMER REGISTRO " & CStr(Lista.CurrentRowIndex + 1) & " DE " & CStr(ListaDs.Tables(0).Rows.Count)
        Else
            If InStr(Msg2.Text, "<< AVISO >>") = 0 Then
                Normal_Msg2()
                Msg2.Text = ""
            End If

            Datos_ok = False

            If Lista.CurrentRowIndex > 0 Then
                Lista.CurrentRowIndex -= 1
                Lista.Select(Lista.CurrentRowIndex)
                If ListaDs.Tables(0).Rows.Count = 0 Then
                    Msg2.Text = Fic & " NO HAY REGISTROS SELECCIONADOS"
                Else
                    Msg2.Text = Fic & " REGISTRO " & CStr(Lista.CurrentRowIndex + 1) & " DE " & CStr(ListaDs.Tables(0).Rows.Count)
                End If

            End If
        End If
        Enfoca_Lista()
        Rnormal()

    End Sub

    Private Sub MoveNext()

        Rarena()

        ' On the last row the row is not moved. With no rows, index -1 equals Count-1 and the
        ' message reads "0 DE 0".
        If Lista.CurrentRowIndex = ListaDs.Tables(0).Rows.Count - 1 Then
            Normal_Msg2()
            Msg2.Text = Fic & " ÚLTIMO REGISTRO " & CStr(Lista.CurrentRowIndex + 1) & " DE " & CStr(ListaDs.Tables(0).Rows.Count)
        Else
            If InStr(Msg2.Text, "<< AVISO >>") = 0 Then
                Normal_Msg2()
            End If

            Datos_ok = False

            Lista.CurrentRowIndex += 1
            Lista.Select(Lista.CurrentRowIndex)
            If ListaDs.Tables(0).Rows.Count = 0 Then
                Msg2.Text = Fic & " NO HAY REGISTROS SELECCIONADOS"
            Else
                Msg2.Text = Fic & " REGISTRO " & CStr(Lista.CurrentRowIndex + 1) & " DE " & CStr(ListaDs.Tables(0).Rows.Count)
            End If
        End If
        Enfoca_Lista()
        Rnormal()
    End Sub

    Private Sub MoveLast()

        Rarena()
        Datos_ok = False

        If Lista.CurrentRowIndex <> -1 Then
            Lista.UnSelect(Lista.CurrentRowIndex)
        End If

        ' With no rows, this sets CurrentRowIndex to -1.
        Lista.CurrentRowIndex = ListaDs.Tables(0).Rows.Count - 1
        Lista.Select(Lista.CurrentRowIndex)
        Normal_Msg2()
        Msg2.Text = Fic & " ÚLTIMO REGISTRO " & CStr(Lista.CurrentRowIndex + 1) & " DE " & CStr(ListaDs.Tables(0).Rows.Count)
        Enfoca_Lista()
        Rnormal()
    End Sub

    ''' <summary>
    ''' Switches the screen into modify mode after company, permission and ownership checks, then
    ''' runs the AIMFRM actions.
    ''' </summary>
    Private Sub Modifica()
        If Empresa("IXNERIO") Then
            If Not Fichado_Inicio() Then
                MsgBox("Usuario " & Glo_Usu & ". Debe fichar inicio jornada. Operación cancelada.")
                Exit Sub
            End If
        End If

        Documento_Avisado = ""
        If Permiso_Solo_Consultas Then
            ' Pantallas_Mod is searched as a substring, so the screen code only has to appear
            ' somewhere inside it.
            If InStr(Pantallas_Mod, Pantalla) = 0 Then
                MsgBox("El usuario " & Glo_Usu & " no tiene activada esta opción", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                Exit Sub
            End If
        End If
        Dim Vfila As DataRow()
        ' Users who are limited to their own documents and are not admins may modify a record only
        ' when USU<Fic> or EMP<Fic>, if present, equals Glo_Usu.
        If Permiso_Solo_Mis_Documentos And Not Glo_EsAdmin Then
            If Existe_Texto("USU" & Fic) Then
                If Not Texto("USU" & Fic).Text = Glo_Usu And Not Texto("USU" & Fic).Text = Glo_Usu Then
                    MsgBox("Sólo puede modificar sus " & Fi2Frm, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                    Exit Sub
                End If
            End If
            If Existe_Texto("EMP" & Fic) Then
                If Not Texto("EMP" & Fic).Text = Glo_Usu And Not Texto("EMP" & Fic).Text = Glo_Usu Then
                    MsgBox("Sólo puede modificar sus " & Fi2Frm, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                    Exit Sub
                End If
            End If

        End If
        Tb_Modifica()
        No_Enfoque = False
        No_Enfoque1 = False


        Es_Modi = True
        Mk_Enabled(True)
        Campos_Grid_Disable(0, False, True)

        If Tabs > 1 Then
            ' And binds before Or here. Tab 0 moves to tab 1 unless actions are running, or unless
            ' Textos_En_Pestaña1 is set and the screen is M-PAR or starts with U-PES-FAB.
            If Tab.SelectedIndex = 0 And Procesando_Acciones = False And (Textos_En_Pestaña1 = False Or Pantalla <> "M-PAR" And Mid(Pantalla, 1, 9) <> "U-PES-FAB") Then
                Tab.SelectedIndex = 1
            End If
        End If

        ' With Cancela_Bot set, Cancelar runs at once, and because Es_Modi is already True it
        ' takes its modify branch.
        If Cancela_Bot Then
            Cancelar()
            Exit Sub
        End If
        ' No_CambiaTab stays True through the actions and the focus setup, and is cleared on exit.
        No_CambiaTab = True
        Ha_Enfocado_Txt_En_Acciones = False
        Dim Formulario_Acciones As String = Cadena(Fila_Frm(0)("AIMFRM"))
        If Formulario_Acciones <> "" Then
            Depura("     #### PROCESA ACCIONES AL INICIO DE LAS MODIFICACIONES AIMFRM ####", False)
            Procesa_Acciones(Formulario_Acciones)

        End If
        ' Default focus is used only when the actions did not focus a text box. A grid on the
        ' current tab starts line editing unless Grid_Insert is set, and its first field is
        ' activated.
        If Not Ha_Enfocado_Txt_En_Acciones Then
            Enfoque_Defecto(False, "")
            If Tabs > 0 AndAlso Grid_Tab(Tab_Act() + 1) <> "" Then
                If Not Grid_Insert(Gi(Grid_Tab(Tab_Act() + 1))) Then
                    Edita_linea(Gi(Grid_Tab(Tab_Act() + 1)))
                End If
                Activa_Primer_Campo_Grid(Gi(Grid_Tab(Tab_Act() + 1)))
            End If
        End If
        No_CambiaTab = False
    End Sub

End Class
