' Builds screen controls at run time from definition rows selected by the current screen name in
' Pantalla. Picture boxes come from DsGRA rows and group boxes with radio buttons come from DsCUA
' rows. Each control goes on the form or on a tab page given by a one-based tab number, where 0
' means the form itself. AddCuadros also adds one string column per group to Cuadros and registers
' groups and radios in MCua/ICua and MOpt/IOpt. Manejador then attaches event handlers to the
' control arrays and grids, which must already be filled, and the button mouse-over handlers
' enlarge and restore fonts.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the pictures of type "03" defined for this screen. Rows with fewer than seven parts, or
    ''' of any other type, are ignored.
    ''' </summary>
    Private Sub AddOtrosGraficos()
        ' The filter text is built by concatenating Pantalla, so only rows whose FRMGRA equals it
        ' are returned; with no rows UBound gives -1 and the loop body never runs.
        Dim Fila() As System.Data.DataRow = DsGRA.Tables(0).Select("FRMGRA = '" & Pantalla & "'")
        Dim Partes() As String
        Dim Ind As Short
        Dim Tab_Item As Integer

        For Ind = 0 To UBound(Fila)
            Partes = Get_Campos_Coma(Fila(Ind)("GRAGRA"))
            ' More than five as the upper bound means at least seven parts: part 1 is the type, 2
            ' the array slot, 3 and 4 the location, 5 and 6 the size. For example, parts (…, "03",
            ' "4", "10", "20", "100", "50") give slot 4 at (10,20), sized 100 by 50.
            If UBound(Partes) > 5 Then
                Select Case Partes(1)
                    Case "03"
                        ' MIma and IndexIma grow together and keep their contents, so both can
                        ' always be indexed by the slot; with an upper bound of 3 and slot 5, both
                        ' become 0..5. They never shrink, and a repeated slot replaces the earlier
                        ' picture box in the array.
                        If CDbl(Partes(2)) > UBound(MIma) Then
                            ReDim Preserve MIma(CInt(Partes(2)))
                            ReDim Preserve IndexIma(CInt(Partes(2)))
                        End If
                        MIma(Partes(2)) = New System.Windows.Forms.PictureBox
                        MIma(Partes(2)).Size = New System.Drawing.Size(Partes(5), Partes(6))
                        MIma(Partes(2)).Location = New System.Drawing.Point(Partes(3), Partes(4))
                        MIma(Partes(2)).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
                        MIma(Partes(2)).SizeMode = PictureBoxSizeMode.StretchImage
                        ' TABGRA 0 places the picture on the form, and n places it on
                        ' TabPages(n-1); IndexIma keeps its position within whichever container
                        ' received it.
                        Tab_Item = Fila(Ind)("TABGRA")
                        If Tab_Item = 0 Then
                            Me.Controls.Add(MIma(Partes(2)))
                            IndexIma(Partes(2)) = Me.Controls.IndexOf(MIma(Partes(2)))
                        Else
                            Tab.TabPages(Tab_Item - 1).Controls.Add(MIma(Partes(2)))
                            IndexIma(Partes(2)) = Tab.TabPages(Tab_Item - 1).Controls.IndexOf(MIma(Partes(2)))
                        End If
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates one MiGroupBox per DsCUA row for this screen, fills it with up to ten radio buttons,
    ''' and records it in Cuadros, MCua and ICua; radio indices run on across groups through OptCol.
    ''' </summary>
    Private Sub AddCuadros()
        Dim Grupo As New MiGroupBox
        Dim Radio As New MiRadioButton
        Dim Ind, CuaFil As Short
        Dim Colum As Short
        Dim Tab_Item As Short
        Dim Elemento As String
        Dim Partes() As String
        Dim CuaCol As Short = -1
        Dim OptCol As Short = -1
        Dim NombreCampo, strNombreCuadro, MiFont As String
        Dim MiFontStyle As FontStyle
        ' Cuadros is recreated on every call, so columns from an earlier build are discarded.
        Cuadros = New DataTable("CUADROS")
        Dim Fila() As System.Data.DataRow = DsCUA.Tables(0).Select("FRMCUA = '" & Pantalla & "'")

        For CuaFil = 0 To UBound(Fila)
            With Fila(CuaFil)
                Grupo = New MiGroupBox
                Grupo.Nombre = .Item("NOMCUA")
                Grupo.Name = Grupo.Nombre
                Grupo.Text = Cadena(.Item("TXTCUA"))
                If Glo_Idioma Then Grupo.Text = Idioma(Grupo.Text)

                ' A row is skipped entirely, with no group, column or array entry, only when the
                ' screen is "U-CONFIG" and the machine name equals Glo_Alumno_Practicas.
                If Pantalla <> "U-CONFIG" OrElse System.Environment.MachineName <> Glo_Alumno_Practicas Then
                    ' Design coordinates and sizes pass through Resolu with the original screen
                    ' size and a tag naming the kind of value being scaled.
                    Grupo.Location = New System.Drawing.Point(Resolu(.Item("POXCUA"), "X", PantaOriginalX, PantaOriginalY, "GROUPBOXLOCATION"), Resolu(.Item("POYCUA"), "Y", PantaOriginalX, PantaOriginalY, "GROUPBOXLOCATION"))
                    Grupo.Size = New System.Drawing.Size(Resolu(.Item("TAXCUA"), "X", PantaOriginalX, PantaOriginalY, "GROUPBOXSIZE"), Resolu(.Item("TAYCUA"), "Y", PantaOriginalX, PantaOriginalY, "GROUPBOXSIZE"))
                    If Version11(EstFrm) Then Grupo.BackColor = MiColor("502", "", "")
                    Grupo.Act = Cadena(.Item("ACTCUA"))
                    If Grupo.Act = "N" Then Grupo.Enabled = False

                    ' FTICUA codes 1 to 9 choose a style; 3 or any unlisted code leaves Regular.
                    If Not Nada(.Item("FNOCUA"), False) Then
                        MiFont = .Item("FNOCUA")
                        MiFontStyle = FontStyle.Regular
                        If .Item("FTICUA") = "1" Then MiFontStyle = FontStyle.Bold
                        If .Item("FTICUA") = "2" Then MiFontStyle = FontStyle.Italic
                        If .Item("FTICUA") = "3" Then MiFontStyle = FontStyle.Regular
                        If .Item("FTICUA") = "4" Then MiFontStyle = FontStyle.Strikeout
                        If .Item("FTICUA") = "5" Then MiFontStyle = FontStyle.Underline
                        If .Item("FTICUA") = "6" Then MiFontStyle = FontStyle.Bold Or FontStyle.Underline
                        If .Item("FTICUA") = "7" Then MiFontStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
                        If .Item("FTICUA") = "8" Then MiFontStyle = FontStyle.Italic Or FontStyle.Underline
                        If .Item("FTICUA") = "9" Then MiFontStyle = FontStyle.Bold Or FontStyle.Italic
                        ' A zero size becomes 8 and is then enlarged by CuaFontSize percent,
                        ' written back into the row: 8 with CuaFontSize 25 becomes 10 before
                        ' scaling.
                        If Valor(.Item("FTACUA")) = 0 Then .Item("FTACUA") = "8"
                        If CuaFontSize Then .Item("FTACUA") *= (1 + (CuaFontSize / 100))
                        Grupo.Font = New System.Drawing.Font(MiFont, Resolu(.Item("FTACUA"), "X", PantaOriginalX, PantaOriginalY, "GROUPFONTSIZE"), MiFontStyle)
                    Else
                        ' With no font name, the group keeps its current family and only its size
                        ' is scaled.
                        Grupo.Font = New System.Drawing.Font(Grupo.Font.Name, Resolu(Grupo.Font.Size, "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), FontStyle.Regular)
                    End If

                    ' Options come from columns O01CUA to O10CUA; empty ones are skipped, and an
                    ' option with fewer than eight parts only raises a message.
                    For Ind = 1 To 10
                        Colum = Fila(CuaFil).Table.Columns.IndexOf("O" & Format(Ind, "00") & "CUA")
                        Elemento = Cadena(.Item(Colum))
                        If Elemento <> "" Then
                            Partes = Get_Partes(Elemento)
                            If UBound(Partes) >= 7 Then
                                Radio = New MiRadioButton
                                Radio.TabStop = False
                                ' The radio name is the group name plus a two-digit index, so
                                ' option 3 of group "G1" is "G103".
                                Radio.Nombre = Grupo.Nombre & Format(Ind, "00")
                                Radio.Name = Radio.Nombre
                                Radio.Text = Traduce_Parametros(Partes(1))
                                If Glo_Idioma Then Radio.Text = Idioma(Radio.Text)
                                Radio.Font = Grupo.Font
                                Radio.Location = New System.Drawing.Point(Resolu(Partes(2), "X", PantaOriginalX, PantaOriginalY, "OPTIONLOCATION"), Resolu(Partes(3), "Y", PantaOriginalX, PantaOriginalY, "OPTIONLOCATION"))
                                Radio.Size = New System.Drawing.Size(Resolu(Partes(4), "X", PantaOriginalX, PantaOriginalY, "OPTIONSIZE"), Resolu(Partes(5), "Y", PantaOriginalX, PantaOriginalY, "OPTIONSIZE"))
                                Radio.Act = Cadena(Partes(6))
                                Radio.Des = Cadena(Partes(7))
                                If Grupo.Act = "N" Then Radio.Enabled = False
                                ' When the action's second part starts with FUN-ASIG, a field name
                                ' is cut from characters 16 to 35 of a further part and stripped
                                ' of # and @. If Campos has that column, the group's refresh
                                ' action is appended to that field's Acciones_Cambio once per
                                ' group. CuaCol+1 is the slot this group will take in MCua,
                                ' because CuaCol is incremented only after the group is finished.
                                NombreCampo = Get_Partes(Partes(6))(1)
                                If Mid(Cadena(NombreCampo), 1, 8) = "FUN-ASIG" Then
                                    strNombreCuadro = Replace(Replace(Trim(Mid(Cadena(Get_Campos(NombreCampo)(1)), 16, 20)), "#", ""), "@", "")
                                    If Campos.Columns.IndexOf(strNombreCuadro) > -1 Then
                                        If InStr(Acciones_Cambio(Campos.Columns.IndexOf(strNombreCuadro)), Grupo.Nombre) <= 0 Then
                                            Acciones_Cambio(Campos.Columns.IndexOf(strNombreCuadro)) = Acciones_Cambio(Campos.Columns.IndexOf(strNombreCuadro)) & "(FUN-ACTUCUADRO=" & Grupo.Nombre & "|" & strNombreCuadro & ")"
                                            Texto(strNombreCuadro).Cua = CuaCol + 1
                                        End If
                                    End If
                                End If
                                ' The tooltip shows the radio's raw action text.
                                ToolTip1.SetToolTip(Radio, Cadena(Partes(6)))

                                Grupo.Controls.Add(Radio)
                                AddHandler Radio.CheckedChanged, AddressOf RadioChanged

                                ' MOpt grows by one for each radio, so MOpt(k) is the k-th radio
                                ' created on the screen.
                                OptCol = OptCol + 1
                                ReDim Preserve MOpt(OptCol)
                                IOpt.Add(OptCol, Radio.Nombre)
                                MOpt(OptCol) = Radio
                            Else
                                MsgBox("Definición inválida de cuadro " & .Item("NOMCUA"), MsgBoxStyle.Information Or MsgBoxStyle.SystemModal)
                            End If
                        End If
                    Next
                    Dim NewColum As New DataColumn
                    NewColum.DataType = System.Type.GetType("System.String")
                    NewColum.ColumnName = Grupo.Nombre
                    ' The caption is the two-digit tab number followed by the five-digit index in
                    ' the container; tab 2 and index 7 give "0200007".
                    Tab_Item = Val(.Item("TABCUA"))
                    If Tab_Item = 0 Then
                        Me.Controls.Add(Grupo)
                        NewColum.Caption = formato(.Item("TABCUA"), "00", 0) & formato(Me.Controls.IndexOf(Grupo), "00000", 0)
                    Else
                        Tab.TabPages(Tab_Item - 1).Controls.Add(Grupo)
                        NewColum.Caption = formato(.Item("TABCUA"), "00", 0) & formato(Tab.TabPages(Tab_Item - 1).Controls.IndexOf(Grupo), "00000", 0)
                    End If
                    Cuadros.Columns.Add(NewColum)
                    ' Hidden groups are still added and registered, so their columns and array
                    ' slots exist.
                    If Cadena(.Item("VISCUA")) = "N" Then
                        Grupo.Visible = False
                    End If

                    CuaCol = CuaCol + 1
                    ReDim Preserve MCua(CuaCol)
                    ICua.Add(CuaCol, Grupo.Nombre)
                    MCua(CuaCol) = Grupo
                End If
            End With
        Next
        ' Each array gets one trailing empty slot; with three groups MCua spans 0..3 and MCua(3)
        ' is Nothing, and with no groups MCua(0) is the only, empty, slot.
        CuaCol = CuaCol + 1
        ReDim Preserve MCua(CuaCol)
        OptCol = OptCol + 1
        ReDim Preserve MOpt(OptCol)
    End Sub

    ''' <summary>
    ''' Attaches handlers with AddHandler and never removes any, so a second call would make every
    ''' handler fire twice.
    ''' </summary>
    Private Sub Manejador()
        Dim f As Short
        ' The upper bound minus one leaves out each array's last slot, as the MBot and MTxt loops
        ' both do.
        For f = 0 To UBound(MBot) - 1
            AddHandler MBot(f).Click, AddressOf Boton_Click
            AddHandler MBot(f).Enter, AddressOf Boton_GotFocus
            ' The mouse-over font change is wired only for Version11 forms when
            ' Glo_DesarrolloBraletro is off.
            If (Version11(EstFrm) And Not Glo_DesarrolloBraletro) Then
                AddHandler MBot(f).MouseEnter, AddressOf Boton_MouseEnter
                AddHandler MBot(f).MouseLeave, AddressOf Boton_MouseLeave
            End If
        Next

        For f = 0 To UBound(MTxt) - 1
            ' Text boxes with an empty Lis get the plain text handlers; the others get the grid
            ' variants plus KeyUp, while VisibleChanged and KeyPress are shared.
            If MTxt(f).Lis = "" Then
                AddHandler MTxt(f).VisibleChanged, AddressOf Text_VisibleChanged
                AddHandler MTxt(f).TextChanged, AddressOf Text_TextChanged
                AddHandler MTxt(f).KeyPress, AddressOf Text_KeyPress
                AddHandler MTxt(f).KeyDown, AddressOf Text_KeyDown
                AddHandler MTxt(f).LostFocus, AddressOf Text_LostFocus
                AddHandler MTxt(f).GotFocus, AddressOf Text_GotFocus
            Else
                AddHandler MTxt(f).VisibleChanged, AddressOf Text_VisibleChanged
                AddHandler MTxt(f).TextChanged, AddressOf GridText_TextChanged
                AddHandler MTxt(f).KeyPress, AddressOf Text_KeyPress
                AddHandler MTxt(f).KeyDown, AddressOf GridText_KeyDown
                AddHandler MTxt(f).KeyUp, AddressOf GridText_KeyUp
                AddHandler MTxt(f).LostFocus, AddressOf GridText_LostFocus
                AddHandler MTxt(f).GotFocus, AddressOf GridText_GotFocus
            End If
            AddHandler MTxt(f).DoubleClick, AddressOf Text_DoubleClick
            AddHandler MTxt(f).Click, AddressOf Text_Click
            AddHandler MTxt(f).ReadOnlyChanged, AddressOf Text_ReadOnlyChanged
        Next

        If Tabs > 0 Then AddHandler Tab.SelectedIndexChanged, AddressOf TabControl_SelectedIndexChanged
        If Hay_Lista Then
            AddHandler Lista.Enter, AddressOf Lista_Enter
            AddHandler Lista.Leave, AddressOf Lista_Leave
            AddHandler Lista.Click, AddressOf Lista_Click
            AddHandler Lista.MouseDown, AddressOf Lista_MouseDown
            AddHandler Lista.Scroll, AddressOf Lista_Scroll
            AddHandler Lista.GotFocus, AddressOf Lista_GotFocus
            AddHandler Lista.CurrentCellChanged, AddressOf Lista_CurrentCellChanged
            AddHandler Lista.DoubleClick, AddressOf Lista_DoubleClick
        End If

        For f = 1 To Tot_Grids       'Empiezo en 1 pq el MÁXIMO coincide con el Grid[0]
            AddHandler Grid(f).Enter, AddressOf Grid_Enter
            AddHandler Grid(f).Click, AddressOf Grid_Click
            AddHandler Grid(f).MouseDown, AddressOf Grid_MouseDown
            AddHandler Grid(f).Scroll, AddressOf Grid_Scroll
            AddHandler Grid(f).GotFocus, AddressOf Grid_GotFocus
            AddHandler Grid(f).CurrentCellChanged, AddressOf Grid_CurrentCellChanged
            AddHandler Grid(f).DoubleClick, AddressOf Grid_DoubleClick
        Next

        ' In design mode, every label gets MouseUp, including its last slot, while buttons again
        ' leave out the last one.
        If Glo_Diseño Then
            For f = 0 To UBound(MLbl)
                AddHandler MLbl(f).MouseUp, AddressOf Label_MouseUp
            Next

            For f = 0 To UBound(MBot) - 1
                AddHandler MBot(f).MouseUp, AddressOf Boton_MouseUp
            Next
        End If

        ' Both message boxes share one TextChanged handler.
        AddHandler Msg2.TextChanged, AddressOf MSG_Text_TextChanged
        AddHandler Msg1.TextChanged, AddressOf MSG_Text_TextChanged
    End Sub

    Private Sub Boton_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The sender is late-bound, so fta and font are looked up at run time. The stored size
        ' grows by 10%, so 10 becomes 11, and an empty value falls back to 7.
        Dim FuenteGrande As Single = sender.fta * 1.1
        If Nada(FuenteGrande, True) Then FuenteGrande = "7"
        Dim Fuente As String = sender.font.fontfamily.ToString
        ' EstFrm "W" uses the size as it is; other styles pass it through Resolu.
        If EstFrm = "W" Then
            sender.font = New Font(Fuente, FuenteGrande, FontStyle.Bold)
        Else
            sender.font = New Font(Fuente, Resolu(FuenteGrande, "X", PantaOriginalX, PantaOriginalY, "BOTFONTSIZE"), FontStyle.Bold)
        End If
    End Sub

    Private Sub Boton_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Leaving restores the stored fta size, or 7 if empty, and rebuilds the style from fti,
        ' where code 3 or an empty value means Regular.
        Dim FuenteGrande As Single = sender.fta
        If Nada(FuenteGrande, True) Then FuenteGrande = 7
        Dim Fuente As String = sender.font.fontfamily.ToString
        Dim MiFontStyle As FontStyle
        ' When the family name counts as empty, the font is left in its enlarged bold state.
        If Not Nada(Fuente, False) Then
            If sender.fti = "1" Then MiFontStyle = FontStyle.Bold
            If sender.fti = "2" Then MiFontStyle = FontStyle.Italic
            If (sender.fti = "3" Or Nada(sender.fti, False)) Then MiFontStyle = FontStyle.Regular
            If sender.fti = "4" Then MiFontStyle = FontStyle.Strikeout
            If sender.fti = "5" Then MiFontStyle = FontStyle.Underline
            If sender.fti = "6" Then MiFontStyle = FontStyle.Bold Or FontStyle.Underline
            If sender.fti = "7" Then MiFontStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
            If sender.fti = "8" Then MiFontStyle = FontStyle.Italic Or FontStyle.Underline
            If sender.fti = "9" Then MiFontStyle = FontStyle.Bold Or FontStyle.Italic

            If EstFrm = "W" Then
                sender.Font = New Font(Fuente, FuenteGrande, MiFontStyle)
            Else
                sender.Font = New Font(Fuente, Resolu(FuenteGrande, "X", PantaOriginalX, PantaOriginalY, "BOTFONTSIZE"), MiFontStyle)
            End If
        End If
    End Sub

    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!!
    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!
    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!
    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!
    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!
    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!
    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!
    'MUY IMPORTANTE!!! Si cambia algo no olvidar hacerlo en GET_OBJETOS!!


End Class
