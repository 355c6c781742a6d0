' Draws and colours this form's screen from configuration data, and runs its one-time set-up on
' the first paint. FormatGridRow reads colour rules from Colores_Listas, fills each rule with
' values from the row being formatted, and sets a row or column brush when the rule's comparison
' holds. The mouse-wheel handler either moves between list records or turns the wheel into arrow
' keystrokes. OnPaint does the first-paint set-up once: tab stops, initial focus, and the TECFRM,
' ABRFRM and pending action scripts. On that and every later paint it also takes any pending send
' or focus request and draws the DsGRA lines and rectangles for the current Pantalla.
Imports System.Drawing.Printing
Imports Microsoft.PointOfService
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Drawing.Drawing2D


Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rules come from Get_Partes(Colores_Listas) and are read from index 1. In each rule,
    ''' Campos(1) names the grid, (2) and (4) are the operands, (3) is the operator and (5) is the
    ''' colour spec. Rules run in order and each one that matches overwrites e.BackBrush, so the
    ''' last matching rule wins.
    ''' </summary>
    Private Sub FormatGridRow(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridFormatCellEventArgs)

        Dim REG As System.Windows.Forms.DataGrid
        Dim J As Integer
        Dim Partes() As String
        Dim MiColor As String
        Dim Cadenita As String = ""
        Dim MiOrden, micol As Integer
        Dim Regla As String
        Dim Campos() As String

        ' Partes(0) exists before Try, so the Catch message can index Partes(J) even when
        ' Get_Partes itself fails while J is still 0.
        ReDim Partes(0)
        If sender.NombreGrid = "LISTA" Then
            REG = Lista
        Else
            REG = Grid(Gi.Item(sender.NombreGrid))
        End If

        Try
            Partes = Get_Partes(Colores_Listas)

            For J = 1 To UBound(Partes)
                MiColor = ""
                Campos = Get_Campos(Partes(J))

                ' Only rules for the grid being formatted are filled in; rules for other grids are
                ' skipped without substitution.
                If Campos(1) = sender.NombreGrid Then

                    Regla = Partes(J)
                    MiOrden = 0
                    Do
                        ' The search runs over Regla, the unchanged rule, so token positions stay
                        ' valid while Partes(J) is rewritten. Val of the two characters after the
                        ' token gives the column number.
                        MiOrden = InStr(MiOrden + 1, Regla, "!X-COL")
                        If MiOrden <= 0 Then
                            Exit Do
                        End If
                        micol = Val(Mid(Regla, MiOrden + 6, 2))
                        ' Replaces every "!X-COLnn" token of the rule as written with the text of
                        ' column nn in the row being formatted and strips parentheses; the loop
                        ' ends once the rule has no token left. For example, "!X-COL03" becomes the
                        ' value of column 3 of e.Row.
                        Partes(J) = Replace(Replace(Replace(Partes(J), "!X-COL" & Format(micol, "00"), Cadena(REG(e.Row, micol))), ")", ""), "(", "")
                    Loop

                    MiColor = ""
                    Campos = Get_Campos(Partes(J))

                    ' A leftover "!X-" means a token did not match its own "00"-formatted column
                    ' number. For example, "!X-COL3a" gives Val 3, the code looks for "!X-COL03",
                    ' and the token stays. Only the last such warning is kept and shown after the
                    ' loop.
                    If InStr(Campos(2), "!X-") <> 0 Then
                        Cadenita = "AVISO: El dato " & Campos(2) & " no existe en la lista " & Campos(1) & ""
                        Cadenita = Cadenita & vbCrLf & "Definición incorrecta de COLOR-GRID. Pulse Esc repetidamente para salir y cambie su configuración."
                    End If

                    ' Both operands numeric means they are compared through Valor_00; otherwise
                    ' they are compared as strings. For example, "15" > "9" is true as numbers,
                    ' but "15a" > "9" is false as text because "1" sorts before "9".
                    If IsNumeric(Campos(2)) And IsNumeric(Campos(4)) Then

                        If Campos(1) = sender.NombreGrid Then

                            If Campos(3) = ">" Then
                                If Valor_00(Campos(2)) > Valor_00(Campos(4)) Then
                                    MiColor = Campos(5)
                                End If
                            ElseIf Campos(3) = "<" Then
                                If Valor_00(Campos(2)) < Valor_00(Campos(4)) Then
                                    MiColor = Campos(5)
                                End If
                            ElseIf Campos(3) = "=" Then
                                If Valor_00(Campos(2)) = Valor_00(Campos(4)) Then
                                    MiColor = Campos(5)
                                End If
                            ElseIf Campos(3) = "<>" Then
                                If Valor_00(Campos(2)) <> Valor_00(Campos(4)) Then
                                    MiColor = Campos(5)
                                End If
                            End If
                        End If

                    Else

                        If Campos(1) = sender.NombreGrid Then

                            If Campos(3) = ">" Then
                                If Campos(2) > Campos(4) Then
                                    MiColor = Campos(5)
                                End If
                            ElseIf Campos(3) = "<" Then
                                If Campos(2) < Campos(4) Then
                                    MiColor = Campos(5)
                                End If
                            ElseIf Campos(3) = "=" Then
                                If Campos(2) = Campos(4) Then
                                    MiColor = Campos(5)
                                End If
                            ElseIf Campos(3) = "<>" Then
                                If Campos(2) <> Campos(4) Then
                                    MiColor = Campos(5)
                                End If
                            End If


                        End If

                    End If

                    ' After "FIL", characters 5-7 of the spec give the brush code for the whole
                    ' row. After "COL", characters 5-6 give the column number and characters 8-10
                    ' the brush. For example, a spec with "02" at positions 5-6 colours only
                    ' column 2.
                    If MiColor <> "" Then
                        If Mid(MiColor, 1, 3) = "FIL" Then
                            ' On most screens the row that currently holds the grid cursor keeps
                            ' its default background. On the listed screens every matching row is
                            ' coloured.
                            If REG.CurrentRowIndex <> e.Row Or Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2" Or Pantalla = "U-ETI-CPC3" Or Pantalla = "U-ETI-CPC4" Or Pantalla = "U-CINTA" Then
                                e.BackBrush = (MiBrocha(Mid(MiColor, 5, 3), sender.NombreGrid, Pantalla))
                            End If
                        ElseIf Mid(MiColor, 1, 3) = "COL" Then
                            If e.Column = Val(Mid(MiColor, 5, 2)) Then
                                e.BackBrush = (MiBrocha(Mid(MiColor, 8, 3), sender.NombreGrid, Pantalla))
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As System.IndexOutOfRangeException
            ' A rule with too few fields, or a column number beyond the grid, ends processing of
            ' the remaining rules. The message shows the rule text, possibly already substituted.
            ' Other exception types are not caught here.
            MsgBox("AVISO: Fallo en la configuración de colores " & Partes(J), MsgBoxStyle.SystemModal)
        End Try
        If Cadenita <> "" Then
            MsgBox(Cadenita, MsgBoxStyle.Critical)
        End If

    End Sub

    ''' <summary>
    ''' A negative Delta moves to the next record or sends Down; a positive one moves back or sends
    ''' Up. Record navigation only happens in these cases: not searching, the last list is LISTA and
    ''' exists, the current tab is not Tab_Lista - 1, and no edit or add is in progress. Focus then
    ''' returns to LISCTR.
    ''' </summary>
    Private Sub FR_MANT_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

        If Not Buscando Then
            If Ultima_Lista = "LISTA" And Hay_Lista And Tab_Lista - 1 <> Tab_Act() And Not Es_Modi And Not Es_Alta Then
                If Valor(e.Delta) < 0 Then
                    MoveNext()
                    Texto("LISCTR").Focus()
                Else
                    MovePrevious()
                    Texto("LISCTR").Focus()
                End If
            Else
                If Valor(e.Delta) < 0 Then
                    SendKeys.Send("{DOWN}")
                Else
                    SendKeys.Send("{UP}")
                End If
            End If
        Else
            If Valor(e.Delta) < 0 Then
                SendKeys.Send("{DOWN}")
            Else
                SendKeys.Send("{UP}")
            End If
        End If


    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim i, j As Integer
        Dim micBra As SolidBrush
        Dim mipenl As Graphics
        Dim MiLinea As Pen
        Dim DsGRA_r() As DataRow
        Dim MiCom As String
        Dim Campos() As String
        Dim Cod, Ra01, X2, Y2 As Short
        Dim Valores() As String

        ' Nothing is painted while Cargando is set, unless the Paint2 system is active.
        If Not Cargando Or Glo_Sistema_Paint2 Then

            ' A U-CAL screen closes itself when the M-CPC-PORT form is open and its CODDPC field
            ' is editable.
            If IForm("M-CPC-PORT") <> -1 AndAlso Pantalla = "U-CAL" AndAlso Not Forms(IForm("M-CPC-PORT")).Panta.Texto("CODDPC").ReadOnly Then
                Me.Close()
                Exit Sub
            End If


            If Not Depura_Men Then
                Depura("#-PAINT " & Pantalla, False)
            End If
            If Not Sin_Licencia Then

                ' Fills a band 50 pixels high across the full width, at the Y position that Resolu
                ' computes for 71.
                If Version11(EstFrm) And Hay_Lista And Mid(Pantalla, 1, 9) <> "U-PES-FAB" Then
                    micBra = New SolidBrush(MiColor("802", "", Pantalla))
                    mipenl = Me.CreateGraphics
                    mipenl.FillRectangle(micBra, New Rectangle(0, Resolu(71, "Y", 100, 100, "TEXTSIZE"), Me.Width, 50))
                    micBra.Dispose()
                    micBra = Nothing
                    mipenl.Dispose()
                End If

                ' This block runs only while Primera_Carga is set, which is cleared further down
                ' after the first paint. If an action script cancels, the form closes before the
                ' flag is cleared.
                If Primera_Carga Then

                    For i = 0 To UBound(MTxt) - 1
                        MTxt(i).TabStop = True
                    Next

                    For i = 0 To UBound(MBot) - 1
                        MBot(i).TabStop = True
                    Next


                    ' When list focus is configured (TAAFRM = 1) and a row is current, focus goes
                    ' to the list and selects that row. Otherwise the default focus is applied,
                    ' unless an action already changed the tab.
                    If Tabs > 0 And Hay_Lista And Not (Lista Is Nothing) Then
                        If Not Ha_Enfocado_Txt_En_Acciones And Not Buscando And Not Es_Alta And Fila_Frm(0).Item("TAAFRM") = 1 And Lista.CurrentRowIndex > -1 Then
                            Texto("LISCTR").Focus()
                            Lista.Select(Lista.CurrentRowIndex)
                        ElseIf Not Tab_Cambiado_Acciones Then
                            Enfoque_Defecto(True, "PRIMERA-CARGA")
                        End If
                    Else
                        Enfoque_Defecto(True, "PRIMERA-CARGA")
                    End If

                    ' The keyboard script (TECFRM) runs before the load script (ABRFRM), so load
                    ' actions see any key set-up it made.
                    MiCom = Cadena(Fila_Frm(0).Item("TECFRM"))
                    If MiCom <> "" Then
                        If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                            Depura("     PROCESA ACCIONES TECLADO: " & MiCom, False)
                        End If
                        Procesa_Acciones(MiCom)
                    End If

                    MiCom = Cadena(Fila_Frm(0).Item("ABRFRM"))

                    ' Procesando_AbrFrm stays set while the load script runs, so a paint raised
                    ' during it does not start the script again.
                    If MiCom <> "" And Not Procesando_AbrFrm And Not Cargando Then
                        If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                            Depura("     PROCESA ACCIONES LOAD: " & MiCom, False)
                        End If
                        Procesando_AbrFrm = True
                        Procesa_Acciones(MiCom)
                        Procesando_AbrFrm = False
                        ' Cancela_Bot set by the script closes the form, with Saliendo set first.
                        ' Otherwise the flag is reset for later actions.
                        If Cancela_Bot Then
                            Saliendo = True
                            Me.Close()
                            Exit Sub
                        Else
                            Cancela_Bot = False
                        End If
                    End If

                    ' The pending script is cleared before it runs, so a repaint during
                    ' Procesa_Acciones cannot run it twice.
                    If Acc_AbrFrm_Pendientes <> "" Then
                        MiCom = Acc_AbrFrm_Pendientes
                        Acc_AbrFrm_Pendientes = ""
                        If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                            Depura("     PROCESA ACCIONES (FUN-ACC-ABRFRM=) LOAD: " & MiCom, False)
                        End If
                        Procesa_Acciones(MiCom)

                        If Cancela_Bot Then
                            Saliendo = True
                            Me.Close()
                            Exit Sub
                        Else
                            Cancela_Bot = False
                        End If
                    End If

                    If Pantalla = "U-CAL" Then
                        Cal.Focus()
                    End If

                    If Existe_Texto(Ultimo_Txt) Then
                        Color_Texto((Texto(Ultimo_Txt)), True)
                    End If

                    If Version11(EstFrm) Then Me.FormBorderStyle = FormBorderStyle.None

                    'Agg Paint2
                    If Glo_Sistema_Paint2 Then
                        Comm_Envio = Sistema_Paint2_Comm_Envio
                        Comm_Pantalla_Acciones = Sistema_Paint2_Comm_Pantalla_Acciones
                        Depura("#-Procesa_Envio " & Pantalla, False)
                        Procesa_Envio()
                    End If

                ElseIf Pantalla = "TAC-TEC" Then
                    If Not Nada(Comm_Par1, False) And Not Nada(Comm_Par2, False) Then
                        If IsNumeric(Comm_Par1) And IsNumeric(Comm_Par2) Then
                            i = Resolu(Comm_Par1, "X", PantaOriginalX, PantaOriginalY, "FORMLOCATION")
                            j = Resolu(Comm_Par2, "Y", PantaOriginalX, PantaOriginalY, "FORMLOCATION")
                            Me.Location = New Point(i, j)
                        End If
                    End If
                End If
                ' The request is taken only when field 2 names this Pantalla, and only then is
                ' Comm_Envio cleared, so a request for another screen waits for that screen's
                ' paint. At least five fields make it sendable. For example, a value whose last
                ' index is 4 leaves Enviable False and disables HER-ENV.
                If Comm_Envio <> "" Then
                    Valores = Get_Campos(Comm_Envio)
                    If UBound(Valores) >= 2 Then
                        If Valores(2) = Pantalla Then
                            Loc_Envio = Comm_Envio
                            If UBound(Get_Campos(Loc_Envio)) < 5 Then
                                Enviable = False
                            Else
                                Enviable = True
                                If Not Es_Alta And Not Es_Modi Then
                                    Msg1.Text = "F12 o Enter para seleccionar o dobleclick en indicador"
                                Else
                                    Msg1.Text = "F12 o Enter para guardar y enviar"
                                End If
                                Mensaje_Ayuda = Msg1.Text
                                iMensaje_Ayuda = 1
                            End If
                            If Existe_Boton("HER-ENV") Then
                                If Not Enviable Then
                                    Boton("HER-ENV").Enabled = False
                                Else
                                    Boton("HER-ENV").Enabled = True
                                End If
                            End If
                            Comm_Envio = ""
                        End If
                    End If
                End If

                ' Only the "LISTA" request is consumed here, and only when a list exists. Any
                ' other value stays set.
                If Comm_Enfoque <> "" Then
                    If Hay_Lista And Comm_Enfoque = "LISTA" Then
                        Comm_Enfoque = ""
                        Texto("LISCTR").Focus()
                        If Lista.CurrentRowIndex > -1 Then
                            Lista.Select(Lista.CurrentRowIndex)
                        End If
                    End If
                End If

                Primera_Carga = False

                ' Graphics are skipped on U-CONFIG when the machine name equals
                ' Glo_Alumno_Practicas.
                If Not (Pantalla = "U-CONFIG" And System.Environment.MachineName = Glo_Alumno_Practicas) Then
                    MiLinea = New Pen(Color.Black, 1)
                    ' Pantalla is inserted directly into the DataTable filter, and only rows for
                    ' tab "00" are drawn.
                    DsGRA_r = DsGRA.Tables(0).Select("FRMGRA = '" & Pantalla & "' AND TABGRA = '" & "00" & "'")
                    For B As Short = 0 To UBound(DsGRA_r)
                        ' GRAGRA is split on commas. Type "01" draws a line between two scaled
                        ' points; type "02" passes x, y, width and height to DrawRectangle. Every
                        ' coordinate goes through Resolu so it scales with the screen size.
                        Campos = Get_Campos_Coma(DsGRA_r(B).Item("GRAGRA"))
                        If UBound(Campos) > 2 Then
                            Select Case Campos(1)
                                Case "01" 'LINEA
                                    MiLinea.Color = MiColor(DsGRA_r(B).Item("COLGRA"), "GRAFICOS", Pantalla)
                                    MiLinea.Width = Val(Resolu(DsGRA_r(B).Item("ANCGRA"), "X", PantaOriginalX, PantaOriginalY, "PENSIZE"))
                                    X2 = Val(Campos(2))
                                    Y2 = Val(Campos(3))
                                    Cod = Val(Campos(4))
                                    Ra01 = Val(Campos(5))
                                    CreateGraphics().DrawLine(MiLinea, Resolu(X2, "X", PantaOriginalX, PantaOriginalY, "LINESIZE"), Resolu(Y2, "Y", PantaOriginalX, PantaOriginalY, "LINESIZE"), Resolu(Cod, "X", PantaOriginalX, PantaOriginalY, "LINESIZE"), Resolu(Ra01, "Y", PantaOriginalX, PantaOriginalY, "LINESIZE"))
                                Case "02" 'Rectangulo
                                    MiLinea.Color = MiColor(DsGRA_r(B).Item("COLGRA"), "GRAFICOS", Pantalla)
                                    MiLinea.Width = Val(Resolu(DsGRA_r(B).Item("ANCGRA"), "X", PantaOriginalX, PantaOriginalY, "PENSIZE"))
                                    X2 = Val(Campos(2))
                                    Y2 = Val(Campos(3))
                                    Cod = Val(Campos(4))
                                    Ra01 = Val(Campos(5))
                                    CreateGraphics().DrawRectangle(MiLinea, Resolu(X2, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Y2, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Cod, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Ra01, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"))
                                    ' The CORGRA fill is painted after the outline over the same
                                    ' rectangle, so it covers the outline's inner half.
                                    If Not Nada(DsGRA_r(B).Item("CORGRA"), False) Then
                                        CreateGraphics.FillRectangle(New SolidBrush(MiColor(DsGRA_r(B).Item("CORGRA"), "GRAFICOS", Pantalla)), Resolu(X2, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Y2, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Cod, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Ra01, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"))
                                    End If
                            End Select
                        End If
                    Next
                    ' Draws a 3-pixel border on the left, right and bottom below MiPanel. The -2
                    ' offsets keep the right and bottom lines inside the form.
                    If Pantalla <> Pantalla_Inicial And (Me.BackColor = MiColor("502", "", "")) And Version11(EstFrm) Then
                        MiLinea.Color = MiColor("803", "GRAFICOS", Pantalla)
                        MiLinea.Width = 3

                        CreateGraphics().DrawLine(MiLinea, 0, (MiPanel.Height), 0, Me.Height)
                        CreateGraphics().DrawLine(MiLinea, Me.Width - 2, (MiPanel.Height), Me.Width - 2, Me.Height)

                        CreateGraphics().DrawLine(MiLinea, 0, (Me.Height) - 2, Me.Width, (Me.Height) - 2)

                    End If
                    MiLinea.Dispose()
                    MiLinea = Nothing



                End If

                ' These markers and Abriendo_Otra are reset at the end of every licensed paint,
                ' including paints after the first.
                Ultimo_Label_Animado = ""
                Ultimo_Texto_Animado = ""
                Abriendo_Otra = False

            End If
        End If

    End Sub


End Class
