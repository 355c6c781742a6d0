' Handles keys and focus for the text boxes that edit grid lines on FR_MANT, and for the grids
' themselves. KeyDown sorts each key into a move to another field on the same line (Mueve) or a
' move to another line (Mueve_Campos). A line move first applies the text, runs the box's Acd
' actions and links, then saves or cancels the current detail line. LostFocus runs the same
' per-field actions, wildcard search, duplicate-key check and validation, and sets
' Estaba_En_Campo_Grid so a later Grid_Click or Grid_GotFocus calls Graba_Grids once. The handlers
' coordinate through form-level flags such as Buscando, Abriendo_Otra, No_Enfoque and
' Procesando_Txt_Acd_Nombre, which are set and read in a fixed order.
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Math
Imports System.data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports Meltavia.Comun_Publico
Imports Microsoft.Office.Interop
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports Gma.BarcodeNet.Codec
Imports Gma.QrCodeNet.Encoding
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Private Sub GridText_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        Dim Ins As Boolean, Enfoca As Boolean, MiGrid As MiTextbox, MiGridS As MiTextbox
        Dim Mueve As Int16, Mueve_Campos As Int16, MiCamNom As String, MiCamNom1 As String, MiCur As Int16, NR As Int16
        Dim MiCam As MiTextbox, NuevoCampo As MiTextbox, mCampo As String, Tbx As MiTextbox
        Dim Tbx_A As MiTextbox, Cod As Int32, Tbx_M() As MiTextbox, Numr As Int16
        Dim Campos() As String
        Dim Cancela_Campo_Clave_Vacio As Boolean
        Dim Campos_3() As String, Intent As Int16
        Dim OK_lin As Boolean, Abr_Apunt As String
        MiGrid = DirectCast(sender, MiTextbox)
        Cancela_Campo_Clave_Vacio = False
        Intent = 0
        ' Punto_Coma reflects only the latest key: it is True for the keypad decimal key and reset
        ' by every other key.
        If e.KeyValue = Keys.Decimal Then
            Punto_Coma = True

        Else
            Punto_Coma = False

        End If

        ' Shifts the typed-field tracker. Last_Texto_Tecleado takes the field typed in before this
        ' key, or this field when there was none. Texto_Tecleado stays empty until the end of the
        ' non-moving branch marks this field as typed in.
        Last_Texto_Tecleado = Texto_Tecleado
        If Last_Texto_Tecleado = "" Then
            Last_Texto_Tecleado = MiGrid.Nombre
        End If
        Last_Hora_Actividad = Date.Now
        Texto_Tecleado = ""

        Mueve = 0
        Mueve_Campos = 0
        OK_lin = True

        ' MiCur is the grid index found in Gi under the box's Lis. Grid_Modif, Grid_Insert,
        ' Linea_ok and Campos_Grid below all use this same index.
        MiCur = CType(Gi.Item(MiGrid.Lis), Int16)

        ' Left moves back only when the whole text is selected, so otherwise it still moves the
        ' caret. Enter and Tab ask for the next field (Mueve = 1), Down and Up ask for another
        ' line (Mueve_Campos = ±1), and Right does nothing here.
        Select Case e.KeyValue
            Case Keys.Left
                If MiGrid.SelectionLength = Len(MiGrid.Text) Then
                    Ha_Enfocado_Txt_En_Txt_Acd = False
                    Mueve = -1
                End If
            Case Keys.Enter
                Ha_Enfocado_Txt_En_Txt_Acd = False
                ' In boxes whose Name starts with "DESD", a "#" in the text sends the key to the
                ' letter-search function and stops, so no move happens.
                If Mid(MiGrid.Name, 1, 4) = "DESD" Then
                    If InStr(MiGrid.Text, "#") > 0 Then
                        Procesa_Funcion("(FUN-BUSCA-LETR=" & MiGrid.Nombre & "|#)")
                        Exit Sub
                    End If
                End If
                ' When Ace contains FUN-BAJARINTRO= and the line is not being inserted, Enter or
                ' Tab becomes a Down key press, which comes back through this handler as a line
                ' change.
                If InStr(MiGrid.Ace, "FUN-BAJARINTRO=") > 0 Then
                    If Grid_Insert(CInt(Gi.Item(MiGrid.Lis))) = False Then
                        SendKeys.Send("{DOWN}")
                        Exit Sub
                    End If
                End If
                Mueve = 1
                No_Enfoque1 = False
                No_Enfoque = False
            Case Keys.Tab
                Ha_Enfocado_Txt_En_Txt_Acd = False
                If Mid(MiGrid.Name, 1, 4) = "DESD" Then
                    If InStr(MiGrid.Text, "#") > 0 Then
                        Procesa_Funcion("(FUN-BUSCA-LETR=" & MiGrid.Nombre & "|#)")
                        Exit Sub
                    End If
                End If
                If InStr(MiGrid.Ace, "FUN-BAJARINTRO=") > 0 Then
                    If Grid_Insert(CInt(Gi.Item(MiGrid.Lis))) = False Then
                        SendKeys.Send("{DOWN}")
                        Exit Sub
                    End If
                End If
                Mueve = 1
                No_Enfoque1 = False
                No_Enfoque = False
            Case Keys.Down
                Mueve_Campos = 1
                ' With the LINAUT field set to "S", No_Canceles spares an incomplete line from
                ' cancellation on the Down move below. Up always clears the flag.
                If TextoText("LINAUT") = "S" Then
                    No_Canceles = True
                End If
            Case Keys.Up
                Mueve_Campos = -1
                No_Canceles = False
            Case Keys.Right
        End Select

        Dim Salia_Cancela_Accion As Boolean
        Salia_Cancela_Accion = False

        ' Enter or Tab on the grid's last field turns into a move to the next line.
        ' Salia_Cancela_Accion remembers this so that, if no new line gets inserted, focus goes to
        ' the list control at Sale.
        If MiGrid.Multiline = False And Buscando = False And MiGrid.Nombre = Ultimo_Campo_Grid(MiCur) And Mueve = 1 Then
            Mueve = 0
            Mueve_Campos = 1
            Salia_Cancela_Accion = True
        End If

        ' A key that moves nothing records this field in Ultimo_Txt, except for F10 and F1.
        If Mueve = 0 And Mueve_Campos = 0 Then
            If e.KeyData.ToString <> "F10" And e.KeyData.ToString <> "F1" Then
                Ultimo_Txt = MiGrid.Nombre
            End If
        End If

        ' Multiline boxes never navigate, because Enter and the arrows belong to their text.
        If Mueve <> 0 Or Mueve_Campos <> 0 Then
            If MiGrid.Multiline Then
                Mueve = 0
                Mueve_Campos = 0
            End If
        End If

        Dim iEsc_Fich As Boolean
        If Mueve_Campos <> 0 Then
            Texto_Tecleado = ""

            ' While the text is applied, Deshabilita_Cambio_Grid is held True.
            ' Procesando_Txt_Acd_Nombre makes this box's LostFocus return at once, so Acd actions
            ' that move focus don't run them a second time.
            If Grid_Modif(MiCur) Then
                Deshabilita_Cambio_Grid = True
                Edita_Texto(DirectCast(sender, MiTextbox))
                Deshabilita_Cambio_Grid = False
                If MiGrid.Acd <> "" Then
                    Procesando_Txt_Acd = True
                    Procesando_Txt_Acd_Nombre = MiGrid.Nombre
                    If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                        Depura("     PROCESA ACCIONES " & MiGrid.Nombre & ".ACDTXTkeydown : " & MiGrid.Acd, False)
                    End If

                    Procesa_Acciones(MiGrid.Acd)
                    Procesando_Txt_Acd_Nombre = ""
                    Procesando_Txt_Acd = False
                End If
                If MiGrid.En1 <> "" Then
                    Haz_Enlazas(DirectCast(sender, MiTextbox), False, False)
                    If Abriendo_Otra = True Then
                        Exit Sub
                    End If
                End If
                iEsc_Fich = True
                ' On M-CRC, for two company codes, a line that is not yet valid runs the grid's
                ' Aag actions. When they run, Graba_Detalle is told not to write (iEsc_Fich =
                ' False), and a raised Cancela_Accion is cleared.
                If Pantalla = "M-CRC" Then
                    If Empresa("GALNONOR") Or Empresa("GALVITIX") Then
                        If Linea_ok(MiCur) = False Then
                            If Grid_Insert(MiCur) = True Then
                                Nueva_Linea = True
                            Else
                                Nueva_Linea = False
                            End If
                            Abr_Apunt = Grid(MiCur).Aag
                            If Abr_Apunt <> "" Then
                                Procesa_Acciones(Abr_Apunt)
                                iEsc_Fich = False
                                If Cancela_Accion = True Then
                                    Cancela_Accion = False
                                End If
                            End If
                        End If
                    End If
                End If

                ' A valid line is saved. If saving fails, a line being inserted is cancelled, an
                ' existing one is left as it is, and either way the move stops. An invalid line is
                ' cancelled, except for one company code with user "2", or when No_Canceles is
                ' set. In that case the flag is used up and the move still stops.
                If Linea_ok(MiCur) Then
                    If Graba_Detalle(MiCur, True, iEsc_Fich) = False Then
                        If Grid_Insert(MiCur) Then
                            Cancela_Detalle(MiCur, "GRIDTEXT_KEYDOWN")
                            Exit Sub
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    If No_Canceles = False Then
                        If Empresa("VELVIBEX") Then
                            If Glo_Usu = "2" Then
                                Exit Sub
                            End If
                        End If
                        Cancela_Detalle(MiCur, "GRIDTEXT_KEYDOWN")
                        Exit Sub
                    Else
                        No_Canceles = False
                        Exit Sub
                    End If
                End If
            Else
                ' An unmodified line has nothing to save, so only the message area is reset.
                Normal_Msg2()
                Msg2.Text = ""
            End If
            ' Ha_Sido_Cancela_Gr is a one-shot flag: it is used up here and stops the move.
            If Ha_Sido_Cancela_Gr = True Then
                Ha_Sido_Cancela_Gr = False
                Exit Sub
            End If
            ' Mueve_Detalle moves MiCur by Mueve_Campos and reports through Ins whether a new line
            ' is needed. Inserting clears Salia_Cancela_Accion, so the list-control focus at Sale
            ' is skipped. Otherwise focus comes back to this box, unless an action has already
            ' focused another one.
            Mueve_Detalle(MiCur, Mueve_Campos, Ins)
            If Ins Then
                Salia_Cancela_Accion = False
                Inserta_Linea(MiCur)
            Else
                If Ha_Enfocado_Txt_En_Acciones = False Then
                    MiGrid.Focus()
                    Color_Texto(MiGrid, True)
                Else
                    Ha_Enfocado_Txt_En_Acciones = False
                End If
            End If

            ' Aca actions run after every completed line change, once the insert or refocus is
            ' done.
            Abr_Apunt = MiGrid.Aca
            If Abr_Apunt <> "" Then
                If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                    Depura("     PROCESA ACCIONES " & MiGrid.Nombre & ".ACATXT: " & Abr_Apunt, False)
                End If
                Procesa_Acciones(Abr_Apunt)
            End If
        Else
            ' Any other key marks this field as typed in, except Shift and F1–F24. The next key
            ' and LostFocus read this through Last_Texto_Tecleado.
            If e.KeyValue = Keys.ShiftKey Or (e.KeyValue >= Keys.F1 And e.KeyValue <= Keys.F24) Then
                Texto_Tecleado = ""
            Else
                Texto_Tecleado = MiGrid.Nombre
            End If
        End If
        If Abriendo_Otra Then
            Exit Sub
        End If

        ' Wildcard search on leaving a field. It applies when this field was the one typed in, or
        ' when Nada returns False for Wi1, En1 and En2. When a search is triggered, the form takes
        ' focus and navigation stops.
        If Buscando = False Then
            If Mueve <> 0 Or Mueve_Campos <> 0 Then
                Dim Encuentra As Boolean
                Encuentra = False
                If MiGrid.Nombre = Last_Texto_Tecleado Then
                    If wilcard(MiGrid.Text) Then
                        If Cumple_Wi1(MiGrid.Wi1, "") Then
                            Encuentra = True
                        End If
                    ElseIf Existe_Boton(MiGrid.Wi1) And MiGrid.Wi1 <> "" Then
                        If Ins = False Then
                            Campos = Get_Campos(Boton(MiGrid.Wi1).Cam)
                            If UBound(Campos) = 2 And Campos(1) <> MiGrid.Nombre Then
                                If Existe_Texto(Campos(1)) Then
                                    If ((TextoText(Campos(1)) = "" And Texto(Campos(1)).Tip = "A") Or (Valor(TextoText(Campos(1))) = 0 And Texto(Campos(1)).Tip = "N")) And MiGrid.Text <> "" Then
                                        MiGrid.Text = "*" & MiGrid.Text & "*"
                                        Encuentra = True
                                    End If
                                End If
                            End If
                        End If

                    End If
                ElseIf Nada(MiGrid.Wi1, False) = False And Nada(MiGrid.En1, False) = False And Nada(MiGrid.En2, False) = False Then
                    If wilcard(MiGrid.Text) Then
                        If Cumple_Wi1(MiGrid.Wi1, "") Then
                            Encuentra = True
                        End If
                    End If
                End If
                If Encuentra Then
                    Me.Focus()
                    Exit Sub
                End If
            End If
        End If
        ' Searching, F10, F5 and any navigation key jump to Sigue. Only an ordinary key reaches
        ' the code that opens a new line and sets Grid_Modif.
        If Buscando = False Then
            If e.KeyValue = Keys.F10 Then GoTo Sigue
            If e.KeyValue = Keys.F5 Then GoTo Sigue
        Else
            GoTo Sigue
        End If
        If Deshabilita_Cambio_Grid = True Then
            GoTo Sigue
        End If
        If Mueve <> 0 Or Mueve_Campos <> 0 Then GoTo Sigue ' correccion para que no se quede enfocada en ultima línea , si hay campo no editable  en grid y vamos entrando campos con "enter"
        ' The first key on a line that is neither inserted nor modified runs Condicion_Grid, which
        ' may ask for a new line through Ins. The line is then marked modified, so later keys skip
        ' this.
        If Grid_Insert(MiCur) = False And Grid_Modif(MiCur) = False Then
            MiCamNom = "" : Campos_3 = New String(0) {}
            Condicion_Grid(MiCur, True, Ins, MiCamNom, Campos_3)
            If Ins Then
                Salia_Cancela_Accion = False
                Inserta_Linea(MiCur)
            End If
        End If
        Grid_Modif(MiCur) = True
