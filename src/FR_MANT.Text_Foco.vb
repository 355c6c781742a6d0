' Focus handling for the form's MiTextbox controls: gaining focus recolours the box, writes key
' hints to Msg1 and a position or warning to Msg2, selects its text and runs its entry actions,
' while losing focus recolours it, checks for a duplicate key on a new record, runs its exit
' actions, starts a wildcard search or linked lookup and then validates the value. Boxes named
' LISCTR stand in for the main list, and boxes named LISCTR_ plus a suffix stand in for a grid
' found through Gi. Form-level flags such as Buscando, Es_Alta, Existiendo_Clave and
' Procesando_Txt_Acd_Nombre carry state between the handlers. The grid text handlers mark a grid
' as modified and reselect text after arrow keys.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Drawing

Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form
#Disable Warning IDE1006 ' Estilos de nombres
#Enable Warning IDE1006 ' Estilos de nombres
#Disable Warning IDE1006 ' Estilos de nombres
#Enable Warning IDE1006 ' Estilos de nombres
    Private Sub Text_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim T As MiTextbox, Alfa As String

        T = sender
        ' A pending redirect is served once: when the box named in Si_Va_A gains focus, focus is
        ' sent on to Debe_Ir_A and the redirect is cleared, but the rest of this handler still
        ' runs for the box that raised the event.
        If Debe_Ir_A <> "" And T.Nombre = Si_Va_A Then
            No_Enfoque = True
            No_Enfoque1 = True
            Texto(Debe_Ir_A).Focus()
            Debe_Ir_A = ""
        End If
        Color_Texto(T, True)
        If T.ReadOnly And Existe_Boton("HER-MOD") Then
            Alfa = Boton("HER-MOD").Enabled
        End If

        ' Names that begin with LISCTR are list proxies. Mid(Nombre, 8, 10) takes up to 10
        ' characters from the 8th, so "LISCTR_DPC" gives the Gi key "DPC".
        If Microsoft.VisualBasic.Mid(T.Nombre, 1, 6) = "LISCTR" Then
            Permite_ActivaTab_Teclado = True
            If T.Nombre = "LISCTR" Then
                Ultima_Lista = "LISTA"
                If Enviable Then
                    If Not Es_Alta And Not Es_Modi Then
                        Msg1.Text = "F12 o Enter para seleccionar o dobleclick en indicador"
                    Else
                        Msg1.Text = "F12 o Enter para guardar y enviar"
                    End If
                Else
                    If Invidente Then
                        Msg1.Text = "Teclas cursor. 1,2,3..Cambia pestaña"
                    Else
                        Msg1.Text = "### Lista ### Teclas cursor. 1,2,3..Cambia pestaña"
                        ' Positions are shown 1-based, so row index 2 in a 10-row list reads
                        ' "REGISTRO 3 de 10", and index 0 reads "PRIMER REGISTRO 1 de 10".
                        If Lista.CurrentRowIndex = 0 Then
                            Msg2.Text = Fic & " PRIMER REGISTRO " & Lista.CurrentRowIndex + 1 & " de " & ListaDs.Tables(0).Rows.Count
                        Else
                            If ListaDs.Tables(0).Rows.Count = 0 Then
                                Msg2.Text = Fic & " NO HAY REGISTROS SELECCIONADOS"
                            Else
                                Msg2.Text = Fic & " REGISTRO " & Lista.CurrentRowIndex + 1 & " de " & ListaDs.Tables(0).Rows.Count
                            End If
                        End If
                    End If
                End If
                ' Palette colours 501 and 503 mark the selection while the list has focus, and
                ' Text_LostFocus puts back white on blue.
                Lista.TableStyles(0).SelectionForeColor = MiColor("501")
                Lista.TableStyles(0).SelectionBackColor = MiColor("503")
            Else
                If Invidente Then
                    Msg1.Text = "LISTA " & T.Nombre
                Else
                    ' The edit keys Intro, B and A are offered only when Grid_Modificable allows
                    ' changes to this grid.
                    If Grid_Modificable(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))) Then
                        Msg1.Text = "### " & Microsoft.VisualBasic.Mid(T.Nombre, 8, 10) & " ### : Teclas cursor, Intro(modificar), B(borrar), A(añadir)"
                    Else
                        Msg1.Text = "### " & Microsoft.VisualBasic.Mid(T.Nombre, 8, 10) & " ### : Teclas cursor"
                    End If
                    ' The grid dataset must exist, hold a table and belong to a visible grid
                    ' before its row count is read.
                    If GridDs(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))) IsNot Nothing AndAlso
                               GridDs(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).Tables.Count > 0 AndAlso Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).Visible Then
                        If GridDs(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).Tables(0).Rows.Count = 0 Then
                            Msg2.Text = "### " & Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).Nombre & " ### No hay líneas"
                        Else
                            ' An existing "debe existir en" message is kept and not replaced by
                            ' the position. Otherwise row index 0 of 4 lines reads "Línea 1 de 4".
                            If InStr(Msg2.Text, " debe existir en : ") = 0 Then
                                Msg2.Text = "### " & Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).Nombre & " ### Línea " & Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).CurrentRowIndex + 1 & " de " & GridDs(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).Tables(0).Rows.Count
                            End If
                        End If
                    End If
                End If
                Registro_Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10)))

                ' Ultima_Lista keeps the name of the last list proxy that had focus, either
                ' "LISTA" or the full LISCTR_ name.
                Ultima_Lista = T.Nombre
                Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionForeColor = MiColor("501")
                ' On the four U-ETI-CPC screens, the DPC grid keeps a fixed white-on-blue
                ' selection and does not use the palette.
                If (Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2" Or Pantalla = "U-ETI-CPC3" Or Pantalla = "U-ETI-CPC4") And T.Nombre = "LISCTR_DPC" Then
                    Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionBackColor = Color.Blue
                    Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionForeColor = Color.White
                Else
                    Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionBackColor = MiColor("503")
                End If
            End If
            ' List proxies clear Ultimo_Txt, so they are never recorded as the last text box.
            Ultimo_Txt = ""
        Else
            ' Only editable boxes turn keyboard tab activation off, and read-only boxes leave the
            ' flag as it was.
            If Not T.ReadOnly Then
                Permite_ActivaTab_Teclado = False
            End If
            If T.Lis <> "" AndAlso T.ReadOnly Then
                Registro_Grid(Gi.Item(T.Lis))
            End If
            If T.Lis <> "" Then
                Grid(Gi.Item(T.Lis)).TableStyles(0).SelectionForeColor = MiColor("501")
                Grid(Gi.Item(T.Lis)).TableStyles(0).SelectionBackColor = MiColor("503")
            End If
            ' The TAC-TEC screen does not record itself. For other screens, the box's text is
            ' copied into the TEXTO box of the form held in Glo_PantaTacTec, and if that form has
            ' no TEXTO box the index is reset to 0 so later focus events skip it.
            If Pantalla <> "TAC-TEC" Then
                Ultimo_Txt = T.Nombre
                If Mid(Pantalla, 1, 5) <> "U-CFG" Then
                    Glo_TextoOriginal = Ultimo_Txt
                    If Glo_PantaTacTec > 0 Then
                        If Forms(Glo_PantaTacTec).Panta.Existe_Texto("TEXTO") Then
                            Forms(Glo_PantaTacTec).Panta.Texto("TEXTO").Text = T.Text
                        Else
                            Glo_PantaTacTec = 0
                        End If
                    End If
                End If
            End If
            ' In design mode, ordinary boxes (not list proxies and not ENL_ fields) are handed to
            ' the designer under the name "TXT" plus the box name.
            If Glo_Diseño AndAlso Microsoft.VisualBasic.Mid(T.Nombre, 1, 6) <> "LISCTR" And Microsoft.VisualBasic.Mid(Ultimo_Txt, 1, 4) <> "ENL_" Then
                DiseñoFrm.Activa_Objeto(Pantalla, IdPantalla, "TXT" & sender.NOMBRE, sender, Tamx, Tamy, EstFrm)
            End If
            ' Moving from a grid field to a field outside any grid saves the grids, unless a new
            ' grid line is being created.
            If Not Creando_Nueva_linea And T.Lis = "" And Estaba_En_Campo_Grid Then
                Estaba_En_Campo_Grid = False
                Graba_Grids("")
            End If
            If Pantalla <> "TAC-TEC" Then
                ' Single-line boxes get all their text selected, except on U-CALC where the caret
                ' goes to the start. Multiline boxes put the caret at the end, and AppendText("")
                ' scrolls to it.
                If Not T.Multiline Then
                    If Pantalla = "U-CALC" Then
                        T.Select(0, 0)
                    Else
                        T.Select(0, Len(T.Text))
                    End If
                Else
                    If Pantalla <> "U-CFG-WEB" Then
                        T.Select(Len(T.Text), 0)
                        T.AppendText("")
                    End If
                End If
            End If
            ' A header duplicate-key message ("ya existente" with no "Línea") is left in place. In
            ' that case the help text, the entry actions and the activity timestamp are all
            ' skipped.
            If Not (InStr(Msg2.Text, "ya existente") > 0 And InStr(Msg2.Text, "Línea") = 0) Then
                If Buscando And T.Con <> "" Then
                    If Invidente Then
                        Msg1.Text = Microsoft.VisualBasic.RTrim(T.Txt) & ". Utilice > < : para buscar"
                    Else
                        Msg1.Text = "(" & Microsoft.VisualBasic.RTrim(T.Nombre) & ") Utilice > < : para buscar"
                    End If
                Else
                    If Invidente Then
                        Msg1.Text = T.Txt
                    Else
                        ' A non-empty Wi1 means the field supports search, and fields of type "A"
                        ' also advertise the * wildcard.
                        If T.Wi1 <> "" Then
                            If T.Tip = "A" Then
                                Msg1.Text = "(" & Microsoft.VisualBasic.RTrim(T.Nombre) & ") " & T.Txt & " Use * > < : para buscar"
                            Else
                                Msg1.Text = "(" & Microsoft.VisualBasic.RTrim(T.Nombre) & ") " & T.Txt & " Use > < : para buscar"
                            End If
                        Else
                            Msg1.Text = "(" & Microsoft.VisualBasic.RTrim(T.Nombre) & ") " & T.Txt
                        End If
                    End If
                End If
                ' F4 is advertised when a button exists named "ABRE-" plus the first three letters
                ' of the box name, or "ABR" plus the full name. For example, CLI_COD checks
                ' "ABRE-CLI" and then "ABRCLI_COD".
                If Existe_Boton("ABRE-" & Microsoft.VisualBasic.Mid(T.Nombre, 1, 3)) Then
                    Msg1.Text = Microsoft.VisualBasic.RTrim(Msg1.Text) & " (F4 Buscar)"
                Else
                    If Existe_Boton("ABR" & T.Nombre) = True Then
                        Msg1.Text = Microsoft.VisualBasic.RTrim(Msg1.Text) & " (F4 Buscar)"
                    End If
                End If
                If Existe_Boton("CONS-" & Microsoft.VisualBasic.Mid(T.Nombre, 1, 3)) Then
                    Msg1.Text = Microsoft.VisualBasic.RTrim(Msg1.Text) & " (May+F4 Abrir)"
                End If
                ' The finished hint is stored in Mensaje_Ayuda, and iMensaje_Ayuda is set to 1.
                Mensaje_Ayuda = Msg1.Text
                iMensaje_Ayuda = 1
                If Not Buscando Then
                    Dim Sql As String
                    ' Aca holds the box's entry action script. It runs through Procesa_Acciones
                    ' only outside search mode, and it is logged only in development builds when
                    ' Depura_Fic is on.
                    Sql = T.Aca
                    If Sql <> "" Then
                        If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                            Depura("     PROCESA ACCIONES " & T.Nombre & ".ACATXT: " & Sql)
                        End If
                        Procesa_Acciones(Sql)
                    End If
                End If
                Last_Hora_Actividad = DateTime.Now
            End If

        End If
    End Sub
    Private Sub Text_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' While a modal screen is opening, losing focus does nothing at all.
        If Abriendo_Pantalla_Modal Then
        Else
            Dim Ord As String, T As MiTextbox
            T = sender

            ' On U-USU-PAS, focus cannot leave an empty USU box because it is refocused at once.
            If Pantalla = "U-USU-PAS" AndAlso T.Nombre = "USU" AndAlso T.Text = "" Then
                T.Focus()
                Exit Sub
            End If
            Ultimo_Txt_Clickeado = ""
            OverWriteMode = False

            ' Procesando_Txt_Acd_Nombre guards against re-entry. While this box's exit actions are
            ' running and move focus, a nested LostFocus for the same box skips everything except
            ' the list-proxy recolouring.
            If Procesando_Txt_Acd_Nombre <> T.Nombre Then
                Texto_Tecleado = ""
                Color_Texto(T, False)
                ' The duplicate check runs only on a new record, in an editable box that is the
                ' last key field, holds text and has not already been flagged. Existiendo_Clave
                ' then blocks repeated checks, and the "ya existente" text is what Text_GotFocus
                ' looks for to keep the warning.
                If Not Buscando AndAlso Not T.ReadOnly And
                                Ultimo_Campo_Clave = T.Nombre And
                                T.Text <> "" And Es_Alta AndAlso
                                Not Existiendo_Clave Then
                    If Existe_Clave() Then
                        Existiendo_Clave = True
                        Resalta_Msg2()
                        Msg2.Text = "*** " & Fi1Frm & " " & Clave_Txt_Textos() & " ya existente ***"
                    Else
                        Normal_Msg2()
                        Msg2.Text = ""
                    End If
                End If
                If Not Buscando And Not Habilitando_Aceptar Then
                    Dim Cumple_Condic As Boolean
                    Ord = T.Acd
                    If Ord <> "" Then
                        ' The flags are raised only while Procesa_Acciones runs Acd. Afterwards
                        ' Cancela_Bot is cleared unless a button cancellation is still in
                        ' progress.
                        Procesando_Txt_Acd = True
                        Procesando_Txt_Acd_Nombre = T.Nombre

                        If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                            Depura("     PROCESA ACCIONES " & T.Nombre & ".ACDTXTlostfoc : " & Ord)
                        End If

                        Procesa_Acciones(Ord)
                        Procesando_Txt_Acd_Nombre = ""
                        Procesando_Txt_Acd = False
                        If Cancela_Bot Then
                            If Not Cancelando_Boton Then
                                Cancela_Bot = False
                            End If
                        End If
                    End If
                    ' A wildcard search starts when the user typed into this box and its text
                    ' passes wilcard. A box not typed into must also have Wi1, En1 and En2 all
                    ' filled in.
                    Cumple_Condic = False
                    If Last_Texto_Tecleado = T.Nombre Then
                        If wilcard(T.Text) Then
                            Cumple_Condic = True
                        End If
                    Else
                        If Not Nada(T.Wi1) And
                                          Not Nada(T.En1) And
                                          Not Nada(T.En2) Then
                            If wilcard(T.Text) Then
                                Cumple_Condic = True
                            End If
                        End If
                    End If
                    If Cumple_Condic Then
                        If Cumple_Wi1(T.Wi1, Ord) Then
                            ' Loc_Acciones is filled from the translated Wi2 before the button
                            ' named by Ord is clicked. Both exits skip validation, and every box
                            ' except C_MODCPC is also emptied.
                            Loc_Acciones = Traduce_Campos(T.Wi2, False)
                            Boton_Click(Boton(Ord), e)
                            If T.Nombre <> "C_MODCPC" Then
                                T.Text = ""
                                Exit Sub
                            End If
                            Exit Sub
                        End If
                    Else
                        ' The En1 link runs Haz_Enlazas unless one of two things holds: a one-shot
                        ' No_Hagas_Enlaza suppression is pending, or this box opened the current
                        ' screen, in which case that mark is consumed. If another screen is
                        ' opening, validation is skipped.
                        If T.En1 <> "" Then
                            If No_Hagas_Enlaza Then
                                No_Hagas_Enlaza = False
                            Else
                                If Not Pantalla_Abierta_Por = T.Nombre Then
                                    Haz_Enlazas(sender, False, False)
                                Else
                                    Pantalla_Abierta_Por = ""
                                End If
                                If Abriendo_Otra Then Exit Sub
                            End If
                        End If
                    End If
                    ' Edita_Texto runs before Valor_Ok, so validation sees the edited text, and
                    ' read-only boxes are never validated.
                    Edita_Texto(sender)
                    If Not T.ReadOnly And Not Valor_Ok(sender, Ord, IdPantalla) Then
                        ' A failed value in a header or grid key field sets Existiendo_Clave. The
                        ' warning repeats the text of Ord, and the comparison keeps the same
                        ' warning from being highlighted again.
                        If Not Cancela_Accion Then
                            If T.Lis = "" Then
                                If T.Nombre = Ultimo_Campo_Clave Then
                                    Existiendo_Clave = True
                                End If
                            Else
                                If T.Nombre = Ultimo_Campo_Clave_Grid(Gi.Item(T.Lis)) Then
                                    Existiendo_Clave = True
                                End If
                            End If
                            If Ord <> "" And Msg2.Text <> "<< AVISO >>: " & Ord Then
                                Resalta_Msg2()
                                Msg2.Text = "<< AVISO >>: " & Ord
                            End If
                        End If
                    Else
                        ' A warning is cleared only when it mentions this box's name and no
                        ' duplicate key is flagged, so warnings belonging to other fields stay.
                        If Not Existiendo_Clave AndAlso InStr(Msg2.Text, "<< AVISO >>") > 0 AndAlso InStr(Msg2.Text, T.Nombre) > 0 Then
                            Normal_Msg2()
                            Msg2.Text = ""
                        End If
                    End If
                End If
                ' List proxies get back their unfocused selection colours, white on blue, or black
                ' on white on a PDA.
                If Microsoft.VisualBasic.Mid(T.Nombre, 1, 6) = "LISCTR" Then
                    If T.Nombre = "LISCTR" Then
                        Lista.TableStyles(0).SelectionForeColor = Color.White
                        Lista.TableStyles(0).SelectionBackColor = Color.Blue
                        Glo_TextoOriginal = "LISCTR"
                    Else
                        If Glo_Pda Then
                            Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionForeColor = Color.Black
                            Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionBackColor = Color.White
                        Else
                            Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionForeColor = Color.White
                            Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10))).TableStyles(0).SelectionBackColor = Color.Blue
                        End If
                        Registro_Grid(Gi.Item(Microsoft.VisualBasic.Mid(T.Nombre, 8, 10)))
                    End If
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Colours are taken from form settings, with per-field overrides. In search mode, editable
    ''' boxes use palette codes 508/509 when focused and 510/511 when not, and read-only boxes use
    ''' black on white. Outside search mode, Cle applies only when Col is set, and Cof applies
    ''' whether or not the box has focus. Read-only boxes lose TabStop, except for Invidente users,
    ''' where it is left unchanged.
    ''' </summary>
    Private Sub Color_Texto(ByVal Txt As MiTextbox, ByVal Enfocado As Boolean)
        If Microsoft.VisualBasic.Mid(Txt.Nombre, 1, 6) = "LISCTR" Then Exit Sub
        If Txt.ReadOnly Then
            If Not Invidente Then
                Txt.TabStop = False
            End If
        Else
            Txt.TabStop = True
        End If

        If Buscando Then
            If Txt.ReadOnly Then
                Txt.ForeColor = Color.Black
                Txt.BackColor = Color.White
            Else
                If Enfocado Then
                    Txt.ForeColor = MiColor("508")
                    Txt.BackColor = MiColor("509")
                Else
                    Txt.ForeColor = MiColor("510")
                    Txt.BackColor = MiColor("511")
                End If
            End If
        Else
            If Txt.ReadOnly Then
                If Txt.Cld = "" Then
                    Txt.ForeColor = MiColor(ColorL_Disable, "TEXTO " & Txt.Nombre, Pantalla)
                Else
                    Txt.ForeColor = MiColor(Txt.Cld, "TEXTO " & Txt.Nombre, Pantalla)
                End If
                If Txt.Cfd = "" Then
                    Txt.BackColor = MiColor(ColorF_Disable, "TEXTO " & Txt.Nombre, Pantalla)
                Else
                    Txt.BackColor = MiColor(Txt.Cfd, "TEXTO " & Txt.Nombre, Pantalla)
                End If
            Else
                If Txt.Col = "" Then
                    If Enfocado Then
                        Txt.ForeColor = Color.Black
                    Else
                        Txt.ForeColor = MiColor(ColorL_Enable, "TEXTO " & Txt.Nombre, Pantalla)
                    End If
                Else
                    If Enfocado Then
                        Txt.ForeColor = MiColor(Txt.Cle, "TEXTO " & Txt.Nombre, Pantalla)
                    Else
                        Txt.ForeColor = MiColor(Txt.Col, "TEXTO " & Txt.Nombre, Pantalla)
                    End If
                End If
                If Txt.Cof = "" Then
                    If Enfocado Then
                        Txt.BackColor = MiColor("805")
                    Else
                        Txt.BackColor = MiColor(ColorF_Enable, "TEXTO " & Txt.Nombre, Pantalla)
                    End If
                Else
                    Txt.BackColor = MiColor(Txt.Cof, "TEXTO " & Txt.Nombre, Pantalla)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' A grid can be modified when it is enabled and either a record is being added or modified, or
    ''' the screen has no main list. For example, an enabled grid with Es_Alta and Es_Modi false and
    ''' Hay_Lista true gives False.
    ''' </summary>
    Private Function Grid_Modificable(ByVal Grid_Num As Short) As Boolean
        If Me.Grid(Grid_Num).Enabled And (Es_Alta Or Es_Modi) Then
            Grid_Modificable = True
        Else
            If Me.Grid(Grid_Num).Enabled And Not Hay_Lista Then
                Grid_Modificable = True
            Else
                Grid_Modificable = False
            End If
        End If
    End Function
    Private Sub GridText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim T As MiTextbox, Grid_Num As Short
        T = sender
        ' Text changes that happen while grids are loading, while change tracking is off or during
        ' a search do not mark the grid or the line as modified. Text_TextChanged still runs in
        ' every case.
        If Not Deshabilita_Cambio_Grid And Not Desactiva_TextChange And Not Buscando Then
            Grid_Num = Gi.Item(T.Lis)
            Grid_Modif(Grid_Num) = True
            Modificando_Linea = True
        End If
        Text_TextChanged(sender, e)
    End Sub
    Private Sub GridText_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim Txt As MiTextbox
        Txt = sender
        ' KeyValue 40 and 38 are the Down and Up arrow keys, so after moving between rows a
        ' single-line grid cell has all its text selected again.
        If e.KeyValue = 40 Or e.KeyValue = 38 Then
            If Not Txt.Multiline Then
                Txt.SelectionStart = 0
                Txt.SelectionLength = Len(Txt.Text)
            End If
        End If
    End Sub
End Class
