Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the screen's labels from its LBL rows (sorted TABLBL, ORDLBL): text TXTLBL, position
    ''' POX/POYLBL, size TAX/TAYLBL, tab page TABLBL (0 the form), font FNO/FTI/FTALBL, colours
    ''' COLLBL/COFLBL, border BORLBL (1 sunken, 2 line), VISLBL "N" hidden. Each is named "LBL" plus
    ''' NOMLBL, which names the field it labels.
    ''' </summary>
    Private Sub AddLabels()
        Dim Etiquetas As New List(Of MiLabel)
        Dim Lbl As MiLabel
        Dim Pagina As Integer
        Dim Estilo As FontStyle
        Dim Letra As Single

        ILbl.Clear()
        For Each Fila As DataRow In DsLBL.Tables(0).Select("FRMLBL = '" & Pantalla & "'", "TABLBL,ORDLBL")
            Lbl = New MiLabel
            Lbl.Nombre = "LBL" & Cadena(Fila("NOMLBL"))
            Lbl.Name = Lbl.Nombre
            Lbl.Text = Traduce_Campos(Cadena(Fila("TXTLBL")), False)
            If InStr(Lbl.Text, "FUN-") > 0 Then Lbl.Text = Traduce_Funciones(Lbl.Text)
            If Glo_Idioma Then Lbl.Text = Idioma(Lbl.Text)
            Lbl.Location = New Point(Resolu(Cadena(Fila("POXLBL")), "X", PantaOriginalX, PantaOriginalY, "LBLLOCATION"), Resolu(Cadena(Fila("POYLBL")), "Y", PantaOriginalX, PantaOriginalY, "LBLLOCATION"))
            Lbl.Size = New Size(Resolu(Cadena(Fila("TAXLBL")), "X", PantaOriginalX, PantaOriginalY, "LBLSIZE"), Resolu(Cadena(Fila("TAYLBL")), "Y", PantaOriginalX, PantaOriginalY, "LBLSIZE"))
            If Cadena(Fila("BORLBL")) = "1" Then Lbl.BorderStyle = BorderStyle.Fixed3D
            If Cadena(Fila("BORLBL")) = "2" Then Lbl.BorderStyle = BorderStyle.FixedSingle

            Letra = Valor(Fila("FTALBL"))
            If Letra = 0 Then Letra = 8
            If LblFontSize <> 0 Then Letra = Letra * (1 + (LblFontSize / 100))
            Select Case Cadena(Fila("FTILBL"))
                Case "1" : Estilo = FontStyle.Bold
                Case "2" : Estilo = FontStyle.Italic
                Case "4" : Estilo = FontStyle.Strikeout
                Case "5" : Estilo = FontStyle.Underline
                Case "6" : Estilo = FontStyle.Underline Or FontStyle.Bold
                Case "7" : Estilo = FontStyle.Underline Or FontStyle.Bold Or FontStyle.Italic
                Case "8" : Estilo = FontStyle.Underline Or FontStyle.Italic
                Case "9" : Estilo = FontStyle.Bold Or FontStyle.Italic
                Case Else : Estilo = FontStyle.Regular
            End Select
            If Cadena(Fila("FNOLBL")) <> "" Then
                If Version11(EstFrm) Then
                    Lbl.Font = New Font(Cadena(Fila("FNOLBL")), Resolu_V10(Letra, "X", PantaOriginalX, PantaOriginalY, "LBLFONTSIZE"), Estilo)
                Else
                    Lbl.Font = New Font(Cadena(Fila("FNOLBL")), Resolu(Letra, "X", PantaOriginalX, PantaOriginalY, "LBLFONTSIZE"), Estilo)
                End If
            Else
                Lbl.Font = New Font(Lbl.Font.Name, Resolu(Lbl.Font.Size, "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), Estilo)
            End If
            If Cadena(Fila("COLLBL")) <> "" Then Lbl.ForeColor = MiColor(Cadena(Fila("COLLBL")), "", Pantalla)
            If Cadena(Fila("COFLBL")) <> "" Then Lbl.BackColor = MiColor(Cadena(Fila("COFLBL")), "", Pantalla)
            If Cadena(Fila("VISLBL")) = "N" Then Lbl.Visible = False

            Pagina = CInt(Valor(Fila("TABLBL")))
            If Pagina > Tabs Then Pagina = 0
            If Pagina = 0 Then
                Me.Controls.Add(Lbl)
                Lbl.Caption = Campos_Caption(0, Me.Controls.IndexOf(Lbl), "", "0")
            Else
                Tab.TabPages(Pagina - 1).Controls.Add(Lbl)
                Lbl.Caption = Campos_Caption(Pagina, Tab.TabPages(Pagina - 1).Controls.IndexOf(Lbl), "", "0")
            End If
            If Not ILbl.Contains(Lbl.Nombre) Then ILbl.Add(Etiquetas.Count, Lbl.Nombre)
            Etiquetas.Add(Lbl)
        Next
        MLbl = Etiquetas.ToArray
    End Sub

    ''' <summary>Design mode: a right click on a label opens it in the design editor.</summary>
    Private Sub Label_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Exit Sub
        DiseñoFrm.Activa_Objeto(Pantalla, IdPantalla, CType(sender, MiLabel).Nombre, sender, Tamx, Tamy, EstFrm)
    End Sub

    ''' <summary>Design mode: a right click on a button opens it in the design editor.</summary>
    Private Sub Boton_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Exit Sub
        DiseñoFrm.Activa_Objeto(Pantalla, IdPantalla, "BOT" & CType(sender, MiButton).Nombre, sender, Tamx, Tamy, EstFrm)
    End Sub

    ''' <summary>Dragging the Version11 header (pressed with the left button) moves the screen.</summary>
    Private Sub ObjetoMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Or (Loc.X = 0 And Loc.Y = 0) Then Exit Sub
        Me.Location = New Point(Me.Location.X + e.Location.X - Loc.X, Me.Location.Y + e.Location.Y - Loc.Y)
    End Sub

    ''' <summary>
    ''' The status lines Msg1/Msg2 changed: the full text is kept as their tooltip (it may not fit),
    ''' and for users with a screen reader (Invidente) as their accessible name, which it reads.
    ''' </summary>
    Private Sub MSG_Text_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim Mensaje As Control = CType(sender, Control)
        ToolTip1.SetToolTip(Mensaje, Mensaje.Text)
        If Invidente Then Mensaje.AccessibleName = Mensaje.Text
    End Sub

End Class