Sigue:
        ' From Sigue on, only field moves continue. The No_Enfoque flags and line changes go to
        ' Sale.
        If No_Enfoque = True Then GoTo Sale
        If No_Enfoque1 = True Then GoTo Sale
        If Mueve = 0 Then GoTo Sale
        mCampo = MiGrid.Nombre
        'campos_no_editables
        NR = CType(Campos_Grid(MiCur).Columns.IndexOf(mCampo), Int16)
' Each pass steps NR through the Campos_Grid columns by Mueve and wraps around. With 5 columns, +1
' from index 4 gives 0, and -1 from 0 gives 4. Abriendo_Otra, or a focus set during actions, ends
' the loop.
saltita:
        If Abriendo_Otra Then Exit Sub
        If Ha_Enfocado_Txt_En_Txt_Acd Then
            Ha_Enfocado_Txt_En_Txt_Acd = False
            Exit Sub
        End If

        NR += Mueve
        If NR < 0 Then NR = CType(Campos_Grid(MiCur).Columns.Count - 1, Int16)
        If NR > Campos_Grid(MiCur).Columns.Count - 1 Then NR = 0
        NuevoCampo = Texto(Campos_Grid(MiCur).Columns(NR).ColumnName)

        ' Sig (forward) or Ant (backward) overrides the next field, but only when that box is
        ' visible, editable and single-line. NR is then reset to its column so later steps start
        ' from there.
        If Mueve > 0 Then
            If MiGrid.Sig <> "" Then
                Tbx_A = Texto(MiGrid.Sig)
                If Tbx_A.Visible = True And Tbx_A.ReadOnly = False And Tbx_A.Multiline = False Then
                    NuevoCampo = Tbx_A
                    NR = CType(Campos_Grid(MiCur).Columns.IndexOf(NuevoCampo.Nombre), Int16)
                End If
            End If
        Else
            If MiGrid.Ant <> "" Then
                Tbx_A = Texto(MiGrid.Ant)
                If Tbx_A.Visible = True And Tbx_A.ReadOnly = False And Tbx_A.Multiline = False Then
                    NuevoCampo = Tbx_A
                    NR = CType(Campos_Grid(MiCur).Columns.IndexOf(NuevoCampo.Nombre), Int16)
                End If
            End If
        End If

        ' A forward move onto a read-only last column focuses it and sends Down, which carries on
        ' as a line change.
        If NuevoCampo.ReadOnly Then
            If NuevoCampo.Nombre = Ultimo_Campo_Grid(MiCur) And Mueve = 1 Then
                NuevoCampo.Focus()
                SendKeys.Send("{DOWN}")
                Exit Sub
            End If
        End If

        If NuevoCampo.Visible Then
            If NuevoCampo.ReadOnly = False Then
                If NuevoCampo.Multiline = False Then
                    ' With tabs, Campos_Tab gives a 1-based tab for the column's Caption. It is
                    ' turned into a 0-based index, floored at 0, and that page is selected before
                    ' focusing.
                    If Tabs > 0 Then
                        Numr = CType(Campos_Tab(Campos_Grid(MiCur).Columns(NR).Caption) - 1, Int16)
                        If Numr < 0 Then Numr = 0
                        If Tab_Act() <> Numr Then
                            Tab.SelectedIndex = Numr
                        End If
                    End If
                    ' A successful Focus ends the handler. Otherwise Abriendo_Otra and the
                    ' No_Enfoque flags may stop it, with No_Enfoque1 used up here. If none do, the
                    ' next column is tried.
                    If NuevoCampo.ReadOnly = False AndAlso NuevoCampo.Focus Then
                        Exit Sub
                    Else
                        If Abriendo_Otra Then
                            Exit Sub
                        End If
                        If No_Enfoque Then
                            Exit Sub
                        End If
                        If No_Enfoque1 Then
                            No_Enfoque1 = False
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
        ' Intent caps the retries at 2001 passes, so a line with no focusable field ends instead
        ' of looping forever.
        Intent += 1
        If Intent <= 2000 Then GoTo saltita
        Exit Sub
