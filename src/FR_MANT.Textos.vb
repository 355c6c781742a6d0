Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A field's text changed. While adding or modifying (or on a screen without a list, or in a
    ''' grid line being edited), a change not made by loading, clearing or showing a record marks the
    ''' field modified, so that saving writes it.
    ''' The field's change actions (formulas of other fields that read it, radio groups that show
    ''' it) run on every change except while the screen is loading or clearing.
    ''' </summary>
    Private Sub Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim T As MiTextbox = CType(sender, MiTextbox)
        Dim Col As Integer

        If Cargando Or Desactiva_TextChange Or Campos Is Nothing Then Exit Sub
        Col = Campos.Columns.IndexOf(T.Nombre)
        If Col = -1 Then Exit Sub

        If Not Copiando_Dt_Mk And Not Buscando And (Es_Alta Or Es_Modi Or Not Hay_Lista Or (T.Lis <> "" And Not Deshabilita_Cambio_Grid)) Then
            Campos.Columns(Col).Caption = Set_Campos_Mod(Campos.Columns(Col).Caption, True, T.Nombre)
        End If

        If Buscando Or Desactiva_Acciones_Cambios Or Acciones_Cambio Is Nothing Then Exit Sub
        If Col > UBound(Acciones_Cambio) OrElse Cadena(Acciones_Cambio(Col)) = "" Then Exit Sub
        ' A field's change actions don't run again while they are running (a formula may write
        ' the field that feeds it).
        If InStr(Procesando_Cambios, "|" & T.Nombre & "|") > 0 Then Exit Sub
        Procesando_Cambios = Procesando_Cambios & "|" & T.Nombre & "|"
        Try
            Procesa_Acciones(Acciones_Cambio(Col))
        Finally
            Procesando_Cambios = Replace(Procesando_Cambios, "|" & T.Nombre & "|", "")
        End Try
    End Sub

    ''' <summary>Fields whose change actions are running.</summary>
    Private Procesando_Cambios As String = ""

    ''' <summary>
    ''' A key typed in a field: Enter doesn't reach single-line fields (it moves to the next field in
    ''' KeyDown); in number fields, outside searches, the keypad's decimal key gives the decimal
    ''' separator and letters are refused.
    ''' </summary>
    Private Sub Text_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim T As MiTextbox = CType(sender, MiTextbox)
        Dim Separador As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        UltimoSegundoTecleado = Date.Now
        If e.KeyChar = Chr(13) And Not T.Multiline Then
            e.Handled = True
            Exit Sub
        End If
        If T.Tip <> "N" Or Buscando Or T.ReadOnly Then Exit Sub
        If Punto_Coma And (e.KeyChar = "." Or e.KeyChar = ",") Then
            e.KeyChar = CChar(Separador)
        ElseIf Char.IsLetter(e.KeyChar) And T.Wi1 = "" Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps VisSN, the visibility the screen gave the field, in step when the field itself is
    ''' shown or hidden; a change that only comes from its page being shown or hidden doesn't count.
    ''' </summary>
    Private Sub Text_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim T As MiTextbox = CType(sender, MiTextbox)
        If Cargando Then Exit Sub
        If T.Parent IsNot Nothing AndAlso T.Parent.Visible Then T.VisSN = T.Visible
    End Sub

    ''' <summary>
    ''' Keys 1 to 9 (main row D1-D9 or keypad NumPad1-NumPad9) select that tab, when the screen has
    ''' it and the focus is not in a field being edited.
    ''' </summary>
    Private Sub Activa_Tab_Tecla(ByVal Tecla As Integer)
        Dim Pestaña As Integer
        If Not Permite_ActivaTab_Teclado Or Tabs = 0 Or Tab Is Nothing Then Exit Sub
        If Tecla >= Keys.NumPad1 And Tecla <= Keys.NumPad9 Then
            Pestaña = Tecla - Keys.NumPad0
        ElseIf Tecla >= Keys.D1 And Tecla <= Keys.D9 Then
            Pestaña = Tecla - Keys.D0
        Else
            Exit Sub
        End If
        If Pestaña > Tab.TabPages.Count Then Exit Sub
        If InStr(TabOcultos, "|" & Pestaña & "|") <> 0 Then Exit Sub
        Tab.SelectedIndex = Pestaña - 1
    End Sub

    ''' <summary>
    ''' A field's Wi1 names the button a pattern typed in it presses (usually the lookup of the linked
    ''' table). True when that button exists and can be pressed; Boton_Wi1 gets its name.
    ''' </summary>
    Private Function Cumple_Wi1(ByVal Wi1 As String, ByRef Boton_Wi1 As String) As Boolean
        Dim Nombre As String = Trim(Cadena(Wi1))
        If InStr(Nombre, "@") > 0 Or InStr(Nombre, "!") > 0 Then Nombre = Traduce_Campos(Nombre, False)
        If Nombre = "" OrElse Not Existe_Boton(Nombre) Then Return False
        If Not Boton(Nombre).Enabled Then Return False
        Boton_Wi1 = Nombre
        Return True
    End Function

End Class
