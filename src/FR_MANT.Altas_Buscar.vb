' Code for the maintenance form's record list, field validation, and the start of the add and
' search modes. When the list's current row changes, the previous row is deselected, the new row's
' data is copied into the text boxes, and the row caption and navigation buttons are refreshed.
' Before data is accepted, Campos_Ok checks each field that belongs to the current table, and each
' of its links, and stops at the first failure. Altas and Buscar each reset the screen in a fixed
' order of init, mode, enable, defaults and focus, and set the shared Es_Alta, Es_Modi and
' Buscando flags.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Threading.Thread

Partial Public Class FR_MANT
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' MTxt holds the form's text boxes. Campos supplies each field's column caption, which Campos_Ok
  ''' passes to Campos_Tab to choose the tab to show.
  ''' </summary>
  Private MTxt() As MiTextbox,
  Campos As DataTable

  Public Tab As TabControl

  ''' <summary>
  ''' Lfic is the number of trailing characters of a field name that Campos_Ok compares with Fic to
  ''' decide whether the field belongs to the current table.
  ''' </summary>
  Private Lfic As Short

  '------------------------------------------------------------------------------------------------------------------------------------------------------------------
  '-------------------      TECLAS CURSOR   -----------------------------TECLAS CURSOR  -----------------------------------------TECLAS CURSOR   ----------------
  '------------------------------------------------------------------------------------------------------------------------------------------------------------------

#Region "LISTA"

  Private Sub Lista_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ' On the list tab, a screen that still holds data is cleared before the new row is loaded.
    If Tab_Act() = 0 And Not Pantalla_Limpia And Textos_En_Pestaña1 And Pantalla <> "M-PAR" Then
      Scr_Init(True, True)
    End If
    Datos_ok = False
    ' The bounds check and the empty Catch let the highlight of the previous row be removed even
    ' after rows have been deleted or reloaded; any exception from UnSelect is ignored.
    If Ultima_Row_Lista <= ListaDs.Tables(0).Rows.Count - 1 Then
      Try
        Lista.UnSelect(Ultima_Row_Lista)
      Catch Ex As Exception
      End Try
    End If
    Ultima_Row_Lista = Lista.CurrentRowIndex
    Lista.Select(Ultima_Row_Lista)
    ' Row data is copied into the text boxes only when they are visible: there is a single tab, a
    ' detail tab is active, or M-PAR shows its texts on the first tab.
    If Tabs < 2 Or (Tabs > 1 And Tab_Act() > 0) Or (Textos_En_Pestaña1 And Pantalla = "M-PAR") Then
      Copy_Dt_Mk(False, False)
    End If
    Registro()

    ' ACLFRM holds the actions the form defines for a change of list row.
    Dim Acc As String = Cadena(Fila_Frm(0)("ACLFRM"))
    If Acc <> "" Then
      Depura("     #### PROCESA ACCIONES AL CAMBIAR DE LINEA EN LA LISTA ACLFRM ####", False)
      Procesa_Acciones(Acc)
    End If
    Texto("LISCTR").Focus()

  End Sub

  Private Sub Lista_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
    If Enviable Then
      Saliendo = True
      Boton("HER-ENV").PerformClick()
    End If
  End Sub

  Private Sub Lista_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

    If Not Saliendo Then
      ' Keys 49 to 57 are the main-keyboard digits 1 to 9, and 97 to 105 are the keypad digits 1
      ' to 9. Both jump to the matching tab.
      If e.KeyValue >= 49 And e.KeyValue <= 57 Or e.KeyData >= 97 And e.KeyData <= 105 Then
        Activa_Tab_Tecla(e.KeyValue)
      ElseIf e.KeyCode = Keys.F8 AndAlso DateDiff(DateInterval.Second, Cuando_Ha_Borrado, Date.Now) < 30 Then
        Exit Sub
      Else
        FR_MANT_KeyDown(sender, e)
      End If
      Texto("LISCTR").Focus()

    End If

  End Sub