' Salia_Cancela_Accion still True means Enter or Tab on the last field led to a line change that
' inserted no line. Focus then goes to the list's LISCTR_ control.
Sale:

        If Salia_Cancela_Accion AndAlso MiGrid.Lis <> "" Then
            Texto("LISCTR_" & MiGrid.Lis).Focus()
        End If
    End Sub

    ''' <summary>
    ''' Cogiendo_Foco_De holds the box's nombre only while Text_GotFocus and the line checks run,
    ''' and is cleared at the end.
    ''' </summary>
    Private Sub GridText_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        Cogiendo_Foco_De = sender.nombre
        Text_GotFocus(sender, e)

        ' Checks run only outside first load, tab changes and searches, and only for an enabled
        ' grid whose Ins is not "X".
        If Primera_Carga = False And Cambiando_de_Tab = False And Buscando = False And Grid(CInt(Gi.Item(sender.LIS))).Enabled And Grid(CInt(Gi.Item(sender.LIS))).Ins <> "X" Then
            ' If the grid's dataset has no tables, one company code on M-OPE tries to reload it.
            ' If there are still no tables, no line can be inserted, so the user is warned and
            ' focus goes back to the default field.
            If GridDs(CInt(Gi.Item(sender.LIS))).Tables.Count = 0 Then
                If Empresa("BRANORIX") And Pantalla = "M-OPE" Then
                    Actualiza_Grid(CType(Gi.Item(sender.LIS), Int16), False, "", True)
                End If
            End If
            If GridDs(CInt(Gi.Item(sender.LIS))).Tables.Count = 0 Then

                Enfoque_Defecto(False, "")
                MsgBox("AVISO: Lista " & Grid(CInt(Gi.Item(sender.LIS))).Nombre & ". Definición incorrecta de datos. No puede insertar línea", MsgBoxStyle.SystemModal)
                Enfoque_Defecto(False, "")
                Exit Sub
            End If
            'En el GOTFOCUS siempre COMPRUEBO clave vacia!!!!!!!
            If Clave_Grid_Vacia(CType(Gi.Item(sender.LIS), Int16)) Then

                If Grabando_Datos = False Then
                    If Activando_Primer_Campo_Grid = False Then
                        If Pantalla <> "M-EDIF" And Pantalla <> "C-LISTA" Then
                            If Clv.Tables.IndexOf(sender.LIS) <> -1 Then
                                Inserta_Linea(CType(Gi.Item(sender.LIS), Int16))
                            End If
                        End If

                    End If

                End If
            End If
        End If
        Cogiendo_Foco_De = ""

    End Sub

    ''' <summary>
    ''' Returns at once while this box's own Acd actions are running, so focus moves they cause
    ''' don't run them again.
    ''' </summary>
    Private Sub GridText_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim MiTb As MiTextbox, MiGi As Int16, Per_Alta As Boolean, Per_Modi As Boolean, Abr_Apunt As String
        MiTb = DirectCast(sender, MiTextbox)
        If Procesando_Txt_Acd_Nombre = MiTb.Nombre Then
            Return
        End If
        OverWriteMode = False
        ' Estaba_En_Campo_Grid is set for every list except DF3 on U-PES-FAB, so the next grid
        ' click or grid focus saves the grids.
        If Pantalla = "U-PES-FAB" And MiTb.Lis = "DF3" Then
            'special pantalla trucada
        Else
            Estaba_En_Campo_Grid = True
        End If

        ' A zero index is logged as a missing list when debugging is on, and processing continues.
        MiGi = CType(Gi.Item(MiTb.Lis), Int16)
        If MiGi = 0 Then
            If Comun_Publico.Depuracion Then
                Depura("AVISO: La lista " & MiTb.Lis & " no existe", False)
            End If
        End If
        Color_Texto(MiTb, False)

        Msg1.Text = ""
        Mensaje_Ayuda = ""
        iMensaje_Ayuda = 0
        ' During a search or Habilitando_Aceptar, only the selection colours are restored.
        If Buscando = True Then
            GoTo Colores_Grid
        End If
        If Habilitando_Aceptar Then
            GoTo Colores_Grid
        End If

        Abr_Apunt = MiTb.Acd
        If Abr_Apunt <> "" Then
            Procesando_Txt_Acd = True
            Procesando_Txt_Acd_Nombre = MiTb.Nombre
            If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                Depura("     PROCESA ACCIONES " & MiTb.Nombre & ".ACDTXTlostfoc : " & Abr_Apunt, False)
            End If

            Procesa_Acciones(Abr_Apunt)
            Procesando_Txt_Acd_Nombre = ""
            Procesando_Txt_Acd = False
        End If

        Dim bEs_wilcard As String
        bEs_wilcard = False
        ' Uses the same wildcard conditions as KeyDown. When Cumple_Wi1 accepts, Wi2 is translated
        ' into Loc_Acciones and the button looked up with Abr_Apunt is clicked. The text is then
        ' cleared and the rest of the handler is skipped.
        If Last_Texto_Tecleado = MiTb.Nombre Then
            If wilcard(MiTb.Text) Then
                bEs_wilcard = True
            End If
        ElseIf Nada(MiTb.Wi1, False) = False And Nada(MiTb.En1, False) = False And Nada(MiTb.En2, False) = False Then
            If wilcard(MiTb.Text) Then
                bEs_wilcard = True
            End If
        End If
        If bEs_wilcard Then

            If Cumple_Wi1(MiTb.Wi1, Abr_Apunt) Then
                Loc_Acciones = Traduce_Campos(MiTb.Wi2, False)
                Boton_Click(Boton(Abr_Apunt), e)
                MiTb.Text = ""
                Exit Sub
            End If

        Else
            If MiTb.En1 <> "" Then

                Haz_Enlazas(DirectCast(sender, MiTextbox), False, False)
                If Abriendo_Otra = True Then
                    Exit Sub
                End If
            End If

        End If

        ' On the last key field, a non-empty editable value whose key already exists keeps focus
        ' and shows the duplicate-line message, unless Disablando is set.
        If Ultimo_Campo_Clave_Grid(MiGi) = MiTb.Nombre And MiTb.Text <> "" And MiTb.ReadOnly = False Then
            If Existe_Clave_Grid(MiGi) Then
                If Disablando = False Then
                    MiTb.Focus()
                    Resalta_Msg2()
                    Msg2.Text = "*** Línea " & Clave_Txt_Grid_Textos(MiGi) & " ya existente ***"
                    Exit Sub
                End If
            End If
        End If

        Deshabilita_Cambio_Grid = True
        Edita_Texto(DirectCast(sender, MiTextbox))
        Deshabilita_Cambio_Grid = False

        ' When validation fails on a line being modified or inserted, focus stays only if the text
        ' is non-empty and the first field is not being activated. The message comes from
        ' Abr_Apunt after Valor_Ok, and the colour restore is skipped.
        If Valor_Ok(DirectCast(sender, MiTextbox), Abr_Apunt, IdPantalla) = False Then
            If Grid_Modif(MiGi) = True Or Grid_Insert(MiGi) Then
                If ((MiTb.Text <> "") And Activando_Primer_Campo_Grid = False) Then MiTb.Focus()
                If Abr_Apunt <> "" Then
                    Resalta_Msg2()
                    Msg2.Text = "<< AVISO >>: " & Abr_Apunt
                End If
                Exit Sub
            End If
        End If

