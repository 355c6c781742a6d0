' Handles keyboard, click, double-click and read-only events for the form's MiTextbox controls.
' Text_KeyDown turns a key into a step direction and then runs up to four stages in order: paging
' through the record list or a detail grid for LISCTR controls, running `!TECLA` functions from
' the box's Ace, an automatic search or Edita_Texto call when leaving the box, and a walk over the
' Campos columns to find the next box to focus. Focus moves can be redirected by the Sig and Ant
' properties, by tab-page rules and by shared flags such as No_Enfoque, No_Enfoque1,
' Cancela_Accion and Existiendo_Clave. Those flags may change while actions run, so the walk
' rechecks them on each pass. Ultimo_Txt and Ultimo_Txt_Clickeado record the last box left by a
' navigation key and the last box clicked or focused; the click and read-only handlers read these
' values.
Imports Gma.QrCodeNet.Encoding
Imports System.Drawing.Imaging
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports Meltavia.My
Imports Meltavia.FR_LPRO

Partial Public Class FR_MANT
    'REPOSITORIO 
    Private Ultimo_Txt As String

    Private Sub Text_KeyDown(sender As Object, e As KeyEventArgs)
        Dim Inserta As Boolean = False
        Dim Paso, J, NTab, Vueltas, NGrid As Short
        Dim Txt_Dest, Sig_Txt As MiTextbox
        Dim Acciones, Tecla As String
        Dim Buscado, Hay_Editable As Boolean
        Dim T As MiTextbox = CType(sender, MiTextbox)
        Dim Partes_Ace(), Campos_Bot() As String
        Dim Fila As Integer

        Vueltas = 0
        ' Keys value 110 is the numeric keypad decimal key. Punto_Coma is recomputed on every
        ' keystroke, so it only reflects the current key.
        If e.KeyValue = 110 Then
            Punto_Coma = True
        Else
            Punto_Coma = False
        End If
        ' A box whose name starts with LISCTR_ (a detail grid) skips this step; the main LISCTR
        ' list does not. Last_Texto_Tecleado falls back to this box when nothing was typed since
        ' the previous key, and the search stage later uses it to decide whether this box was the
        ' one being typed in.
        If Mid(T.Nombre, 1, 7) <> "LISCTR_" Then
            Last_Texto_Tecleado = Texto_Tecleado
            If Last_Texto_Tecleado = "" Then
                Last_Texto_Tecleado = T.Nombre
            End If
            Last_Hora_Actividad = Now
            Texto_Tecleado = ""
        End If
        ' Paso is the direction of travel through the fields: -1 back, 1 forward, 0 stay in the
        ' box.
        Paso = 0
        Tecla = ""
        Select Case e.KeyValue
            Case 37
                ' Left arrow only steps back when the whole text is selected, so it moves the
                ' caret normally otherwise. An empty box has 0 = 0, so Left always steps back from
                ' it.
                If T.SelectionLength = Len(T.Text) Then
                    Ha_Enfocado_Txt_En_Txt_Acd = False
                    Paso = -1
                End If
            Case 13
                ' Enter on CANTIDAD in the TPV-TAC screen is swallowed after the activity
                ' bookkeeping above has already run.
                If Pantalla = "TPV-TAC" And T.Nombre = "CANTIDAD" Then
                    Exit Sub
                End If
                Tecla = "INTRO"
                Ha_Enfocado_Txt_En_Txt_Acd = False
                Paso = 1
                No_Enfoque1 = False
                No_Enfoque = False
            Case 40
                Tecla = "BAJAR"
                Paso = 1
            Case 38
                Tecla = "SUBIR"
                Paso = -1
            Case 39
        End Select
        ' Any key that does not move focus clears this flag, so it only survives between
        ' consecutive navigation keys.
        If Paso = 0 And Ha_Enfocado_Txt_En_Txt_Acd Then
            Ha_Enfocado_Txt_En_Txt_Acd = False
        End If

        ' The exact name LISCTR is the main record list (Lista); a longer LISCTR name is a detail
        ' grid whose number follows the prefix.
        If Mid(T.Nombre, 1, 6) = "LISCTR" Then
            If T.Nombre = "LISCTR" Then
                If Not Lista.Enabled Then
                    Exit Sub
                End If
                If e.KeyValue = 34 Then
                    ' Page Down jumps by the visible row count minus two, keeping two rows of
                    ' context. For example, row 10 with 20 visible rows goes to 28, or to the last
                    ' row if 28 is past the end.
                    Fila = Lista.CurrentRowIndex + Lista.VisibleRowCount - 2
                    If Fila > ListaDs.Tables(0).Rows.Count - 1 Then
                        MoveLast()
                    Else
                        Lista.CurrentRowIndex = Fila
                    End If
                    Registro_Msg2()
                    Exit Sub
                End If
                If e.KeyValue = 33 Then
                    Fila = Lista.CurrentRowIndex - Lista.VisibleRowCount + 2
                    If Fila < 0 Then
                        MoveFirst()
                    Else
                        Lista.CurrentRowIndex = Fila
                    End If
                    Registro_Msg2()
                    Exit Sub
                End If
                If e.KeyValue = 35 Then
                    MoveLast()
                    Exit Sub
                End If
                If e.KeyValue = 36 Then
                    MoveFirst()
                    Exit Sub
                End If
                ' Enter on the list presses the enabled HER-ENV button when Enviable is set.
                ' Saliendo is raised first so the Enter handling below does not also run.
                If Tecla = "INTRO" AndAlso Existe_Boton("HER-ENV") AndAlso Boton("HER-ENV").Enabled AndAlso Enviable Then
                    Saliendo = True
                    Boton("HER-ENV").PerformClick()
                    Exit Sub
                End If
                ' Enter or Right arrow first consumes any pending TACTEC key flags. Otherwise it
                ' moves from tab 0 to tab 1 on forms that have tabs.
                If (Tecla = "INTRO" Or e.KeyValue = 39) And Not Saliendo Then
                    If Comun_Publico.Glo_PulsandoTeclaTACTEC Or Comun_Publico.Glo_AbriendoPantaPorTeclaTACTEC Then
                        Comun_Publico.Glo_PulsandoTeclaTACTEC = False
                        Comun_Publico.Glo_AbriendoPantaPorTeclaTACTEC = False
                        Exit Sub
                    End If
                    If Tabs > 0 AndAlso Tab_Act() = 0 Then
                        Tab.SelectedIndex = 1
                        Tab.Focus()
                    End If
                    Exit Sub
                End If
                If Tecla = "INTRO" And Not Saliendo Then
                    Exit Sub
                End If
                If Tecla = "BAJAR" Then
                    MoveNext()
                    Exit Sub
                End If
                If Tecla = "SUBIR" Then
                    MovePrevious()
                    Exit Sub
                End If
            Else
                ' The text after the seven-character prefix is converted with Gi to the grid index
                ' used for Grid and GridDs.
                NGrid = CShort(Gi(Mid(T.Nombre, 8, 10)))
                If e.KeyValue = 34 Then
                    ' Same paging arithmetic as the main list, but it uses the detail move
                    ' routines and does not call Registro_Msg2.
                    Fila = Grid(NGrid).CurrentRowIndex + Grid(NGrid).VisibleRowCount - 2
                    If Fila > GridDs(NGrid).Tables(0).Rows.Count - 1 Then
                        MoveLast_Detalle(NGrid, False)
                        Exit Sub
                    End If
                    Grid(NGrid).CurrentRowIndex = Fila
                    Exit Sub
                End If
                If e.KeyValue = 33 Then
                    Fila = Grid(NGrid).CurrentRowIndex - Grid(NGrid).VisibleRowCount + 2
                    If Fila < 0 Then
                        MoveFirst_Detalle(NGrid, False)
                        Exit Sub
                    End If
                    Grid(NGrid).CurrentRowIndex = Fila
                    Exit Sub
                End If
                If e.KeyValue = 35 Then
                    MoveLast_Detalle(NGrid, False)
                    Exit Sub
                End If
                If e.KeyValue = 36 Then
                    MoveFirst_Detalle(NGrid, False)
                    Exit Sub
                End If
                If Tecla = "INTRO" Then
                    If Existe_Boton("HER-ENV") AndAlso Boton("HER-ENV").Enabled AndAlso Enviable Then
                        Hay_Editable = False
                        ' On the C-LISTA screen, Enter only sends when no enabled, writable,
                        ' non-list box exists in MTxt. This keeps Enter from submitting while
                        ' there are fields to fill.
                        If Pantalla = "C-LISTA" Then
                            For J = 0 To UBound(MTxt) - 1
                                If Mid(MTxt(J).Nombre, 1, 6) <> "LISCTR" And MTxt(J).Enabled And Not MTxt(J).ReadOnly Then
                                    Hay_Editable = True
                                End If
                            Next
                        End If
                        If Not Hay_Editable Then
                            Saliendo = True
                            Boton("HER-ENV").PerformClick()
                            Exit Sub
                        End If
                    End If
                    ' Otherwise Enter enters the grid at its first field. When a HER-GRA button
                    ' exists, this only happens while that button is enabled.
                    If Existe_Boton("HER-GRA") Then
                        If Boton("HER-GRA").Enabled Then
                            Activa_Primer_Campo_Grid(NGrid)
                        End If
                    Else
                        Activa_Primer_Campo_Grid(NGrid)
                    End If
                    Exit Sub
                End If
                ' Left arrow enters the grid at its last field when HER-GRA is enabled and that
                ' field exists. Without a HER-GRA button it enters at the first field instead.
                If e.KeyValue = 37 Then
                    If Existe_Boton("HER-GRA") Then
                        If Boton("HER-GRA").Enabled AndAlso Existe_Texto(Ultimo_Campo_Grid(NGrid)) Then
                            Texto(Ultimo_Campo_Grid(NGrid)).Focus()
                            Ultimo_Txt_Clickeado = Ultimo_Campo_Grid(NGrid)
                        End If
                    Else
                        Activa_Primer_Campo_Grid(NGrid)
                    End If
                    Exit Sub
                End If
                ' The row move reports through Inserta whether a new line is needed. Inserta
                ' starts False, so a line is added only when Mueve_Detalle sets it.
                If Tecla = "BAJAR" Then
                    Mueve_Detalle(NGrid, 1, Inserta)
                    If Inserta Then
                        Inserta_Linea(NGrid)
                    End If
                    Exit Sub
                End If
                If Tecla = "SUBIR" Then
                    Mueve_Detalle(NGrid, -1, Inserta)
                    If Inserta Then
                        Inserta_Linea(NGrid)
                    End If
                    Exit Sub
                End If
                ' Keys values 66 and 65 are the letters B and A: B removes the current grid line
                ' and A inserts one.
                If e.KeyValue = 66 Then
                    Bajas_Grid_Linea(Grid(NGrid).Nombre, False)
                    Exit Sub
                End If
                If e.KeyValue = 65 Then
                    Inserta_Linea(NGrid)
                    Exit Sub
                End If
            End If
        End If

        ' Each Ace part from index 1 onward that contains `!TECLA` has the placeholder replaced by
        ' INTRO, BAJAR, SUBIR, or an empty string for other keys, and is then run through
        ' Procesa_Funcion.
        If T.Ace <> "" AndAlso InStr(T.Ace, "!TECLA") > 0 Then
            Partes_Ace = Comun_Publico.Get_Partes(T.Ace)
            For J = 1 To UBound(Partes_Ace)
                If InStr(Partes_Ace(J), "!TECLA") > 0 Then
                    Partes_Ace(J) = Replace(Partes_Ace(J), "!TECLA", Tecla)
                    Procesa_Funcion(Partes_Ace(J))
                End If
            Next
        End If

        If Paso <> 0 Then
            Ultimo_Txt = T.Nombre
            ' Multiline boxes never move focus, so Enter and the arrows edit their text.
            If T.Multiline Then
                Paso = 0
            ElseIf Comun_Publico.Empresa("FABRICADEMO") Then
                If Pantalla = "U-STO-TABT" And T.Nombre = "CODART" And Tecla <> "INTRO" Then
                    If InStr(T.Text, "]C1") > 0 Then
                        T.Text = Replace(T.Text, "]C1", "+C1")
                    End If
                    Paso = 0
                End If
                If Pantalla = "U-PED-PREP" And T.Nombre = "CODDPC" And Tecla <> "INTRO" Then
                    Paso = 0
                    If InStr(T.Text, "]C1") > 0 Then
                        T.Text = Replace(T.Text, "]C1", "+C1")
                    End If
                End If
                If Pantalla = "M-ART" And T.Nombre = "EANART" And Tecla <> "INTRO" Then
                    Paso = 0
                    If InStr(T.Text, "]C1") > 0 Then
                        T.Text = Replace(T.Text, "]C1", "+C1")
                    End If
                End If
            End If
        End If

        If Paso = 0 Then
            ' And binds tighter than Or, so this reads as Shift (16) or F1 to F24 (112 to 135).
            ' Those keys clear the typed-field marker; any other non-moving key marks this box as
            ' typed in.
            If e.KeyValue = 16 Or e.KeyValue >= 112 And e.KeyValue <= 135 Then
                Texto_Tecleado = ""
            Else
                Texto_Tecleado = T.Nombre
            End If
        End If

        If Not Buscando AndAlso Paso <> 0 Then
            Buscado = False
            ' Leaving the box that was typed in last runs a search for wildcard text through
            ' Cumple_Wi1. Otherwise, when Wi1 names a button, the button's Cam may wrap the text
            ' in asterisks.
            If T.Nombre = Last_Texto_Tecleado Then
                If Comun_Publico.wilcard(T.Text) Then
                    If Cumple_Wi1(T.Wi1, "") Then
                        Buscado = True
                    End If
                ElseIf Existe_Boton(T.Wi1) And T.Wi1 <> "" Then
                    Campos_Bot = Comun_Publico.Get_Campos(Boton(T.Wi1).Cam)
                    ' The rule needs Get_Campos to return indexes 0 to 2, with index 1 naming
                    ' another existing box. That box must be empty (type A) or zero (type N), this
                    ' text must be non-empty, and En3 must lack NO-ASTERI. For example, "TORN"
                    ' becomes "*TORN*".
                    If UBound(Campos_Bot) = 2 And Campos_Bot(1) <> T.Nombre AndAlso Existe_Texto(Campos_Bot(1)) AndAlso ((TextoText(Campos_Bot(1)) = "" And Texto(Campos_Bot(1)).Tip = "A" Or Comun_Publico.Valor(TextoText(Campos_Bot(1))) = 0 And Texto(Campos_Bot(1)).Tip = "N") And T.Text <> "") AndAlso InStr(T.En3, "NO-ASTERI") = 0 Then
                        T.Text = "*" & T.Text & "*"
                        Buscado = True
                    End If
                End If
            ElseIf Not Comun_Publico.Nada(T.Wi1, False) And Not Comun_Publico.Nada(T.En1, False) And Not Comun_Publico.Nada(T.En2, False) AndAlso Comun_Publico.wilcard(T.Text) Then
                If Cumple_Wi1(T.Wi1, "") Then
                    Buscado = True
                End If
            End If
            If Buscado Then
                ' After a search, focus goes to the form itself and the field walk is skipped.
                Me.Focus()
                Exit Sub
            End If
            Edita_Texto(CType(sender, MiTextbox))
        End If

        ' The walk starts at this box's Campos column and advances by Paso on each pass, wrapping
        ' at both ends. With 5 columns, index 4 plus 1 wraps to 0, and index 0 minus 1 wraps to 4.
        ' Vueltas limits the loop to 2001 passes when no column can take focus.
        If Not (No_Enfoque Or No_Enfoque1 Or Paso = 0) Then
            J = CShort(Campos.Columns.IndexOf(T.Nombre))
            Do
                If Ha_Enfocado_Txt_En_Txt_Acd Then
                    Ha_Enfocado_Txt_En_Txt_Acd = False
                    Exit Sub
                End If
                If No_Enfoque Then
                    Exit Do
                End If
                If No_Enfoque1 Then
                    No_Enfoque1 = False
                    Exit Sub
                End If
                J = J + Paso
                If Campos.Columns.Count = 0 Then
                    Exit Do
                End If
                If J < 0 Then
                    J = CShort(Campos.Columns.Count - 1)
                End If
                If J > Campos.Columns.Count - 1 Then
                    J = 0
                End If
                Txt_Dest = Texto(Campos.Columns(J).ColumnName)
                If Paso > 0 Then
                    ' When Sig names the box itself and no search is running, the box stays: its
                    ' Acd actions run with the Procesando_Txt_Acd flags raised, then its Aca
                    ' actions run, and the text is reselected. Cancela_Bot is cleared after Acd.
                    If T.Sig <> "" Then
                        Sig_Txt = Texto(T.Sig)
                        If Not Buscando And T.Sig = T.Nombre Then
                            Acciones = T.Acd
                            If Acciones <> "" Then
                                Procesando_Txt_Acd = True
                                Procesando_Txt_Acd_Nombre = T.Nombre
                                If (Comun_Publico.Glo_Desarrollo Or Comun_Publico.Glo_DesarrolloBraletro) And Comun_Publico.Depura_Fic Then
                                    Comun_Publico.Depura("     PROCESA ACCIONES " & T.Nombre & ".ACDTXTsig: " & Acciones, False)
                                End If
                                Procesa_Acciones(Acciones)
                                Procesando_Txt_Acd = False
                                Procesando_Txt_Acd_Nombre = ""
                                If Cancela_Bot Then
                                    Cancela_Bot = False
                                End If
                            End If
                            Acciones = T.Aca
                            If Acciones <> "" Then
                                If (Comun_Publico.Glo_Desarrollo Or Comun_Publico.Glo_DesarrolloBraletro) And Comun_Publico.Depura_Fic Then
                                    Comun_Publico.Depura("     PROCESA ACCIONES " & T.Nombre & ".ACATXT: " & Acciones, False)
                                End If
                                Procesa_Acciones(Acciones)
                            End If
                            If Not T.Multiline Then
                                T.SelectionStart = 0
                                T.SelectionLength = Len(T.Text)
                            End If
                        End If
                        ' The Sig target replaces the column order only if it is visible, writable
                        ' and single-line. J is resynced so a failed focus continues the walk from
                        ' there.
                        If (Sig_Txt.VisSN Or Sig_Txt.Visible) And Not Sig_Txt.ReadOnly And Not Sig_Txt.Multiline Then
                            Txt_Dest = Sig_Txt
                            J = CShort(Campos.Columns.IndexOf(Txt_Dest.Nombre))
                        End If
                    End If
                ElseIf T.Ant <> "" Then
                    Sig_Txt = Texto(T.Ant)
                    If Not Buscando And T.Ant = T.Nombre Then
                        Acciones = T.Acd
                        If Acciones <> "" Then
                            Procesando_Txt_Acd = True
                            Procesando_Txt_Acd_Nombre = T.Nombre
                            If (Comun_Publico.Glo_Desarrollo Or Comun_Publico.Glo_DesarrolloBraletro) And Comun_Publico.Depura_Fic Then
                                Comun_Publico.Depura("     PROCESA ACCIONES " & T.Nombre & ".ACDTXTsig: " & Acciones, False)
                            End If
                            Procesa_Acciones(Acciones)
                            Procesando_Txt_Acd = False
                            Procesando_Txt_Acd_Nombre = ""
                            If Cancela_Bot Then
                                Cancela_Bot = False
                            End If
                        End If
                        Acciones = T.Aca
                        If Acciones <> "" Then
                            If (Comun_Publico.Glo_Desarrollo Or Comun_Publico.Glo_DesarrolloBraletro) And Comun_Publico.Depura_Fic Then
                                Comun_Publico.Depura("     PROCESA ACCIONES " & T.Nombre & ".ACATXT: " & Acciones, False)
                            End If
                            Procesa_Acciones(Acciones)
                        End If
                        If Not T.Multiline Then
                            T.SelectionStart = 0
                            T.SelectionLength = Len(T.Text)
                        End If
                    End If
                    If (Sig_Txt.VisSN Or Sig_Txt.Visible) And Not Sig_Txt.ReadOnly And Not Sig_Txt.Multiline Then
                        Txt_Dest = Sig_Txt
                        J = CShort(Campos.Columns.IndexOf(Txt_Dest.Nombre))
                    End If
                End If
                ' A candidate must be a visible, writable, single-line box that is not a list or
                ' grid and has no Lis. Otherwise the loop takes another step.
                If Mid(Txt_Dest.Nombre, 1, 6) <> "LISCTR" And Txt_Dest.Lis = "" And (Txt_Dest.VisSN Or Txt_Dest.Visible) And Not Txt_Dest.ReadOnly And Not Txt_Dest.Multiline Then
                    If Tabs > 0 Then
                        ' Campos_Tab gives a 1-based tab from the column caption, which is made
                        ' 0-based and clamped at 0. Tab 1 is treated as the home of tab-0 fields,
                        ' so tab 1 with NTab 0 causes no switch.
                        NTab = CShort(Comun_Publico.Campos_Tab(Campos.Columns(J).Caption) - 1)
                        If NTab < 0 Then
                            NTab = 0
                        End If
                        If Not No_Enfoque And Not No_Enfoque1 Then
                            If Tab_Act() > 1 And NTab = 0 Then
                                If Txt_Dest.Nombre = "LISCTR" Then
                                    Tab.SelectedIndex = 0
                                Else
                                    Tab.SelectedIndex = 1
                                End If
                            ElseIf Not (Tab_Act() = NTab) And Not (Tab_Act() = 1 And NTab = 0) Then
                                ' Tab_Cambiado_Acciones suppresses exactly one tab switch and is
                                ' then cleared.
                                If Tab_Cambiado_Acciones Then
                                    Tab_Cambiado_Acciones = False
                                Else
                                    Tab.SelectedIndex = NTab
                                End If
                            End If
                        End If
                    End If
                    If No_Enfoque Then
                        Exit Do
                    End If
                    If No_Enfoque1 Then
                        No_Enfoque1 = False
                        Exit Sub
                    End If
                    ' Focus() can return False, for example when the box is hidden by its tab, in
                    ' which case the walk continues. On success, a pending Existiendo_Clave sends
                    ' focus back to the key field, except for M-ART CODART when CODARTAUT is S, or
                    ' when TECTAC is S.
                    If Not Txt_Dest.ReadOnly AndAlso Txt_Dest.Focus() Then
                        Ultimo_Txt_Clickeado = Txt_Dest.Nombre
                        If Existiendo_Clave Then
                            Existiendo_Clave = False
                            If Not (Pantalla = "M-ART" And Ultimo_Campo_Clave = "CODART" And Comun_Publico.Par("CODARTAUT") = "S") And Comun_Publico.Par("TECTAC") <> "S" Then
                                Texto(Ultimo_Campo_Clave).Focus()
                                Ultimo_Txt_Clickeado = Ultimo_Campo_Clave
                                Exit Sub
                            End If
                        End If
                        ' Cancela_Accion, when set during the focus change, returns focus to the
                        ' original box.
                        If Not Cancela_Accion Then
                            Exit Do
                        End If
                        Cancela_Accion = False
                        Ultimo_Txt_Clickeado = T.Nombre
                        T.Focus()
                        Exit Sub
                    End If
                    ' After a failed focus, the walk stops while another screen is opening or
                    ' No_Enfoque is set.
                    If Abriendo_Otra OrElse No_Enfoque Then
                        Exit Do
                    End If
                    If No_Enfoque1 Then
                        No_Enfoque1 = False
                        Exit Sub
                    End If
                End If
                Vueltas = Vueltas + 1
            Loop While Vueltas <= 2000
        End If
    End Sub

    ''' <summary>
    ''' With TECTAC set to S and outside the U-CFG, TAC-TEC and M-CFGPRE screens, calls
    ''' FUN-TECLADOTAC with the box name, 0 and g. g is 0 when the box's vertical position is above
    ''' 320 and 400 otherwise; for example Y 350 gives 0 and Y 100 gives 400.
    ''' </summary>
    Private Sub Text_DoubleClick(sender As Object, e As EventArgs)
        Dim d As MiTextbox = CType(sender, MiTextbox)
        If Comun_Publico.Par("TECTAC") = "S" And Mid(Pantalla, 1, 5) <> "U-CFG" And Pantalla <> "TAC-TEC" And Pantalla <> "M-CFGPRE" Then
            Dim g As Integer
            ' A non-zero Campos_Tab means the box sits on a tab page, so its Y is relative to Tab
            ' and Tab's Y is added.
            If Comun_Publico.Campos_Tab(Campos.Columns(d.Nombre).Caption) <> 0 Then
                If Tab.Location.Y + d.Location.Y > 320 Then
                    g = 0
                Else
                    g = 400
                End If
            ElseIf d.Location.Y > 320 Then
                g = 0
            Else
                g = 400
            End If
            Procesa_Funcion("(FUN-TECLADOTAC=" & d.Nombre & "|" & CStr(0) & "|" & CStr(g) & ")")
        End If
    End Sub

    ''' <summary>
    ''' Text is selected in full only on the first click into a box, tracked by
    ''' Ultimo_Txt_Clickeado, so a second click places the caret. U-CFG screens are excluded.
    ''' </summary>
    Private Sub Text_Click(sender As Object, e As EventArgs)
        Dim d As MiTextbox = CType(sender, MiTextbox)
        If Mid(Pantalla, 1, 5) <> "U-CFG" AndAlso d.Nombre <> Ultimo_Txt_Clickeado Then
            If Not d.Multiline And Not d.ReadOnly Then
                d.Select(0, Len(d.Text))
            End If
            Ultimo_Txt_Clickeado = d.Nombre
        End If
    End Sub

    Private Sub Text_EnabledChanged(sender As Object, e As EventArgs)
        Dim d As MiTextbox = CType(sender, MiTextbox)
    End Sub

    ''' <summary>
    ''' The box last left by a navigation key gets True and any other box gets False, so the two are
    ''' colored differently.
    ''' </summary>
    Private Sub Text_ReadOnlyChanged(sender As Object, e As EventArgs)
        Dim d As MiTextbox = CType(sender, MiTextbox)
        If d.Nombre = Ultimo_Txt Then
            Color_Texto(d, True)
            Exit Sub
        End If
        Color_Texto(d, False)
    End Sub

End Class