#End Region

  '----------------------------------------------------------------------------------------------------------
  '----------------------------------------------------------------------------------------------------------
  '----------------------------------------------------------------------------------------------------------

  Private Function Campos_Ok(ByVal Enfoca As Boolean) As Boolean
    Dim J As Short, K As Short, L As Short
    Dim H As Short

    Campos_Ok = True
    Dim Forzado As Boolean, Cntr As MiTextbox
    Forzado = False
    ' The loop stops before the last slot of MTxt. It returns False at the first failing field, so
    ' only one warning is shown at a time.
    For J = 0 To UBound(MTxt) - 1
      If Pantalla = "M-ART" And MTxt(J).Nombre = "CODART" And Par("CODARTAUT") = "S" Then
      ElseIf Len(MTxt(J).Nombre) > Lfic AndAlso (MTxt(J).Lis = "" And Mid(MTxt(J).Nombre, Len(MTxt(J).Nombre) - Lfic + 1, Lfic) = Fic) Then
        ' A non-empty date field that does not parse is reformatted with mk_fec. If it still
        ' fails, it is cleared before validation.
        If MTxt(J).Tip = "F" And Not Nada(MTxt(J).Text, False) Then
          If Not IsDate(MTxt(J).Text) Then
            MTxt(J).Text = mk_fec(MTxt(J).Text)
            If Not IsDate(MTxt(J).Text) Then
              MTxt(J).Text = ""
            End If
          End If
        End If
        Dim Msg As String = ""
        If Not Valor_Ok(MTxt(J), Msg, IdPantalla) Then
          If Enfoca Then
            ' Campos_Tab is reduced by one to give a tab index. A result of 0 becomes 1, so a
            ' failing field is not shown on the list tab, and a negative result becomes 0.
            K = Campos_Tab(Campos.Columns(MTxt(J).Nombre).Caption()) - 1
            If K = 0 Then
              K = 1
            End If
            If K < 0 Then
              K = 0
            End If
            ' The tab is switched only when it is within range and would not move from tab 1 back
            ' to the list tab.
            If Tab_Act() <> K AndAlso K <= Tabs - 1 AndAlso Not (K = 0 And Tab_Act() = 1) Then
              Tab.SelectedIndex = K
            End If
            If MTxt(J).Visible = True Then
              Ultimo_Txt = MTxt(J).Nombre
              MTxt(J).Focus()
            End If
          End If
          If Msg <> "" Then
            Resalta_Msg2()
            Msg2.Text = "<< AVISO >>: " & Msg
          End If
          Return False
        Else
          ' En1 lists the linked tables and En3 lists the matching field specs, paired by index
          ' from 1 after Get_Partes splits them.
          If MTxt(J).En1 <> "" Or MTxt(J).En3 <> "" Then
            Dim Ls1() As String, Campos() As String
            Ls1 = Get_Partes(MTxt(J).En1)
            Campos = Get_Partes(MTxt(J).En3)
            For K = 1 To UBound(Ls1)
              Dim S As String
              Dim Forzar_Enlace As Boolean
              Forzar_Enlace = True
              ' A link is checked when its table is set and either a field spec exists or the
              ' field has text.
              If Ls1(K) <> "" And (Campos(K) <> "" Or Not Nada(MTxt(J).Text, False)) Then
                Depura("Comprobando enlace: " & MTxt(J).Nombre & " = " & MTxt(J).Text & " con el fichero : " & Ls1(K), False)
                Forzado = True
                ' Each link gets one retry: after the first failure Haz_Enlazas refreshes the link
                ' and Enlace_Ok runs again. A second failure leaves the loop. A success moves on
                ' to the next link.
                Do
                  If Enlace_Ok(MTxt(J), Ls1(K), Campos(K), K) Then
                    Continue For
                  End If
                  If Forzado Then
                    Haz_Enlazas(MTxt(J), True, False)
                    Forzado = False
                  Else
                    Exit Do
                  End If
                Loop
                Dim Tps() As String
                Tps = Get_Campos(Campos(K))
                If UBound(Tps) > 2 Then
                  ' A fourth part of "NO-OBLIGA" in the field spec makes a failed link optional,
                  ' so validation continues.
                  If Tps(3) = "NO-OBLIGA" Then
                    Forzar_Enlace = False
                  End If
                End If
                If Forzar_Enlace Then
                  Resalta_Msg2()
                  S = Ls1(K)
                  ' A link that starts with "=" is passed through Traduce_Enlace, so the warning
                  ' names the resolved table.
                  If Mid(Ls1(K), 1, 1) = "=" Then
                    Traduce_Enlace(S, "", "", "", 0, Cntr)
                  End If
                  If Existe_Label(MTxt(J).Nombre) Then
                    Msg2.Text = "<< AVISO >>: " & MLbl(ILbl("LBL" & MTxt(J).Nombre)).Text &
                    " """ & MTxt(J).Text & """ debe existir en : " & S
                  Else
                    Msg2.Text = "<< AVISO >>: " & MTxt(J).Nombre & " """ & MTxt(J).Text & """ debe existir en : " & S
                  End If
                  ' Parts from index 2 of the resolved link name the fields to animate, so the
                  ' user can see which values must match.
                  Campos = Get_Campos(S)
                  L = UBound(Campos)
                  For H = 2 To L
                    If Existe_Label(Campos(H)) Then
                      Animacion_Label(Campos(H))
                    End If
                    If Existe_Texto(Campos(H)) Then
                      Animacion_Texto(Campos(H))
                    End If
                  Next H
                  Depura(Msg2.Text, False)
                  Return False
                End If
              End If
            Next K
          End If
        End If
      End If
    Next J
    Return True
  End Function

  Private Sub Registro_Grid(ByVal GridNum As Short)

    ' U-BALPC screens show the company name instead of a row count. The sub-company name is used
    ' when it is set.
    If Mid(Pantalla, 1, 7) = "U-BALPC" Then
      If Not Nada(Glo_Emp_sub, False) Then
        Grid(GridNum).CaptionText = "* " & Trim(Glo_Emp_sub) & " *   Su compra..."
      Else
        Grid(GridNum).CaptionText = "* " & Trim(Glo_Empresa) & " *   Su compra..."
      End If
    Else
      If GridDs(GridNum) Is Nothing Then
      ElseIf GridDs(GridNum).Tables.Count > 0 Then
        If GridDs(GridNum).Tables(0).Rows.Count = 0 Then
          ' U-CINTA keeps whatever caption it already has.
          If Pantalla <> "U-CINTA" Then
            Grid(GridNum).CaptionText = "LISTA " & Grid(GridNum).Nombre & " NO HAY REGISTROS"
          End If
        Else
          If Pantalla <> "U-CINTA" Then
            ' The caption is 1-based. For example, CurrentRowIndex 4 with 10 rows gives "5 DE 10".
            Grid(GridNum).CaptionText = "LISTA " & Grid(GridNum).Nombre & " " & Grid(GridNum).CurrentRowIndex + 1 & " DE " & GridDs(GridNum).Tables(0).Rows.Count
          End If
        End If
      ElseIf Pantalla <> "U-CINTA" Then
        Grid(GridNum).CaptionText = "LISTA " & Grid(GridNum).Nombre & " NO HAY REGISTROS"
      End If
    End If

  End Sub


  Private Sub Registro()

    If ListaDs.Tables(0).Rows.Count = 0 Then
      Lista.CaptionText = Fic & " No hay registros seleccionados"
    Else
      Lista.CaptionText = Fic & " REGISTRO NÚM. " & Lista.CurrentRowIndex + 1 & " DE " & _
      ListaDs.Tables(0).Rows.Count
    End If

    ' An empty list cancels the current operation.
    If ListaDs.Tables(0).Rows.Count = 0 Then
      Cancelar()
    End If

    If ListaDs.Tables(0).Rows.Count > 0 Then
      ' Navigation buttons are disabled at the list ends. Otherwise they are enabled only when
      ' their Act is not "N", so a button that is switched off stays off.
      If Lista.CurrentRowIndex = ListaDs.Tables(0).Rows.Count - 1 Then
        Boton("HER-ULT").Enabled = False
        Boton("HER-SIG").Enabled = False
      Else
        If Not Boton("HER-ULT").Act = "N" Then
          Boton("HER-ULT").Enabled = True
        End If
        If Boton("HER-SIG").Act <> "N" Then
          Boton("HER-SIG").Enabled = True
        End If
      End If
      If Lista.CurrentRowIndex = 0 Then
        Boton("HER-PRI").Enabled = False
        Boton("HER-ANT").Enabled = False
      Else
        If Boton("HER-PRI").Act <> "N" Then
          Boton("HER-PRI").Enabled = True
        End If
        If Boton("HER-ANT").Act <> "N" Then
          Boton("HER-ANT").Enabled = True
        End If
      End If
    End If

    ' Form-specific actions run on every row refresh, after the buttons are set.
    Procesa_AtaFrm()

  End Sub

  Private Sub Registro_Msg2()

    If Lista.CurrentRowIndex = ListaDs.Tables(0).Rows.Count - 1 Then
      Normal_Msg2()
      Msg2.Text = Fic & " ÚLTIMO REGISTRO " & Lista.CurrentRowIndex + 1 & " DE " & _
                                ListaDs.Tables(0).Rows.Count
    Else
      ' The normal message style is restored only when no warning is showing, so a warning stays
      ' highlighted.
      If InStr(Msg2.Text, "<< AVISO >>") = 0 Then
        Normal_Msg2()
      End If
      If ListaDs.Tables(0).Rows.Count = 0 Then
        Msg2.Text = Fic & " NO HAY REGISTROS SELECCIONADOS"
      Else
        Msg2.Text = Fic & " REGISTRO " & Lista.CurrentRowIndex + 1 & " DE " & ListaDs.Tables(0).Rows.Count
      End If
    End If

  End Sub

  Private Sub Altas()

    ' For IXNERIO, a user who has not clocked in for the day cannot add records.
    If Empresa("IXNERIO") Then
      If Not Fichado_Inicio() Then
        MsgBox("Usuario " & Glo_Usu & ". Debe fichar inicio jornada. Operación cancelada.")
        Exit Sub
      End If
    End If
    Depura("Altas : " & Pantalla, False)
  Permite_ActivaTab_Teclado = False
    If Tabs > 0 And Not (Textos_En_Pestaña1 And Pantalla = "M-PAR") Then
      Tab.SelectedIndex = 1
    End If
    If Permiso_Solo_Consultas Then
      ' Consultation-only users can still add records on screens whose code appears in
      ' Pantallas_Alt. The test is a substring search.
      If InStr(Pantallas_Alt, Pantalla) = 0 Then
        MsgBox("El usuario " & Glo_Usu & " no tiene activada esta opción" & Chr(13) & Chr(10) &
        "Usuario de sólo consultas", vbCritical + vbSystemModal)
        Exit Sub
      End If
    End If

    No_Enfoque = False : No_Enfoque1 = False
    ' Add mode clears the search state and the last selection.
    Select_Actual = "" : Es_Alta = True : Es_Modi = False : Buscando = False
    Normal_Msg2()
    Msg2.Text = ""
    Mk_Enabled(True)
    ' The order matters: the screen is cleared, defaults are filled, the fields are shown in
    ' normal style and the toolbar is switched to add mode. Only then does focus go to the default
    ' field, so the defaults are in place when the user starts typing.
    Scr_Init(True, False)
    Scr_Defecto()
    Mk_Normal()
    Tb_Altas()
    Enfoque_Defecto(True, "")

    ' AIAFRM actions run once the add screen is ready, and they may set Cancela_Bot to abort the
    ' add.
    Dim Acc As String = Cadena(Fila_Frm(0)("AIAFRM"))
    If Acc <> "" Then
      Depura("     #### PROCESA ACCIONES AL INICIO ALTAS AIAFRM ####", False)
      Procesa_Acciones(Acc)
    End If
    If Cancela_Bot Then
    Cancelar()
    End If
 End Sub

  Private Sub Buscar()
    Depura("Inicia buscar en pantalla : " & Pantalla, False)
    If Imprimiendo Then
      Msg2.Text = "Impresión. Seleccione reg. usando > < * : y pinche Aceptar"
    Else
      Msg2.Text = "Seleccione registros usando > < * : y pinche Aceptar"
    End If

    No_Enfoque = False : No_Enfoque1 = False
    Buscando = True
    ' During action processing the tab is not changed. Otherwise search moves off the list tab,
    ' except on M-PAR and U-PES-FAB screens, which show their texts on the first tab.
    If Tabs > 0 And Not Procesando_Acciones Then
      If Tab.SelectedIndex = 0 And Tabs > 1 And Not (Textos_En_Pestaña1 And (Pantalla = "M-PAR" Or Mid(Pantalla, 1, 9) = "U-PES-FAB")) Then
        Tab.SelectedIndex = 1
      End If
    End If
    Scr_Init(True, False)
    ' Selection mode must be active before Mk_Select and Busqueda_Defecto prepare the fields to
    ' take search criteria.
    Tb_Selecc()
    Mk_Enabled(True)
    Mk_Select()
    Busqueda_Defecto()
    Enfoque_Defecto(False, "")

  End Sub


End Class