' Selection colours are black on white when Glo_Pda is set and white on blue otherwise, applied to
' TableStyles(0).
Colores_Grid:
        If Glo_Pda Then
            Grid(CInt(Gi.Item(MiTb.Lis))).TableStyles(0).SelectionForeColor = Color.Black
            Grid(CInt(Gi.Item(MiTb.Lis))).TableStyles(0).SelectionBackColor = Color.White
        Else
            Grid(CInt(Gi.Item(MiTb.Lis))).TableStyles(0).SelectionForeColor = Color.White
            Grid(CInt(Gi.Item(MiTb.Lis))).TableStyles(0).SelectionBackColor = Color.Blue
        End If

    End Sub

    ''' <summary>
    ''' On a sendable screen outside add and edit mode, and not an "S-" screen, a double-click sets
    ''' Saliendo and clicks HER-ENV. The grid's Ado actions then run either way.
    ''' </summary>
    Private Sub Grid_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim MiGrid As MiDataGrid
        Dim Abr_Apunt As String

        MiGrid = DirectCast(sender, MiDataGrid)
        If Enviable = True And Es_Alta = False And Es_Modi = False Then
            If Mid(Pantalla, 1, 2) <> "S-" Then
                Saliendo = True
                Boton("HER-ENV").PerformClick()
            End If
        End If
        Abr_Apunt = MiGrid.Ado

        If Abr_Apunt <> "" Then
            Procesa_Acciones(Abr_Apunt)
        End If

    End Sub


    ''' <summary>
    ''' Except on U-BALPC screens, the grid doesn't keep focus. Edits pending from a grid field are
    ''' saved once, unless a new line is being created. Focus then moves to the list's LISCTR_
    ''' control, or on TPV-TAC for DAC to that screen's default text.
    ''' </summary>
    Private Sub Grid_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
        If Mid(Pantalla, 1, 7) <> "U-BALPC" Then
            Permite_ActivaTab_Teclado = True

            If Creando_Nueva_linea = False Then
                If Estaba_En_Campo_Grid Then
                    Estaba_En_Campo_Grid = False
                    Graba_Grids("")
                End If
            End If
            If Pantalla = "TPV-TAC" And sender.NOMBRE = "DAC" Then
                Procesa_Funcion("FUN-ENFOCA-TXT=!P-TACDEFTXT")
                Exit Sub
            End If
            Texto("LISCTR_" & sender.NOMBRE).Focus()
        End If
    End Sub
    ''' <summary>
    ''' Saves pending grid-field edits the same way as Grid_GotFocus. It then refocuses the last
    ''' typed field when that field belongs to this grid and is editable. Otherwise it forwards
    ''' focus as Grid_GotFocus does.
    ''' </summary>
    Private Sub Grid_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim MiGrd As MiDataGrid, Lis As Int16, Enfocado As Boolean
        MiGrd = CType(sender, MiDataGrid)
        Lis = CType(Gi.Item(MiGrd.Nombre), Int16)
        If Estaba_En_Campo_Grid Then
            Estaba_En_Campo_Grid = False
            Graba_Grids("")
        End If
        Enfocado = False
        If Existe_Texto(Last_Texto_Tecleado) Then
            If Texto(Last_Texto_Tecleado).Lis = MiGrd.Nombre And Texto(Last_Texto_Tecleado).ReadOnly = False Then
                Texto(Last_Texto_Tecleado).Focus()
                Enfocado = True
            End If
        End If
        If Enfocado = False Then
            If Pantalla = "TPV-TAC" And sender.NOMBRE = "DAC" Then
                Procesa_Funcion("FUN-ENFOCA-TXT=!P-TACDEFTXT")
                Exit Sub
            End If
            Texto("LISCTR_" & sender.NOMBRE).Focus()
        End If
    End Sub
End Class
