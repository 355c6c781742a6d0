' Builds the buttons of the current screen (Pantalla) in up to three passes: an optional CONFIG
' button, then one button per DsBOT row whose FRMBOT matches, read in TABBOT then ORDBOT order,
' then a calendar button beside each MTxt entry whose Tip is "F". Each table button gets its
' position and size through Resolu, then its text, action fields, enabling from authorisation
' checks, an image, colours and font, and is placed on the form or on a tab page. Every button
' that is placed gets a Botones column captioned with its tab and control index. It is also
' appended to MBot, with its position added to IBot under its name. Calendar buttons take their
' colours from ABRE buttons already registered.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Works only through form fields. It reads DsBOT, MTxt, Campos, Tabs and the screen
    ''' parameters, and fills Botones, MBot, IBot, Fas_Bot, Grids_Con_Botones and the Ind_ control
    ''' indexes. The calendar pass near the end looks up MBot entries and their Botones columns,
    ''' which the table pass fills, so the two loops must keep this order.
    ''' </summary>
    Private Sub AddBotones()
        Dim Bot As MiButton
        Dim Imagen As System.Windows.Forms.PictureBox
        Dim Llave As String
        Dim FichCol As String
        Dim FoNtFi As System.Drawing.FontStyle
        Dim Col As System.Data.DataColumn
        ' Punter is the last used index of MBot. It starts at -1 and is raised before each store,
        ' so during both loops it always equals UBound(MBot).
        Dim Punter As Short
        ' Vuelta is the tab number of the button being placed, with 0 meaning the form itself. It
        ' is forced back to 0 when Tabs is 0, and the captions written later use it to choose
        ' between the form's controls and a tab page's controls.
        Dim Vuelta As Short
        ' Sigue becomes False only when a button's tab number is beyond Tabs. The button is then
        ' still configured but never added to a container, to Botones or to MBot.
        Dim Sigue As Boolean
        Dim Val1 As Short
        Dim Indi As Short
        Dim SelecRows As DataRow()
        ' Cogido means an image may be assigned to the current button, and Cogido1 means one has
        ' been assigned. Each image test below runs only while Cogido1 is False, so the first
        ' matching test wins and later tests are skipped.
        Dim Cogido As Boolean
        Dim Cogido1 As Boolean
        Dim BotC() As Color
        Dim FontBC() As Color
        Dim I1 As Short
        ' Slots 0 to 20 hold the calendar-button colours for each tab number. They are seeded with
        ' the form's own BackColor and ForeColor, and the calendar pass treats a slot still equal
        ' to BackColor as not yet resolved.
        ReDim BotC(20)
        ReDim FontBC(20)
        For Val1 = 0 To 20
            BotC(Val1) = BackColor
            FontBC(Val1) = ForeColor
        Next
        ' With Punter at -1, ReDim gives MBot no elements, so the first button stored lands at
        ' index 0 after the increment.
        Punter = -1
        ReDim MBot(Punter)
        Dim stream As IO.MemoryStream
        Dim bytearray As Byte()
        Dim FONBOT As Single
        ' RESTAMBOT is read as a percentage that scales every button font below. For example, a
        ' value of 10 turns an 8 point size into 8 × 1.1 = 8.8; a blank parameter leaves RestRed
        ' at 0 and sizes unchanged.
        Dim RestRed As Single = 0
        If Not Nada(Par("RESTAMBOT"), False) Then
            RestRed = Valor(Par("RESTAMBOT"))
        End If
        ' A new table replaces any previous one, so every column added here belongs to the current
        ' build; the duplicate-name check further down relies on this.
        Botones = New DataTable("BOTONES")
        ' The CONFIG button exists only on the initial screen, in Glo_Diseño mode and when Glo_Pda
        ' is off. It is built by hand rather than from a DsBOT row.
        If Pantalla = Pantalla_Inicial And Not Glo_Pda And Glo_Diseño Then
            Bot = New MiButton
            Bot.Nombre = "CONFIG"
            Bot.Name = Bot.Nombre
            ' The position uses 55 percent of the form width and is not passed through Resolu. On
            ' a form 1000 wide it sits at x = 550, y = 20, with a fixed size of 250 by 40.
            Bot.Location = New System.Drawing.Point(Me.Width * 0.55, 20)
            Bot.Size = New System.Drawing.Size(250, 40)
            Bot.Text = ""
            Bot.BackColor = MiColor("801", "", Pantalla)
            Bot.ForeColor = Color.White
            Bot.TextAlign = ContentAlignment.MiddleCenter
            Bot.FlatStyle = FlatStyle.Flat
            Bot.FlatAppearance.BorderSize = 0

            ToolTip1.SetToolTip(Bot, Bot.Nombre & ":" & "CONFIG PANTALLAS")
            Bot.Visible = True
            Bot.VisSN = True
            Bot.Act = "S"
            Bot.Enabled = True
            ' Fta records the default font size after Resolu scaling on the X axis; the font
            ' actually shown is not changed here.
            Bot.Fta = Resolu(Bot.Font.Size, "X", PantaOriginalX, PantaOriginalY, "BOTFONTSIZE")
            Bot.Enl = "U-CONFIG"
            Col = New System.Data.DataColumn
            Col.ColumnName = Bot.Name
            Me.Controls.Add(Bot)
            Bot.BringToFront()
            Vuelta = 0
            ' The caption is the tab number as two digits followed by the control index formatted
            ' through formato with a five-digit pattern. For example, a button at form index 7
            ' gets "00" followed by the formatted 7. The calendar pass reads the first two
            ' characters back as the tab number.
            Col.Caption = Format(Vuelta, "00") & formato(Me.Controls.IndexOf(Bot), "00000", 0)
            Botones.Columns.Add(Col)
            ' Campos_Caption receives tab 0 and the same form control index used in the column
            ' caption, so both describe the same place.
            Bot.Caption = Campos_Caption(0, Me.Controls.IndexOf(Bot), "", "0")

            ' The registration pattern used for every button: grow MBot by one keeping earlier
            ' entries, add the new index to IBot under the button's name, then store the button.
            Punter = Punter + 1
            ReDim Preserve MBot(Punter)
            IBot.Add(Punter, Bot.Nombre)
            MBot(Punter) = Bot
        End If
        ' The filter builds a literal from Pantalla, and the sort on TABBOT then ORDBOT fixes the
        ' order in which buttons are added. That order in turn decides the control indexes written
        ' into the captions.
        SelecRows = DsBOT.Tables(0).Select("FRMBOT = '" & Pantalla & "'", "TABBOT,ORDBOT")
        ' When no row matches, Select returns an empty array whose UBound is -1, so the loop body
        ' never runs.
        For Y11 As Short = 0 To UBound(SelecRows)

            Dim Edo As DataRow = SelecRows(Y11)

            Bot = New MiButton
            Bot.Nombre = Edo!NOMBOT
            Bot.Name = Bot.Nombre
            If InStr(Bot.Name, "SCRAP") > 0 Then
                DepuraTxt = ""
            End If
            ' Tool buttons (HER- prefix), and IMPRIMIR on the M-ETI screen, on a form of type "M"
            ' under Version11, take their X from POXBOT × 1.75 without scaling, their Y through
            ' Resolu, and their raw size. For example, POXBOT 100 gives x = 175.
            If (Mid$(Bot.Nombre, 1, 4) = "HER-" Or (Bot.Nombre = "IMPRIMIR" And Pantalla = "M-ETI")) And Cadena(Fila_Frm(0)!TIPFRM) = "M" And Version11(EstFrm) Then
                Bot.Location = New Point(1.75 * Edo!POXBOT, Resolu(Edo!POYBOT, "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                Bot.Size = New Size(Edo!TAXBOT, Edo!TAYBOT)
            Else
                ' Every other button scales X position and width on the X axis and Y position and
                ' height on the Y axis, each through Resolu with its own tag for location or size.
                Bot.Location = New Point(Resolu(Edo!POXBOT, "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(Edo!POYBOT, "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                Bot.Size = New Size(Resolu(Edo!TAXBOT, "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(Edo!TAYBOT, "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            End If
            ' The empty Then branch skips all remaining setup for every button except CFGWEB on
            ' U-CONFIG when the machine name equals Glo_Alumno_Practicas. Such buttons are created
            ' but never added to a container, Botones or MBot.
            If Pantalla = "U-CONFIG" AndAlso (Environment.MachineName = Glo_Alumno_Practicas And Bot.Nombre <> "CFGWEB") Then
            Else
                ' The text first goes through Traduce_Campos, then through Idioma when Glo_Idioma
                ' is on. Idioma runs again after the function translation below, so text produced
                ' by Traduce_Funciones is also passed through it.
                Bot.Text = Traduce_Campos(Cadena(Edo!TXTBOT), False)
                If Glo_Idioma = True Then
                    Bot.Text = Idioma(Bot.Text)
                End If
                ' With Glo_FormatoPantallas at 1, HER-BAJ is moved to the right edge at Width −
                ' 1.5 × its width, keeping its Y. For example, a form 1000 wide and a button 40
                ' wide give x = 940.
                If Glo_FormatoPantallas = 1 And Bot.Name = "HER-BAJ" Then
                    Bot.Location = New Point(Me.Width - (1.5 * Bot.Size.Width), Bot.Location.Y)
                End If
                ' On PRIN-PORT, and only when one of the three Empresa checks is true, ACTSERREM
                ' and ACTSERLOC replace their table text with a status built from the SERVIDOR1 or
                ' SERVIDOR2 parameter.
                If Pantalla = "PRIN-PORT" Then
                    If Empresa("CALRATOR") Or Empresa("CELDA") Or Empresa("BRASADEX") Then
                        If Bot.Nombre = "ACTSERREM" Then
                            ' Element 2 of what Get_Campos returns for the parameter decides the
                            ' text. If it contains the literal tested here, that element is shown
                            ' between asterisks; otherwise a fixed message is shown.
                            If InStr(Get_Campos(Par("SERVIDOR1"))(2), "1466") > 0 Then
                                Bot.Text = " *** CONEXIÓN " & Get_Campos(Par("SERVIDOR1"))(2) & " *** "
                            Else
                                Bot.Text = " *** PREPARADO NUEVO REMOTO *** "
                            End If
                        End If
                        If Bot.Nombre = "ACTSERLOC" Then
                            If InStr(Get_Campos(Par("SERVIDOR2"))(2), "1466") > 0 Then
                                Bot.Text = " *** CONEXIÓN " & Get_Campos(Par("SERVIDOR2"))(2) & " *** "
                            Else
                                Bot.Text = " *** PREPARADO NUEVO LOCAL *** "
                            End If
                        End If
                    End If
                End If
                ' Text holding a FUN- token is handed to Traduce_Funciones, so the visible label
                ' can be computed rather than stored.
                If InStr(Bot.Text, "FUN-") > 0 Then Bot.Text = Traduce_Funciones(Bot.Text)
                If Glo_Idioma = True Then
                    Bot.Text = Idioma(Bot.Text)
                End If
                ' EMA-prefixed buttons whose text contains "@" are lowercased, so case changes
                ' made by the translations above do not alter what is shown.
                If Mid$(Bot.Nombre, 1, 3) = "EMA" And InStr(Bot.Text, "@") > 0 Then Bot.Text = LCase(Bot.Text)
                ' These fields are copied from the row as text through Cadena. Cam also has line
                ' breaks and parentheses stripped before storing; the authorisation checks below
                ' read Enl and Acc.
                Bot.Ac1 = Cadena(Edo!AC1BOT)
                Bot.Enl = Cadena(Edo!ENLBOT)
                Bot.Cam = Quita_Parentesis(Quita_Intros(Cadena(Edo!CAMBOT)))
                Bot.Acc = Cadena(Edo!ACCBOT)
                Bot.Act = Cadena(Edo!ACTBOT)
                Bot.Ord = Cadena(Edo!ORDBOT)
                ' The Version11 style centres the text and uses a flat style with no border. On
                ' PRIN screens the text is left-aligned instead and indented by four spaces.
                If Version11(EstFrm) Then
                    Bot.TextAlign = ContentAlignment.MiddleCenter
                    If Mid$(Pantalla, 1, 4) = "PRIN" Then
                        Bot.TextAlign = ContentAlignment.MiddleLeft
                        Bot.Text = "    " & Bot.Text
                    End If
                    Bot.FlatStyle = FlatStyle.Flat
                    Bot.FlatAppearance.BorderSize = 0
                End If
                ' Act "A" disables the button but keeps Act as "A", unlike the authorisation
                ' failures below, which also set Act to "N".
                If Bot.Act = "A" Then Bot.Enabled = False
                ' A button linked to a screen (Enl) that fails Pantalla_Autorizada is disabled and
                ' marked "N". The "560" written into COFBOT changes the DataRow itself, so it also
                ' reaches the back-colour step further down and stays in DsBOT.
                If Bot.Enl <> "" And Bot.Enl <> "AUTORIZADO" Then
                    If Not Pantalla_Autorizada(Sustituye_Pantalla(Bot.Enl)) Then
                        Edo!COFBOT = "560"
                        Bot.Enabled = False
                        Bot.Act = "N"
                    End If
                End If
                ' For non-HER buttons whose action opens a screen, the screen name is read from
                ' just after the 15-character "FUN-ABRE-PANTA=" up to the first ")" or "|", or to
                ' the end. For example, "(FUN-ABRE-PANTA=U-CLI|X)" has Indi 2, reading starts at
                ' position 17, and DD becomes "U-CLI". Only the first occurrence is checked.
                Indi = InStr(Bot.Acc, "FUN-ABRE-PANTA=")
                If Indi > 0 And Mid$(Bot.Name, 1, 4) <> "HER-" Then
                    Dim DD As String = ""
                    For Val1 = Indi + 15 To Len(Bot.Acc)
                        If Mid$(Bot.Acc, Val1, 1) = ")" Or Mid$(Bot.Acc, Val1, 1) = "|" Then
                            Exit For
                        End If
                        DD = DD & Mid$(Bot.Acc, Val1, 1)
                    Next
                    If Not Pantalla_Autorizada(Sustituye_Pantalla(DD)) Then
                        Edo!COFBOT = "560"
                        Bot.Enabled = False
                        Bot.Act = "N"
                    End If
                Else
                    ' When Pantallas_No is "*", every unlinked button on the initial or a PRIN
                    ' screen is disabled the same way. HER and SEM prefixes, EMA prefixes and the
                    ' named exceptions are exempt. All conditions are evaluated, because the
                    ' AndAlso sits among plain And operators.
                    If Pantallas_No = "*" And Bot.Enl = "" And Mid$(Bot.Nombre, 1, 3) <> "HER" AndAlso (Pantalla = Pantalla_Inicial Or InStr(Pantalla, "PRIN") > 0) And Mid$(Bot.Nombre, 1, 3) <> "SEM" And Bot.Nombre <> "ACTUASEM" And Mid$(Bot.Nombre, 1, 3) <> "EMA" And Bot.Nombre <> "WEBSOFYS" _
                     And Bot.Nombre <> "LOGO" And Bot.Nombre <> "YOUTUBE" Then
                        Edo!COFBOT = "560"
                        Bot.Enabled = False
                        Bot.Act = "N"
                    End If
                End If
                ' AUTORIZADO only exempts the button from the Enl check above. It is cleared
                ' afterwards, so it is never treated as a screen link.
                If Bot.Enl = "AUTORIZADO" Then
                    Bot.Enl = ""
                End If
                ' PASBOT goes through Traduce_Campos only when it holds a "!", otherwise it is
                ' kept verbatim.
                Bot.Pas = Cadena(Edo!PASBOT)
                If InStr(Bot.Pas, "!") > 0 Then
                    Bot.Pas = Traduce_Campos(Bot.Pas, False)
                End If
                Sigue = True
                ' Val reads the leading digits of TABBOT, so a blank value gives tab 0, the form
                ' itself.
                Vuelta = Val(Edo!TABBOT)
                If Version11(EstFrm) Then Bot.Cursor = Cursors.Hand
                ' Grid navigation buttons (first, last, add and delete line) are detected from
                ' Acc, except on screens starting U-PES-FAB. FichCol is reused here as scratch
                ' space for the parenthesis-free action.
                If Mid$(Pantalla, 1, 9) <> "U-PES-FAB" And (InStr(Bot.Acc, "FUN-PRIMER-LIN") > 0 Or InStr(Bot.Acc, "FUN-ULTIMA-LIN") > 0 _
                Or InStr(Bot.Acc, "FUN-AÑADELINEA") > 0 Or InStr(Bot.Acc, "FUN-BORRALINEA") > 0) Then
                    FichCol = Quita_Parentesis(Bot.Acc)
                    If Mid$(FichCol, 1, 4) = "FUN-" Or Mid$(FichCol, 1, 4) = "FUX-" Then
                        Dim NumGri As String
                        NumGri = ""
                        ' The grid key starts at position 16, right after the 15-character
                        ' function prefix, and ends before the next ")". With no ")" up to 10
                        ' characters are taken. For example, "FUN-ULTIMA-LIN=2" gives NumGri "2".
                        Indi = InStr(16, FichCol, ")")
                        If Indi > 0 Then
                            NumGri = Mid$(FichCol, 16, Indi - 16)
                        Else
                            NumGri = Mid$(FichCol, 16, 10)
                        End If
                        ' Only when NumGri passes Gi.Contains is the button shrunk to 25 by 25 and
                        ' moved onto the grid; otherwise it keeps the geometry from the table.
                        If Gi.Contains(NumGri) Then
                            Bot.TextAlign = ContentAlignment.MiddleLeft
                            Bot.FlatStyle = FlatStyle.Flat
                            Bot.FlatAppearance.BorderSize = 0
                            Bot.Size = New Size(25, 25)
                            Dim Despla As Integer = 10
                            Dim Despla1 As Integer = 0
                            ' FUX is mapped to FUN so both prefixes share the offsets. Despla is
                            ' an Integer, so halves round to even: 10, 20 + 37.5 = 57.5 becomes
                            ' 58, 30 + 75 = 105, and 40 + 112.5 = 152.5 becomes 152.
                            Select Case Replace(Mid$(FichCol, 1, 15), "FUX", "FUN")
                                Case "FUN-ULTIMA-LIN="
                                    Despla = 10 + (0 * Bot.Size.Width)
                                Case "FUN-PRIMER-LIN="
                                    Despla = 20 + (1.5 * Bot.Size.Width)
                                Case "FUN-AÑADELINEA="
                                    Despla = 30 + (3 * Bot.Size.Width)
                                Case "FUN-BORRALINEA="
                                    Despla = 40 + (4.5 * Bot.Size.Width)
                            End Select
                            ' POSICBOT "I" places the buttons Despla pixels right of the grid's
                            ' left edge. Any other value measures from the right edge instead. In
                            ' both cases Y is the grid's top.
                            If Par("POSICBOT") = "I" Then
                                Bot.Location = New Point(Despla + Grid(Gi(NumGri)).Location.X, Grid(Gi(NumGri)).Location.Y) 'LO NORMAL
                            Else
                                ' For example, a grid at X 100 that is 600 wide puts the last-line
                                ' button at 100 + 600 − 5 − 10 = 685.
                                Bot.Location = New Point(Grid(Gi(NumGri)).Location.X + Grid(Gi(NumGri)).Width - 5 - Despla, Grid(Gi(NumGri)).Location.Y)
                            End If
                            ' Each grid key is stored between commas so that "1" cannot match
                            ' inside "11". A key is appended at most once, giving a list such as
                            ' ",2,,5,".
                            If InStr(Grids_Con_Botones, "," & NumGri & ",") = 0 Then
                                Grids_Con_Botones = Grids_Con_Botones & "," & NumGri & ","
                            End If
                        End If
                    End If
                End If
                ' YOUTUBE gets its image from the embedded Base64 text T_YouTube. If IMABOT is
                ' also filled, the image block below resets Cogido1 and may replace this image.
                If Bot.Nombre = "YOUTUBE" Then
                    bytearray = Convert.FromBase64String(T_YouTube)
                    stream = New IO.MemoryStream()
                    stream.Write(bytearray, 0, bytearray.Length)
                    Bot.Image = Image.FromStream(stream, True, False)
                    Cogido1 = True

                    Bot.Image = Image.FromStream(stream, True, False)
                    Cogido1 = True
                    Cogido = True
                End If
                ' Tab 0, or a form without tabs, puts the button directly on the form. Vuelta is
                ' then reset to 0 so that the caption below indexes the form's controls.
                If Vuelta = 0 Or Tabs = 0 Then
                    Me.Controls.Add(Bot)
                    Vuelta = 0
                    ' A LOGO button with Existe_Logo gets a PictureBox of the same position and
                    ' size showing i_logo stretched, added to the same container as the button.
                    If Bot.Nombre = "LOGO" And Existe_Logo Then
                        Imagen = New System.Windows.Forms.PictureBox
                        Imagen.Location = Bot.Location
                        Imagen.Size = Bot.Size
                        Imagen.BorderStyle = BorderStyle.Fixed3D
                        Imagen.SizeMode = PictureBoxSizeMode.StretchImage
                        Imagen.Image = i_logo
                        Imagen.SendToBack()
                        Me.Controls.Add(Imagen)
                    End If
                ElseIf Vuelta <= Tabs Then
                    Tab.TabPages(Vuelta - 1).Controls.Add(Bot)
                    ' On tab 1 of a screen with Hay_Lista, the button is taken out of the Tab key
                    ' order.
                    If Vuelta = 1 And Hay_Lista Then
                        Bot.TabStop = False
                    End If
                    If Bot.Nombre = "LOGO" And Existe_Logo Then
                        Imagen = New System.Windows.Forms.PictureBox
                        Imagen.Location = Bot.Location
                        Imagen.Size = Bot.Size
                        Imagen.BorderStyle = BorderStyle.Fixed3D
                        Imagen.SizeMode = PictureBoxSizeMode.StretchImage
                        Imagen.Image = i_logo
                        Imagen.SendToBack()
                        Tab.TabPages(Vuelta - 1).Controls.Add(Imagen)
                    End If
                Else
                    If Glo_Desarrollo = True Or Glo_DesarrolloBraletro = True Then
                        MsgBox("AVISO: El botón " & Bot.Nombre & " está en una pestaña incorrecta (la " & Vuelta & ")", MsgBoxStyle.SystemModal)
                    End If
                    Sigue = False
                End If
                ' Only VISBOT "N" hides the button; any other value, including blank, leaves it
                ' visible. VisSN keeps the configured visibility separately from Visible.
                If Cadena(Edo!VISBOT) = "N" Then
                    Bot.Visible = False
                    Bot.VisSN = False
                Else
                    Bot.VisSN = True
                End If
                ' BORBOT codes 1 to 4 select Flat, Popup, Standard and System. Blank or other
                ' codes keep the style set so far.
                If Cadena(Edo!BORBOT) <> "" Then
                    If Cadena(Edo!BORBOT) = "1" Then
                        Bot.FlatStyle = FlatStyle.Flat
                    End If
                    If Cadena(Edo!BORBOT) = "2" Then
                        Bot.FlatStyle = FlatStyle.Popup
                    End If
                    If Cadena(Edo!BORBOT) = "3" Then
                        Bot.FlatStyle = FlatStyle.Standard
                    End If
                    If Cadena(Edo!BORBOT) = "4" Then
                        Bot.FlatStyle = FlatStyle.System
                    End If
                End If
                ' The colour codes go through MiColor, with the button name passed for context. A
                ' "560" written by the authorisation checks above is picked up here as the back
                ' colour.
                If Not Nada(Edo!COLBOT, False) Then
                    Bot.ForeColor = MiColor(Edo!COLBOT, "BOTON " & Bot.Nombre, Pantalla)
                End If
                If Not Nada(Edo!COFBOT, False) Then
                    Bot.BackColor = MiColor(Edo!COFBOT, "BOTON " & Bot.Nombre, Pantalla)
                End If
                ' The raw codes are kept on the button as text, including any "560" written above.
                Bot.Col = Cadena(Edo!COLBOT)
                Bot.Cof = Cadena(Edo!COFBOT)
                Bot.Amed = Edo!AMED
                ' The tooltip tells ABR-prefixed buttons (which includes ABRE) about F4 and
                ' CONS-prefixed ones about Shift+F4. Other buttons get link and default text,
                ' translated like the button text. The image block below may still overwrite the
                ' tooltip.
                If Mid$(Bot.Nombre, 1, 3) = "ABR" Then
                    ToolTip1.SetToolTip(Bot, Bot.Nombre & ":" & Cadena(Edo!ENLBOT) & "." & Cadena(Edo!DEFBOT) & " (F4 Buscar)")
                ElseIf Mid$(Bot.Nombre, 1, 4) = "CONS" Then
                    ToolTip1.SetToolTip(Bot, Bot.Nombre & ":" & Cadena(Edo!ENLBOT) & "." & Cadena(Edo!DEFBOT) & " (May+F4 Abrir)")
                Else
                    Dim DeFaU As String
                    DeFaU = Cadena(Edo!ENLBOT) & "." & Cadena(Edo!DEFBOT)
                    If InStr(DeFaU, "!") > 0 Then
                        DeFaU = Traduce_Campos(DeFaU, False)
                    End If
                    If Glo_Idioma = True Then
                        DeFaU = Idioma(DeFaU)
                    End If
                    ToolTip1.SetToolTip(Bot, Bot.Nombre & ":" & DeFaU)
                End If
                Bot.Def = Cadena(Edo!DEFBOT)
                ' The image block runs when IMABOT is filled or the name starts with HER-. A HER-
                ' button without IMABOT gets Cogido False, so no image is assigned, but its
                ' tooltip and Ind_ index are still set below.
                If Not Nada(Edo!IMABOT, False) Or Mid$(Bot.Name, 1, 4) = "HER-" Then
                    Cogido = True
                    If Nada(Edo!IMABOT, False) Then
                        Cogido = False
                    Else
                        ' When the application is not on drive C:, the stored path is uppercased
                        ' and its "C:" replaced with AppDrive. The change is written back into the
                        ' row.
                        If AppDrive <> "C:" Then
                            Edo!IMABOT = Replace(UCase(Edo!IMABOT), "C:", AppDrive)
                        End If
                    End If
                    Cogido1 = False
                    ' FichCol is the uppercased image spec after Procesa_Funcion. Every test below
                    ' is a substring match, so any path ending in a listed name counts; for
                    ' example, one ending in "XMAS.GIF" would match the MAS.GIF test.
                    FichCol = UCase(Quita_Parentesis(Procesa_Funcion(Cadena(Edo!IMABOT))))
                    If Not Cogido1 Then
                        ' For DESPLE.GIF, a button with no DEFBOT gets an "Abrir" tooltip naming
                        ' ENLBOT even when no image is assigned.
                        If InStr(FichCol, "DESPLE.GIF") <> 0 Then
                            If Nada(Cadena(Edo!DEFBOT), False) Then
                                ToolTip1.SetToolTip(Bot, "Abrir " & Cadena(Edo!ENLBOT))
                            End If
                            If Cogido Then
                                bytearray = Convert.FromBase64String(T_des)
                                stream = New IO.MemoryStream()
                                stream.Write(bytearray, 0, bytearray.Length)
                                Bot.Image = Image.FromStream(stream, True, False)
                                Cogido1 = True
                            End If
                        End If
                    End If
                    If Not Cogido1 Then
                        If InStr(FichCol, "CONSULP.GIF") <> 0 Then
                            If Cogido Then
                                bytearray = Convert.FromBase64String(T_conp)
                                stream = New IO.MemoryStream()
                                stream.Write(bytearray, 0, bytearray.Length)
                                Bot.Image = Image.FromStream(stream, True, False)
                                Cogido1 = True
                            End If
                        End If
                    End If
                    If Not Cogido1 Then
                        ' The print branch also catches every HER-IM-prefixed name. HER-IM1,
                        ' HER-IM2 and HER-IMP each have their own image, tooltip and Ind_ index;
                        ' any other match falls back to T_imp.
                        If InStr(FichCol, "IMPRIMIR.GIF") > 0 Or Mid$(Bot.Name, 1, 6) = "HER-IM" Then
                            If Bot.Nombre = "HER-IM1" Then
                                ToolTip1.SetToolTip(Bot, Cadena(Edo!DEFBOT))
                                If Cogido Then
                                    bytearray = Convert.FromBase64String(T_im1)
                                    stream = New IO.MemoryStream()
                                    stream.Write(bytearray, 0, bytearray.Length)
                                    Bot.Image = Image.FromStream(stream, True, False)
                                    Cogido1 = True
                                End If
                                ' The Ind_ indexes come from the form's own Controls. A button
                                ' placed on a tab page, or not placed at all, records -1.
                                Ind_Im1 = Me.Controls.IndexOf(Bot)
                            End If
                            If Bot.Nombre = "HER-IM2" Then
                                ToolTip1.SetToolTip(Bot, Cadena(Edo!DEFBOT))
                                If Cogido Then
                                    bytearray = Convert.FromBase64String(T_im2)
                                    stream = New IO.MemoryStream()
                                    stream.Write(bytearray, 0, bytearray.Length)
                                    Bot.Image = Image.FromStream(stream, True, False)
                                    Cogido1 = True
                                End If
                                Ind_Im2 = Me.Controls.IndexOf(Bot)
                            End If
                            If Bot.Nombre = "HER-IMP" Then
                                ToolTip1.SetToolTip(Bot, Cadena(Edo!DEFBOT))
                                If Cogido Then
                                    bytearray = Convert.FromBase64String(T_imp)
                                    stream = New IO.MemoryStream()
                                    stream.Write(bytearray, 0, bytearray.Length)
                                    Bot.Image = Image.FromStream(stream, True, False)
                                    Cogido1 = True
                                End If
                                Ind_Imp = Me.Controls.IndexOf(Bot)
                            End If
                            If Cogido And Not Cogido1 Then
                                bytearray = Convert.FromBase64String(T_imp)
                                stream = New IO.MemoryStream()
                                stream.Write(bytearray, 0, bytearray.Length)
                                Bot.Image = Image.FromStream(stream, True, False)
                                Cogido1 = True
                            End If
                        End If
                    End If
                    ' InStr returns a position, and VB combines it with the Booleans bitwise. With
                    ' Cogido1 False, −1 And (5 Or 0) gives 5, which is non-zero, so the block
                    ' runs; with Cogido1 True the result is 0.
                    If Not Cogido1 And (InStr(FichCol, "SALIR.GIF") Or (Bot.Name = "HER-SAL")) Then
                        If Cogido Then
                            If InStr(FichCol, "SALIR.GIF") Then
                                bytearray = Convert.FromBase64String(T_sal)
                                stream = New IO.MemoryStream()
                                stream.Write(bytearray, 0, bytearray.Length)
                                Bot.Image = Image.FromStream(stream, True, False)
                                Cogido1 = True
                            Else
                                ' For HER-SAL with an image other than SALIR.GIF, the file named
                                ' by FichCol is loaded from disk, with backslashes swapped for the
                                ' platform separator.
                                Bot.Image = Image.FromFile(Replace(FichCol, "\", IO.Path.DirectorySeparatorChar))
                                Cogido1 = True
                            End If
                        End If
                        ' The exit tooltip and Ind_Sal are set whether or not an image was
                        ' assigned.
                        If Bot.Nombre = "HER-SAL" Then
                            ToolTip1.SetToolTip(Bot, "Salir de pantalla " & Pantalla & ". Esc")
                            Ind_Sal = Me.Controls.IndexOf(Bot)
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "AYUDA.GIF") Or (Bot.Name = "HER-AYU")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_ayu)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-AYU" Then
                            ToolTip1.SetToolTip(Bot, "Ayuda - F1")
                            Ind_Ayu = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    ' Non-HER buttons under Version11 use T_altd, and HER-ALT or older styles use
                    ' T_alt. The BAJAS, ULTIMO and PRIMERO branches below follow the same rule
                    ' with their own pair.
                    If Not Cogido1 And (InStr(FichCol, "ALTAS.GIF") Or (Bot.Name = "HER-ALT")) Then
                        If Cogido Then
                            If Bot.Name <> "HER-ALT" And Version11(EstFrm) Then
                                bytearray = Convert.FromBase64String(T_altd)
                            Else
                                bytearray = Convert.FromBase64String(T_alt)
                            End If
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-ALT" Then
                            ToolTip1.SetToolTip(Bot, "Altas. Crear " & Fi1Frm & " --> F7")
                            Ind_Alt = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "ACEPTAR.GIF") Or (Bot.Name = "HER-ACE")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_ace)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                            If Bot.Name = "ENTRAOK" Then
                                MsgBox("TAMAÑO")
                            End If
                        End If
                        If Bot.Nombre = "HER-ACE" Then
                            ToolTip1.SetToolTip(Bot, "Aceptar la búsqueda o Refrescar Información --> F5")
                            Ind_Ace = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "BAJAS.GIF") Or (Bot.Name = "HER-BAJ")) Then
                        If Cogido Then
                            If Bot.Name <> "HER-BAJ" And Version11(EstFrm) Then
                                bytearray = Convert.FromBase64String(T_bajd)
                            Else
                                bytearray = Convert.FromBase64String(T_baj)
                            End If
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-BAJ" Then
                            ToolTip1.SetToolTip(Bot, "Borrar. Eliminar " & Fi1Frm & " --> F8")
                            Ind_Baj = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "ULTIMO.GIF") Or (Bot.Name = "HER-ULT")) Then
                        If Cogido Then
                            If Bot.Name <> "HER-ULT" And Version11(EstFrm) Then
                                bytearray = Convert.FromBase64String(T_ultd)
                            Else
                                bytearray = Convert.FromBase64String(T_ult)
                            End If
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-ULT" Then
                            ToolTip1.SetToolTip(Bot, "Último registro. Tecla Fin")
                            Ind_Ult = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "PRIMERO.GIF") Or (Bot.Name = "HER-PRI")) Then
                        If Cogido Then
                            If Bot.Name <> "HER-PRI" And Version11(EstFrm) Then
                                bytearray = Convert.FromBase64String(T_prid)
                            Else
                                bytearray = Convert.FromBase64String(T_pri)
                            End If
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-PRI" Then
                            ToolTip1.SetToolTip(Bot, "Primer registro. Tecla Inicio")
                            Ind_Pri = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    ' From COPIAR.GIF on, several images, such as COPIAR.GIF and the later ones,
                    ' have no HER- name tied to them and are matched only by their file name.
                    If Not Cogido1 And (InStr(FichCol, "COPIAR.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_cop)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "ENVIAR.GIF") Or (Bot.Name = "HER-ENV")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_env)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-ENV" Then
                            ToolTip1.SetToolTip(Bot, "Grabar y Enviar a la pantalla anterior --> F12")
                            Ind_Env = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "BUSCAR.GIF") Or (Bot.Name = "HER-BUS")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_bus)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-BUS" Then
                            ToolTip1.SetToolTip(Bot, "(Buscar para seleccionar " & Fi2Frm & " --> F4). (Buscar todo --> Mayús+F4)")
                            Ind_Bus = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "CANCELAR.GIF") Or (Bot.Name = "HER-CAN")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_can)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-CAN" Then
                            ToolTip1.SetToolTip(Bot, "Cancelar proceso actual --> F6")
                            Ind_Can = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "GRABAR.GIF") Or (Bot.Name = "HER-GRA")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_gra)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-GRA" Then
                            ToolTip1.SetToolTip(Bot, "Grabar " & Fi1Frm & " --> F10")
                            Ind_Gra = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "ANTERIOR.GIF") Or (Bot.Name = "HER-ANT")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_ant)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-ANT" Then
                            ToolTip1.SetToolTip(Bot, "Anterior registro. Tecla -")
                            Ind_Ant = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "SIGUIENT.GIF") Or (Bot.Name = "HER-SIG")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_sig)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-SIG" Then
                            ToolTip1.SetToolTip(Bot, "Siguiente registro. Tecla +")
                            Ind_Sig = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "MODIFICA.GIF") Or (Bot.Name = "HER-MOD")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_mod)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                        If Bot.Nombre = "HER-MOD" Then
                            ToolTip1.SetToolTip(Bot, "Modificar " & Fi1Frm & " --> F9")
                            Ind_Mod = Me.Controls.IndexOf(Bot)
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "MTEXTO.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_mtexto)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "BUSCARP.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_buscarp)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "ACEPTARP.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_aceptarp)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "IMPRIMIP.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_imprimip)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If

                    ' Under Version11, ACTUALIZ.GIF shows the same embedded image as ACTUALIP.GIF.
                    If Not Cogido1 And (InStr(FichCol, "ACTUALIZ.GIF")) Then
                        If Cogido Then
                            If Version11(EstFrm) Then
                                bytearray = Convert.FromBase64String(T_actualip)
                            Else
                                bytearray = Convert.FromBase64String(T_actualiz)
                            End If
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "MAS.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_mas)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "MENOS.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_menos)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "CONSUL.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_con)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "VERIMA.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_verima)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "EXCEL.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_excel)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "EMAIL.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_email)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "FICDOC.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_ficdoc)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "CAPTURA.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_captura)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "CANIMA.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_canima)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "ALTASP.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_altasp)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "CODBAR.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_codbar)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "IMAGEN.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_imagen)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "CALCU.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_calcu)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "CANCELAP.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_cancelap)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "WORD.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_word)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "GPS.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_gps)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If

                    If Not Cogido1 And (InStr(FichCol, "ARRIBA.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_arriba)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "ABAJO.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_abajo)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "ACTUALIP.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_actualip)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    If Not Cogido1 And (InStr(FichCol, "IMAGENES.GIF")) Then
                        If Cogido Then
                            bytearray = Convert.FromBase64String(T_imagenes)
                            stream = New IO.MemoryStream()
                            stream.Write(bytearray, 0, bytearray.Length)
                            Bot.Image = Image.FromStream(stream, True, False)
                            Cogido1 = True
                        End If
                    End If
                    ' When no known name matched, the spec is treated as a file path. If the file
                    ' does not exist, the button simply keeps no image and no error is raised.
                    If Not Cogido1 Then
                        ' A MESAS\ spec without an extension is completed under WsofysPath. For
                        ' example, "MESAS\M12" becomes WsofysPath & "\MESAS\M12.PNG".
                        If Mid$(FichCol, 1, 6) = "MESAS\" And InStr(FichCol, ".") = 0 Then
                            FichCol = WsofysPath & "\" & FichCol & ".PNG"
                        End If
                        If Existe_fic(FichCol, False) Then
                            ' N_MES buttons use the file as a stretched background with flat,
                            ' borderless styling and left text. All others show it as the button
                            ' Image.
                            If Mid$(Bot.Nombre, 1, 5) <> "N_MES" Then
                                Bot.Image = Image.FromFile(Replace(FichCol, "\", IO.Path.DirectorySeparatorChar))
                                Cogido1 = True
                            Else
                                Cogido1 = True
                                Bot.BackgroundImage = Image.FromFile(Replace(FichCol, "\", IO.Path.DirectorySeparatorChar))
                                Bot.BackgroundImageLayout = ImageLayout.Stretch
                                Bot.ImageAlign = ContentAlignment.MiddleRight
                                Bot.TextAlign = ContentAlignment.MiddleLeft
                                Bot.FlatStyle = FlatStyle.Flat
                                Bot.FlatAppearance.BorderSize = 0
                            End If
                        End If
                    End If
                End If
                ' A button with both image and text stacks them, image on top and text at the
                ' bottom. Text "SAT" moves the image left, and N_MES centres both.
                If Not Nada(Edo!IMABOT, False) And Not Nada(Edo!TXTBOT, False) Then
                    Bot.TextAlign = ContentAlignment.BottomCenter
                    Bot.ImageAlign = ContentAlignment.TopCenter
                    If Bot.Text = "SAT" Then Bot.ImageAlign = ContentAlignment.MiddleLeft
                    If Mid$(Bot.Nombre, 1, 5) = "N_MES" Then
                        Bot.TextAlign = ContentAlignment.MiddleCenter
                        Bot.ImageAlign = ContentAlignment.MiddleCenter
                    End If
                End If
                ' A non-zero ORTBOT sets TabOrd and TabIndex. Zero keeps the order given by the
                ' add sequence.
                If Valor(Edo!ORTBOT) <> 0 Then
                    Bot.TabOrd = Edo!ORTBOT
                    Bot.TabIndex = Bot.TabOrd
                End If
                FONBOT = 0
                ' A font name in FNOBOT rebuilds the font from FTIBOT style and FTABOT size.
                ' Otherwise only the size to record in Fta is computed, and the font shown stays
                ' as it was.
                If Not Nada(Edo!FNOBOT, False) Then
                    Llave = Edo!FNOBOT
                    ' FoNtFi is declared once for the whole method. An FTIBOT code outside 1 to 9
                    ' therefore keeps the style of the previous button that set one.
                    If Edo!FTIBOT = "1" Then FoNtFi = FontStyle.Bold
                    If Edo!FTIBOT = "2" Then FoNtFi = FontStyle.Italic
                    If Edo!FTIBOT = "3" Or Nada(Edo!FTIBOT, False) Then FoNtFi = FontStyle.Regular
                    If Edo!FTIBOT = "4" Then FoNtFi = FontStyle.Strikeout
                    If Edo!FTIBOT = "5" Then FoNtFi = FontStyle.Underline
                    If Edo!FTIBOT = "6" Then FoNtFi = FontStyle.Bold Or FontStyle.Underline
                    If Edo!FTIBOT = "7" Then FoNtFi = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
                    If Edo!FTIBOT = "8" Then FoNtFi = FontStyle.Italic Or FontStyle.Underline
                    If Edo!FTIBOT = "9" Then FoNtFi = FontStyle.Bold Or FontStyle.Italic
                    ' A zero or blank size is replaced by "8" in the row itself, so the Resolu
                    ' call and later readers see 8.
                    If Valor(Edo!FTABOT) = 0 Then Edo!FTABOT = "8"
                    ' Under Version11 the stored size is used as is; otherwise it is scaled with
                    ' Resolu on the X axis. For example, size 10 with RestRed 20 becomes 12 before
                    ' scaling is considered.
                    If Version11(EstFrm) Then
                        FONBOT = Edo!FTABOT
                    Else
                        FONBOT = Resolu(Edo!FTABOT, "X", PantaOriginalX, PantaOriginalY, "BOTFONTSIZE")
                    End If
                    If RestRed <> 0 Then
                        FONBOT = FONBOT * (1 + RestRed / 100)
                    End If
                    Bot.Font = New System.Drawing.Font(Llave, FONBOT, FoNtFi)
                Else
                    FONBOT = Bot.Font.Size
                    If RestRed <> 0 Then
                        FONBOT = FONBOT * (1 + RestRed / 100)
                    End If
                End If
                Bot.Fno = Cadena(Edo!FNOBOT)
                Bot.Fti = Cadena(Edo!FTIBOT)
                If Bot.Fti = "" Then
                    Bot.Fti = "3"
                End If
                ' If Nada reports the computed size as empty, Fta falls back to 7.
                If Nada(FONBOT, True) Then FONBOT = 7
                Bot.Fta = FONBOT
                ' Only placed buttons reach this point. The column is named after NOMBOT, and the
                ' caption uses the index within the container the button was added to.
                If Sigue Then
                    Col = New System.Data.DataColumn
                    Col.ColumnName = Edo!NOMBOT
                    If Vuelta = 0 Then
                        Col.Caption = Format(Vuelta, "00") & formato(Me.Controls.IndexOf(Bot), "00000", 0)
                        ' On the form, a name that already has a column aborts registration. The
                        ' button stays in the form's controls, but it gets no column and no MBot
                        ' entry, and GoTo Salir moves on to the next row.
                        If Botones.Columns.IndexOf(Col.ColumnName) = -1 Then
                            Botones.Columns.Add(Col)
                            Bot.Caption = Campos_Caption(0, Me.Controls.IndexOf(Bot), "", "0")
                        Else
                            MsgBox("AVISO: El botón " & Col.ColumnName & " ya existe." & vbCrLf & "Si tiene creada una preferencia NBOT para " & Pantalla & " y " & Col.ColumnName & " elimínela", MsgBoxStyle.SystemModal)
                            GoTo Salir
                        End If
                    Else
                        ' For tab buttons the index comes from the tab page's own Controls, so
                        ' captions on different tabs can share the same five-digit part.
                        Col.Caption = Format(Vuelta, "00") & formato(Tab.TabPages(Vuelta - 1).Controls.IndexOf(Bot), "00000", 0)
                        Botones.Columns.Add(Col)
                        Bot.Caption = Campos_Caption(Vuelta, Tab.TabPages(Vuelta - 1).Controls.IndexOf(Bot), "", "0")
                    End If
                    ' Users whose Glo_Usu starts with TAREAS see only HER-SAL, ACERCADE, ACTUV7
                    ' and ACTUV7T. The others are hidden but still registered.
                    If Mid$(Glo_Usu, 1, 6) = "TAREAS" And Bot.Nombre <> "HER-SAL" And Bot.Nombre <> "ACERCADE" And Bot.Nombre <> "ACTUV7" And Bot.Nombre <> "ACTUV7T" Then
                        Bot.Visible = False

                    End If
                    Punter = Punter + 1
                    ReDim Preserve MBot(Punter)
                    IBot.Add(Punter, Bot.Nombre)
                    MBot(Punter) = Bot
                End If
            End If
' Salir sits at the end of the loop body, so the GoTo above skips only the rest of the current
' row.
Salir:

        Next

        ' The loop stops at UBound(MTxt) − 1, so the last slot of MTxt is never visited.
        For X11 As Short = 0 To UBound(MTxt) - 1
            If MTxt(X11).Tip = "F" Then
                ' Each date field gets a 20-pixel-wide button flush with its right edge and of the
                ' same height. TabStop is off so Tab moves between fields, not calendars.
                Bot = New MiButton
                Bot.TabStop = False
                Bot.Nombre = "C_" & MTxt(X11).Nombre
                Bot.Name = Bot.Nombre
                Bot.FlatStyle = FlatStyle.Flat
                Bot.Location = New System.Drawing.Point(MTxt(X11).Location.X + MTxt(X11).Width, MTxt(X11).Location.Y)
                Bot.Size = New System.Drawing.Size(20, MTxt(X11).Height)
                ' The button links to U-CAL, and Cam passes the field name and the literal FECHA
                ' separated by "|".
                Bot.Enl = "U-CAL"
                Bot.Cam = MTxt(X11).Nombre & "|" & "FECHA"
                ' The popup position starts at the field's X and 20 below its Y. It shifts left
                ' 250 near the right edge, and up when it would overflow the bottom or pass 750.
                ' For example, a field at (900, 600) on a 1024×768 form gives POX 650 and POY 468.
                Dim POX As Integer = MTxt(X11).Location.X
                If POX > Size.Width - 300 Then POX = POX - 250
                Dim POY As Integer = MTxt(X11).Location.Y + 20
                If POY + 200 > Size.Height Then POY = Size.Height - 300
                If POY > 750 Then POY = MTxt(X11).Location.Y - 330
                Bot.Ac1 = "(FUN-ASIGNACION=!O-PAR1|" & POX & ")(FUN-ASIGNACION=!O-PAR2|" & POY & ")"
                Bot.Act = "S"
                ' The tab number comes from the caption of the field's Campos column through
                ' Campos_Tab, so the calendar lands on the same container as its field.
                Vuelta = Campos_Tab(Campos.Columns(Campos.Columns.IndexOf(MTxt(X11).Nombre)).Caption)
                If Vuelta = 0 Or Tabs = 0 Then
                    Me.Controls.Add(Bot)
                    Vuelta = 0
                    ' While slot 0 still holds the form's BackColor, the first ABRE button whose
                    ' caption starts with tab "00" lends its colours. Comparison is by ToString.
                    ' If none is found, the search repeats for the next calendar button.
                    If BotC(0).ToString = BackColor.ToString Then
                        For I1 = 0 To UBound(MBot)
                            If Mid$(MBot(I1).Nombre, 1, 4) = "ABRE" Then
                                If Val(Mid$(Botones.Columns(MBot(I1).Nombre).Caption, 1, 2)) = 0 Then
                                    BotC(0) = MBot(I1).BackColor
                                    FontBC(0) = MBot(I1).ForeColor
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    Bot.BackColor = BotC(0)
                    Bot.ForeColor = FontBC(0)
                ElseIf Vuelta <= Tabs Then
                    Tab.TabPages(Vuelta - 1).Controls.Add(Bot)
                    ' For a tab, the caption's first two digits must equal Vuelta, so tab 2
                    ' borrows from an ABRE button captioned "02".
                    If BotC(Vuelta).ToString = BackColor.ToString Then
                        For I1 = 0 To UBound(MBot)
                            If Mid$(MBot(I1).Nombre, 1, 4) = "ABRE" Then
                                If Val(Mid$(Botones.Columns(MBot(I1).Nombre).Caption, 1, 2)) = Vuelta Then
                                    BotC(Vuelta) = MBot(I1).BackColor
                                    FontBC(Vuelta) = MBot(I1).ForeColor
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    Bot.BackColor = BotC(Vuelta)
                    Bot.ForeColor = FontBC(Vuelta)
                End If
                ' An empty VisSNX counts as visible, the same as "S".
                Bot.VisSN = MTxt(X11).VisSNX = "S" Or MTxt(X11).VisSNX = ""
                If Bot.VisSN Then
                    Bot.Visible = True
                Else
                    Bot.Visible = False
                End If
                ToolTip1.SetToolTip(Bot, "Calendario " & MTxt(X11).Nombre)
                ' Every calendar button shows the same embedded image, T_des, centred.
                bytearray = Convert.FromBase64String(T_des)
                stream = New IO.MemoryStream()
                stream.Write(bytearray, 0, bytearray.Length)
                Bot.Image = Image.FromStream(stream, True, False)
                Cogido1 = True
                Bot.ImageAlign = ContentAlignment.MiddleCenter

                ' Calendar buttons get their columns and captions with the same tab-and-index
                ' scheme as table buttons, but without the duplicate-name check.
                Col = New System.Data.DataColumn
                Col.ColumnName = Bot.Name
                If Vuelta = 0 Then
                    Col.Caption = Format(Vuelta, "00") & formato(Me.Controls.IndexOf(Bot), "00000", 0)
                    Botones.Columns.Add(Col)
                    Bot.Caption = Campos_Caption(0, Me.Controls.IndexOf(Bot), "", "0")
                Else
                    Col.Caption = Format(Vuelta, "00") & formato(Tab.TabPages(Vuelta - 1).Controls.IndexOf(Bot), "00000", 0)
                    Botones.Columns.Add(Col)
                    Bot.Caption = Campos_Caption(Vuelta, Tab.TabPages(Vuelta - 1).Controls.IndexOf(Bot), "", "0")
                End If
                Punter = Punter + 1
                ReDim Preserve MBot(Punter)
                IBot.Add(Punter, Bot.Nombre)
                MBot(Punter) = Bot
            End If
        Next
        ' A final empty slot is added, so MBot's last entry stays Nothing. For example, five
        ' buttons leave Punter at 5, with MBot(5) and Fas_Bot(5) as the extra slots.
        Punter = Punter + 1
        ReDim Preserve MBot(Punter)
        ReDim Preserve Fas_Bot(Punter)
        ' Fas_Bot is resized to match MBot, and indexes 1 upward are set to 1. Index 0 keeps
        ' whatever it held before.
        For X11 As Short = 1 To UBound(Fas_Bot)
            Fas_Bot(X11) = 1
        Next
    End Sub

End Class
