' Builds the form's input controls at run time from the text definitions in DsTXT that belong to
' the current Pantalla. It also builds the Campos DataTable that backs those controls, the
' Campos_Str field list and the MTxt array with its ITxt name index. AddTextos runs in two passes.
' The False pass resets Campos and creates every text, rich text and hidden link box. The True
' pass then appends the LISCTR navigation boxes for the main list and each grid. It reuses the
' empty slot the False pass leaves at the end of MTxt, so the False pass must run first.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.Versioning

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Solo_LisCtr chooses the pass. True only appends the LISCTR controls to the existing Campos
    ''' and MTxt. False rebuilds Campos, Campos_Str, CampoRtf and MTxt from scratch, along with the
    ''' key and grid bookkeeping.
    ''' </summary>
    Private Sub AddTextos(ByVal Solo_LisCtr As Boolean)
        Dim MiTxt As New MiTextbox
        Dim MiNom As String
        Dim MiEstiloNota As FontStyle
        Dim Column As DataColumn
        Dim i As Short
        Dim x As Short
        Dim xj As Short
        Dim xx As Short
        Dim xi As Short
        Dim TabPagina As Integer
        Dim Filas_Txt() As DataRow
        Dim r() As DataRow
        Dim Par() As String
        Dim par2() As String
        Dim CampoBase As String
        Dim Letra As Single
        Dim xParam As String
        Dim ii As Short
        Dim Lista_Sn_Dep As Boolean

        ' This pass creates no Campos table of its own. It adds columns to the one the False pass
        ' built and writes into MTxt at UBound(MTxt), which the False pass left empty.
        If Solo_LisCtr Then
            If Hay_Lista Then
                MiTxt = New MiTextbox
                MiTxt.Nombre = "LISCTR"
                MiTxt.Name = MiTxt.Nombre
                MiTxt.ReadOnly = False
                ' The box sits 10 units right of and below the list's top-left corner, so it
                ' overlaps the list instead of taking layout space.
                MiTxt.Location = New Point(10 + Lista.Location.X, 10 + Lista.Location.Y)
                MiTxt.Size = New Size(Resolu(20, "X", PantaOriginalX, PantaOriginalY, "TEXTSIZE"),
                Resolu(20, "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
                MiTxt.VisSN = True
                ' Screens whose name begins with U-PES-FAB still get the LISCTR control and
                ' column, but it stays hidden.
                If Mid(Pantalla, 1, 9) = "U-PES-FAB" Then
                    MiTxt.VisSN = False
                    MiTxt.Visible = False
                End If
                ToolTip1.SetToolTip(MiTxt, MiTxt.Nombre & ": Utilice las teclas de subir o bajar")
                If Tab_Lista Then
                    ' Tab_Lista is one-based, with 0 meaning the form itself, so page Tab_Lista -
                    ' 1 is used.
                    Tab.TabPages(Tab_Lista - 1).Controls.Add(MiTxt)
                Else
                    Me.Controls.Add(MiTxt)
                End If
                Column = New DataColumn

                Column.DataType = System.Type.GetType("System.String")
                Column.ColumnName = MiTxt.Nombre
                If Tab_Lista = 0 Then
                    ' The caption is looked up by the control's position in its container, so the
                    ' control must be added before this call. Otherwise IndexOf returns -1.
                    Column.Caption = Campos_Caption(0, Me.Controls.IndexOf(MiTxt), "", "0")
                Else
                    Column.Caption = Campos_Caption(Tab_Lista, Tab.TabPages(Tab_Lista - 1).Controls.IndexOf(MiTxt), "", "0")
                End If
                If Glo_Idioma Then Column.Caption = Idioma(Column.Caption)
                MiTxt.Caption = Column.Caption
                Campos.Columns.Add(Column)
                ' This fills the trailing empty slot and then grows MTxt by one, keeping a free
                ' slot at the end for the next LISCTR box. For example, with MTxt(0..5) and slot 5
                ' empty, LISCTR goes into 5 and MTxt becomes 0..6.
                i = UBound(MTxt)
                ITxt.Add(i, MiTxt.Nombre, Nothing, Nothing)
                MTxt(i) = MiTxt
                i = i + 1
                ReDim Preserve MTxt(i)
            End If
            ' Each grid numbered 1 to Tot_Grids gets its own box named LISCTR_ plus the grid's
            ' Nombre, placed and registered in the same way as the list box.
            For x = 1 To Tot_Grids

                MiTxt = New MiTextbox
                MiTxt.Nombre = "LISCTR_" & Grid(x).Nombre
                MiTxt.Name = MiTxt.Nombre
                MiTxt.ReadOnly = False
                MiTxt.Location = New Point(10 + Grid(x).Location.X, 10 + Grid(x).Location.Y)
                MiTxt.Size = New Size(Resolu(20, "X", PantaOriginalX, PantaOriginalY, "TEXTSIZE"),
                                      Resolu(20, "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
                ' A grid with zero width and height is treated as not shown, so its navigation box
                ' is hidden as well.
                If Grid(x).Size.Width = 0 And Grid(x).Size.Height = 0 Then
                    MiTxt.VisSN = False
                    MiTxt.Visible = False
                Else
                    MiTxt.VisSN = True
                End If
                ToolTip1.SetToolTip(MiTxt, MiTxt.Nombre & ": Utilice las teclas de subir o bajar")
                If Grid(x).Tab Then
                    Tab.TabPages(Grid(x).Tab - 1).Controls.Add(MiTxt)
                Else
                    Me.Controls.Add(MiTxt)
                End If
                Column = New DataColumn

                Column.DataType = System.Type.GetType("System.String")
                Column.ColumnName = MiTxt.Nombre
                If Grid(x).Tab = 0 Then
                    Column.Caption = Campos_Caption(0, Me.Controls.IndexOf(MiTxt), "", "0")
                Else
                    Column.Caption = Campos_Caption(Grid(x).Tab, Tab.TabPages(Grid(x).Tab - 1).Controls.IndexOf(MiTxt), "", "0")
                End If
                If Glo_Idioma Then Column.Caption = Idioma(Column.Caption)
                If Existe_Texto(Grid(x).Ult) Then
                    ' This places the box right after the grid's Ult text in tab order, but only
                    ' when that text exists.
                    MiTxt.TabIndex = Texto(Grid(x).Ult).TabIndex + 1
                End If
                MiTxt.Caption = Column.Caption
                Campos.Columns.Add(Column)
                i = UBound(MTxt)
                ITxt.Add(i, MiTxt.Nombre, Nothing, Nothing)
                MTxt(i) = MiTxt
                ' A nonzero TabOrd on the grid overrides the tab index set above. The box is found
                ' by name through Texto, so it must already be registered in ITxt and MTxt.
                If Grid(x).TabOrd Then Texto("LISCTR_" & Grid(x).Nombre).TabIndex = Grid(x).TabOrd
                i = i + 1
                ReDim Preserve MTxt(i)
            Next

        Else
            ' This is a full rebuild. Every collection that later code reads for this form is
            ' reset before the definitions are walked.
            CampoRtf = ""
            Campos = New DataTable("CAMPOS")
            Campos_Str = ""
            ' i counts filled MTxt slots and starts at -1, so the first registered text lands at
            ' index 0.
            i = -1

            ' Rows are sorted by tab, then ORDTXT, then name. Later rows overwrite CampoRtf and
            ' Ultimo_Campo_Clave, so this order decides which one wins.
            Filas_Txt = DsTXT.Tables(0).Select("FRMTXT = '" & Pantalla & "'", "TABTXT,ORDTXT,NOMTXT")
            r = DsLIS.Tables(0).Select("FRMLIS = '" & Pantalla & "'")

            For xx = 0 To UBound(Filas_Txt)
                With Filas_Txt(xx)
                    ' Type R becomes a RichTextBox. It is only placed and added to Campos_Str. It
                    ' gets no Campos column and no MTxt slot.
                    If !TIPTXT = "R" Then
                        ' Crear esto para el Objetivo del Pedido 12/10/2005
                        MiRtf = New System.Windows.Forms.RichTextBox
                        MiRtf.Name = !NOMTXT
                        ' Only one name is kept, so with several R rows CampoRtf ends up as the
                        ' last one in sort order.
                        CampoRtf = !NOMTXT
                        MiRtf.Location = New Point(Resolu(!POXTXT, "X", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"),
                                                     Resolu(!POYTXT, "Y", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"))
                        MiRtf.Size = New Size(Resolu(!TAXTXT, "X", PantaOriginalX, PantaOriginalY, "TEXTSIZE"),
                                             Resolu(!TAYTXT, "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
                        TabPagina = Val(.Item("TABTXT"))
                        If TabPagina Then
                            ' A tab number past the last page raises a warning. The text then
                            ' falls back to page 1, or to the form when there are no tabs. The
                            ' corrected value is written back into the row, so later reads of
                            ' TABTXT see it.
                            If TabPagina > Tabs Then
                                MsgBox("AVISO: La pestaña " & TabPagina & " del texto " & MiRtf.Name & " no existe.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                                If Tabs > 0 Then
                                    TabPagina = 1
                                    .Item("TABTXT") = 1
                                Else
                                    TabPagina = 0
                                    .Item("TABTXT") = 0
                                End If
                            End If
                            ' The flag records that a list form also has texts on its first tab
                            ' page.
                            If TabPagina = 1 And Hay_Lista Then Textos_En_Pestaña1 = True
                            If TabPagina = 0 Then
                                Me.Controls.Add(MiRtf)
                            Else
                                ' ii is read back from the row rather than from TabPagina, which
                                ' works because the row was corrected above.
                                ii = .Item("TABTXT") - 1
                                Tab.TabPages(ii).Controls.Add(MiRtf)
                            End If
                        Else
                            Me.Controls.Add(MiRtf)
                        End If

                        Campos_Str = Campos_Str & !NOMTXT & ","
                    Else
                        MiTxt = New MiTextbox
                        MiTxt.Nombre = !NOMTXT
                        MiTxt.Name = MiTxt.Nombre
                        ' The whole setup below is skipped on U-CONFIG when the machine name
                        ' equals Glo_Alumno_Practicas. In that case the text gets no control,
                        ' column, MTxt slot or Campos_Str entry.
                        If Pantalla <> "U-CONFIG" OrElse System.Environment.MachineName <> Glo_Alumno_Practicas Then
                            ' Border codes 1, 2 and 3 map to Fixed3D, FixedSingle and None. Any
                            ' other value keeps the control's default border.
                            If Not Nada(.Item("BORTXT")) Then
                                If .Item("BORTXT") = "1" Then MiTxt.BorderStyle = BorderStyle.Fixed3D
                                If .Item("BORTXT") = "2" Then MiTxt.BorderStyle = BorderStyle.FixedSingle
                                If .Item("BORTXT") = "3" Then MiTxt.BorderStyle = BorderStyle.None
                            End If

                            ' A font name in FNOTXT switches on the custom font. Without it, the
                            ' default font is kept at regular style and its size is run through
                            ' Resolu with the FONTSIZE tag.
                            If Not Nada(.Item("FNOTXT")) Then
                                MiNom = .Item("FNOTXT")
                                ' FTITXT codes 1 to 9 map to styles or combinations of styles.
                                ' MiEstiloNota is declared once for the whole method, so an
                                ' unlisted code reuses the style chosen for an earlier row.
                                If !FTITXT = "1" Then MiEstiloNota = FontStyle.Bold
                                If !FTITXT = "2" Then MiEstiloNota = FontStyle.Italic
                                If !FTITXT = "3" Then MiEstiloNota = FontStyle.Regular
                                If !FTITXT = "4" Then MiEstiloNota = FontStyle.Strikeout
                                If !FTITXT = "5" Then MiEstiloNota = FontStyle.Underline
                                If !FTITXT = "6" Then MiEstiloNota = FontStyle.Underline Or FontStyle.Bold
                                If !FTITXT = "7" Then MiEstiloNota = FontStyle.Underline Or FontStyle.Bold Or FontStyle.Italic
                                If !FTITXT = "8" Then MiEstiloNota = FontStyle.Underline Or FontStyle.Italic
                                If !FTITXT = "9" Then MiEstiloNota = FontStyle.Bold Or FontStyle.Italic
                                ' A zero or empty size is replaced by 8 in the row itself, so the
                                ' stored definition also carries 8 from then on.
                                If Valor(.Item("FTATXT")) = 0 Then !FTATXT = "8"

                                Letra = Valor(.Item("FTATXT"))

                                If TxtFontSize Then
                                    ' TxtFontSize is a percentage enlargement. For example, size
                                    ' 10 with TxtFontSize 20 gives 10 × 1.2 = 12.
                                    Letra = Letra * (1 + (TxtFontSize / 100))
                                End If

                                ' Version11(EstFrm) picks Resolu_V10 instead of Resolu for the
                                ' font size. Both get the same arguments.
                                If Version11(EstFrm) Then
                                    MiTxt.Font = New Font(MiNom, Resolu_V10(Letra, "X", PantaOriginalX, PantaOriginalY, "TXTFONTSIZE"), MiEstiloNota)
                                Else
                                    MiTxt.Font = New Font(MiNom, Resolu(Letra, "X", PantaOriginalX, PantaOriginalY, "TXTFONTSIZE"), MiEstiloNota)
                                End If

                            Else
                                MiTxt.Font = New Font(MiTxt.Font.Name, Resolu(MiTxt.Font.Size, "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), FontStyle.Regular)
                            End If
                            MiTxt.Fno = Cadena(.Item("FNOTXT"))
                            MiTxt.Fti = Cadena(.Item("FTITXT"))
                            MiTxt.Fta = Letra

                            MiTxt.Location = New Point(Resolu(!POXTXT, "X", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"),
                                                       Resolu(!POYTXT, "Y", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"))

                            ' A height over 50 in the definition units makes the box multiline and
                            ' lets Enter insert line breaks.
                            If Val(.Item("TAYTXT")) > 50 Then
                                MiTxt.Multiline = True
                                MiTxt.AcceptsReturn = True
                            End If

                            MiTxt.Size = New Size(Resolu(.Item("TAXTXT"), "X", PantaOriginalX, PantaOriginalY, "TEXTSIZE"),
                                                 Resolu(.Item("TAYTXT"), "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
                            MiTxt.Acd = Cadena(.Item("ACDTXT"))
                            MiTxt.Max = Val(Cadena(.Item("MAXTXT")))
                            ' 9999 acts as a marker for a long field and becomes a limit of 32000.
                            ' The same rule is applied to the column's MaxLength further down.
                            If MiTxt.Max = 9999 Then MiTxt.Max = 32000
                            MiTxt.Tip = Cadena(.Item("TIPTXT"))
                            MiTxt.Formato = Cadena(.Item("FORTXT"))
                            ' Type A with format M forces upper case as the user types.
                            If MiTxt.Tip = "A" And MiTxt.Formato = "M" Then
                                MiTxt.CharacterCasing = CharacterCasing.Upper
                            End If
                            MiTxt.Col = Cadena(.Item("COLTXT"))
                            MiTxt.Cle = Cadena(.Item("CLETXT"))
                            MiTxt.Cof = Cadena(.Item("COFTXT"))
                            MiTxt.Cld = Cadena(.Item("CLDTXT"))
                            MiTxt.Cfd = Cadena(.Item("CFDTXT"))

                            MiTxt.Amed = !AMED

                            ' No está permitido el formato en los campos numéricos
                            If (Glo_Desarrollo Or Glo_DesarrolloBraletro) AndAlso Not Nada(MiTxt.Formato, True) And MiTxt.Tip <> "N" Then
                                ' This check runs only when Glo_Desarrollo or
                                ' Glo_DesarrolloBraletro is set. It flags any non-empty format on
                                ' a text whose type is not N, and only shows a warning.
                                MsgBox("DESARROLLO AVISO: El campo " & MiTxt.Nombre & " no tiene correcto su tipo/formato " & MiTxt.Tip & "/" & MiTxt.Formato, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                            End If

                            If MiTxt.Formato = "P" Then MiTxt.PasswordChar = "*"
                            MiTxt.Ord = Cadena(.Item("ORDTXT"))
                            MiTxt.Ant = Cadena(.Item("ANTTXT"))
                            MiTxt.Sig = Cadena(.Item("SIGTXT"))
                            MiTxt.Miv = Cadena(.Item("MIVTXT"))
                            MiTxt.Mav = Cadena(.Item("MAVTXT"))
                            'Campo de manejo automático de calendario
                            If !TIPTXT = "F" Then
                                ' Date texts get an F4 calendario hint appended to their
                                ' description unless one is already there. The result is cut to
                                ' 100 characters and written back to the row, so running this pass
                                ' again does not add a second hint.
                                If InStr(Cadena(.Item("TXTTXT")), "calendario") = 0 Then
                                    !TXTTXT = Mid(Cadena(.Item("TXTTXT")) & " (F4 calendario)", 1, 100)
                                End If
                            End If

                            MiTxt.Txt = Cadena(.Item("TXTTXT"))
                            If Glo_Idioma Then MiTxt.Txt = Idioma(MiTxt.Txt)
                            MiTxt.Opt = Cadena(.Item("OPTTXT"))
                            MiTxt.En1 = Cadena(.Item("EN1TXT"))
                            MiTxt.En2 = Cadena(.Item("EN2TXT"))
                            MiTxt.En3 = Cadena(.Item("EN3TXT"))
                            ' A single UVXXM04|0 token in EN3 expands into twelve entries,
                            ' UV01M04|0 through UV12M04|0.
                            MiTxt.En3 = Replace(MiTxt.En3, "UVXXM04|0", "UV01M04|0|UV02M04|0|UV03M04|0|UV04M04|0|UV05M04|0|UV06M04|0|UV07M04|0|UV08M04|0|UV09M04|0|UV10M04|0|UV11M04|0|UV12M04|0")

                            MiTxt.En4 = Cadena(.Item("EN4TXT"))
                            MiTxt.Wi1 = Cadena(.Item("WI1TXT"))
                            MiTxt.Wi2 = Cadena(.Item("WI2TXT"))
                            MiTxt.Aca = Cadena(.Item("ACATXT"))
                            MiTxt.Act = Cadena(.Item("ACTTXT"))
                            MiTxt.Ace = Cadena(.Item("ACETXT"))
                            MiTxt.Acm = Cadena(.Item("ACMTXT"))
                            MiTxt.Def = Cadena(.Item("DEFTXT"))
                            MiTxt.Lis = Cadena(.Item("LISTXT"))
                            MiTxt.Cal = Cadena(.Item("CALTXT"))
                            ' Line breaks are stripped only when a CR LF pair is present. Then
                            ' every CR and LF is removed, which joins the CALTXT lines into one
                            ' string.
                            If InStr(MiTxt.Cal, vbCrLf) > 0 Then
                                MiTxt.Cal = Replace(MiTxt.Cal, vbCr, "")
                                MiTxt.Cal = Replace(MiTxt.Cal, vbLf, "")
                            End If
                            MiTxt.Rep = Cadena(.Item("REPTXT"))
                            MiTxt.Bus = Cadena(.Item("BUSTXT"))
                            MiTxt.Con = Cadena(.Item("CONTXT"))
                            ' Formats 1 to 9 and the letters listed here are right-aligned. The
                            ' range test is a string comparison, so any value that sorts between 1
                            ' and 9, such as 10, also matches. And binds tighter than Or, so the
                            ' range test is one alternative.
                            If Cadena(.Item("FORTXT")) >= "1" And Cadena(.Item("FORTXT")) <= "9" Or
                           Cadena(.Item("FORTXT")) = "D" Or Cadena(.Item("FORTXT")) = "K" Or
                           Cadena(.Item("FORTXT")) = "G" Or Cadena(.Item("FORTXT")) = "H" Or Cadena(.Item("FORTXT")) = "I" Or
                          Cadena(.Item("FORTXT")) = "N" Or Cadena(.Item("FORTXT")) = "T" Or Cadena(.Item("FORTXT")) = "U" Or Cadena(.Item("FORTXT")) = "A" Or
                           Cadena(.Item("FORTXT")) = "V" Or Cadena(.Item("FORTXT")) = "W" Then
                                MiTxt.TextAlign = HorizontalAlignment.Right
                            End If
                            ' VISTXT values N, B and U hide the control. VisSNX keeps the raw code
                            ' so later code can tell these cases apart.
                            If Cadena(.Item("VISTXT")) = "N" Or Cadena(.Item("VISTXT")) = "B" Or Cadena(.Item("VISTXT")) = "U" Then
                                MiTxt.Visible = False
                                MiTxt.VisSN = False
                            Else
                                MiTxt.VisSN = True
                            End If
                            MiTxt.VisSNX = Cadena(.Item("VISTXT"))

                            ' When the configuration holds an INICIO-PANT-COSTES row, any text
                            ' whose name contains UPC, PMC, COST or PRM is hidden, except SREPRM.
                            ' So is OBSHART on M-ART. VisSNX is forced to N so the text counts as
                            ' hidden by definition.
                            If UBound(DsCFGPRE.Tables(0).Select("CLACFGPRE='INICIO-PANT-COSTES'")) <> -1 Then
                                'Campos no usados para empresas no manufactureras
                                If InStr(MiTxt.Nombre, "UPC") > 0 Or InStr(MiTxt.Nombre, "PMC") > 0 Or InStr(MiTxt.Nombre, "COST") > 0 Or (InStr(MiTxt.Nombre, "PRM") > 0 And MiTxt.Nombre <> "SREPRM") Or (Pantalla = "M-ART" And MiTxt.Nombre = "OBSHART") Then
                                    MiTxt.Visible = False
                                    MiTxt.VisSN = False
                                    MiTxt.VisSNX = "N"
                                End If
                                'Fin campos no usados para empresas no manufactureras
                            End If

                            xParam = Cadena(.Item("TXTTXT"))
                            If Glo_Idioma Then xParam = Idioma(xParam)
                            ToolTip1.SetToolTip(MiTxt, MiTxt.Nombre & ":" & xParam)
                            ' The tooltip text also becomes the accessible name when Invidente is
                            ' set.
                            If Invidente Then MiTxt.AccessibleName = xParam
                            TabPagina = Val(.Item("TABTXT"))
                            If TabPagina Then
                                If TabPagina > Tabs Then
                                    MsgBox("AVISO: La pestaña " & TabPagina & " del texto " & MiTxt.Nombre & " no existe.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                                    If Tabs > 0 Then
                                        TabPagina = 1
                                        .Item("TABTXT") = 1
                                    Else
                                        TabPagina = 0
                                        .Item("TABTXT") = 0
                                    End If
                                End If
                                If TabPagina = 1 And Hay_Lista Then Textos_En_Pestaña1 = True
                                If TabPagina = 0 Then
                                    Me.Controls.Add(MiTxt)
                                Else
                                    ii = .Item("TABTXT") - 1
                                    Tab.TabPages(ii).Controls.Add(MiTxt)
                                End If
                            Else
                                Me.Controls.Add(MiTxt)
                            End If

                            ' The caption must be read before the DataType is set below.
                            ' Campos_Caption also receives the LISTXT value to tell grid texts
                            ' from form texts.
                            Column = New DataColumn

                            Column.DataType = System.Type.GetType("System.String")
                            Column.ColumnName = !NOMTXT
                            If Val(.Item("TABTXT")) = 0 Then
                                Column.Caption = Campos_Caption(0, Me.Controls.IndexOf(MiTxt), Cadena(.Item("LISTXT")), "0")
                            Else
                                ii = !TABTXT
                                Column.Caption = Campos_Caption(ii, Tab.TabPages(ii - 1).Controls.IndexOf(MiTxt), Cadena(.Item("LISTXT")), "0")
                            End If
                            If Glo_Idioma Then Column.Caption = Idioma(Column.Caption)
                            MiTxt.Caption = Column.Caption
                            ' Type N maps to Double and type F to DateTime. Every other type stays
                            ' a string, and only strings get a length limit.
                            If !TIPTXT = "N" Then
                                'Campo double
                                Column.DataType = System.Type.GetType("System.Double")
                            ElseIf !TIPTXT = "F" Then
                                Column.DataType = System.Type.GetType("System.DateTime")
                            Else
                                Column.DataType = System.Type.GetType("System.String")
                                'Sólo se define el MaxLength cuando es un campo String
                                If Val(Cadena(.Item("MAXTXT"))) > 0 Then
                                    Column.MaxLength = Val(Cadena(.Item("MAXTXT")))
                                    If Column.MaxLength = 9999 Then
                                        Column.MaxLength = 32000
                                    End If
                                End If
                            End If

                            'Si sólo queremos los campos del fichero (listas/co= +/1/+)
                            If Es_Del_Fichero(!NOMTXT, MiTxt.Lis) Then
                                ' Only names that Es_Del_Fichero accepts join Campos_Str. The
                                ' final comma is trimmed after the loop.
                                Campos_Str = Campos_Str & !NOMTXT & ","
                            End If

                            Column.Unique = False
                            ' A nonzero ORTTXT sets the text's own tab order, replacing the order
                            ' in which controls were added.
                            If Valor(.Item("ORTTXT")) Then
                                MiTxt.TabOrd = !ORTTXT
                                MiTxt.TabIndex = MiTxt.TabOrd
                            End If
                            ' A text belongs to the main file when it has no LISTXT or when the
                            ' form's TIPFRM is X. It is then a key column if the Clv table named
                            ' by Fic has a column with the same name.
                            If Nada(.Item("LISTXT")) Or Cadena(Fila_Frm(0).Item("TIPFRM")) = "X" Then
                                If Fic <> "" Then
                                    If Clv.Tables(Fic).Columns.IndexOf(!NOMTXT) <> -1 Then
                                        Column.Unique = True

                                        '------------------------------------------------------------------
                                        'La CLAVE INTELIGENTE sólo debe salir si se permiten actualizaciones
                                        '------------------------------------------------------------------
                                        If Cadena(.Item("VISTXT")) <> "N" Then
                                            ' The last visible key text in sort order becomes
                                            ' Ultimo_Campo_Clave. Texts hidden with code N never
                                            ' take this role.
                                            Ultimo_Campo_Clave = MiTxt.Nombre
                                        End If
                                    End If
                                End If
                            Else
                                ' This Try only turns an unknown list name into a message.
                                ' Gi(!LISTXT) is still called again below without protection.
                                Try
                                    xi = Gi(.Item("LISTXT"))
                                Catch
                                    If Err.Number <> 0 Then MsgBox(!NOMTXT & " lista " & !LISTXT & " inexistente", MsgBoxStyle.Critical)
                                End Try

                                CampoBase = !LISTXT
                                ' Key membership for grid texts is checked against the Clv table
                                ' named by the grid's own Fic. A table that is not found is
                                ' skipped.
                                xi = Clv.Tables.IndexOf(Grid(Gi(CampoBase)).Fic)
                                If xi <> -1 Then
                                    If Clv.Tables(xi).Columns.IndexOf(!NOMTXT) <> -1 Then
                                        'Solo para el caso de insertar puede ser solo parte de la clave
                                        Column.Unique = True
                                        Ultimo_Campo_Clave_Grid(Gi(!LISTXT)) = MiTxt.Nombre
                                    End If
                                End If

                                'Añadir a los campos del Grid
                                Dim Column2 As DataColumn = New DataColumn

                                ' The grid copy keeps the same type, name, caption and uniqueness.
                                ' MaxLength is copied only for strings, matching where it was set.
                                Column2.DataType = Column.DataType
                                Column2.ColumnName = Column.ColumnName
                                Column2.Caption = Column.Caption
                                Column2.Unique = Column.Unique
                                If Column.DataType.ToString = "System.String" Then Column2.MaxLength = Column.MaxLength
                                Campos_Grid(Gi(!LISTXT)).Columns.Add(Column2)
                                ' Any text tied to a grid through LISTXT makes that grid editable.
                                Grid_Editable(Gi(!LISTXT)) = True
                            End If
                            ' Every text gets a Campos column, grid texts included. Campos_Grid
                            ' only gets the extra copy.
                            Campos.Columns.Add(Column)

                            ' MTxt grows one slot at a time. ITxt maps the control name to the
                            ' same index, so both stay aligned.
                            i = i + 1
                            ReDim Preserve MTxt(i)
                            ITxt.Add(i, MiTxt.Nombre, Nothing, Nothing)
                            MTxt(i) = MiTxt

                            ' Each part of EN1 from index 1 onward gets a hidden read-only link
                            ' box. A part whose first field begins with = is skipped.
                            If MiTxt.En1 <> "" Then
                                Par = Get_Partes(MiTxt.En1)
                                For x = 1 To UBound(Par)
                                    par2 = Get_Campos(Par(x))
                                    If Mid(par2(1), 1, 1) <> "=" Then
                                        MiTxt = New MiTextbox
                                        ' The name joins the part number, the first field and the
                                        ' owner's name. For example, part 2 with field DESCLI on
                                        ' text CODCLI gives ENL_2DESCLI_CODCLI.
                                        MiTxt.Nombre = "ENL_" & x & par2(1) & "_" & !NOMTXT
                                        MiTxt.Name = MiTxt.Nombre
                                        MiTxt.Location = New Point(Resolu(5, "X", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"),
                                                              Resolu(5, "Y", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"))
                                        MiTxt.Size = New Size(Resolu(5, "X", PantaOriginalX, PantaOriginalY, "TEXTSIZE"),
                                                     Resolu(5, "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
                                        ' Link boxes sit on the form, never on a tab page, and
                                        ' have no Campos column. They are reachable only through
                                        ' MTxt and ITxt.
                                        MiTxt.ReadOnly = True
                                        Color_Texto(MiTxt, False)
                                        MiTxt.Visible = False
                                        Me.Controls.Add(MiTxt)
                                        i = i + 1
                                        ReDim Preserve MTxt(i)
                                        ITxt.Add(i, MiTxt.Nombre, Nothing, Nothing)
                                        MTxt(i) = MiTxt
                                    End If
                                Next
                            End If
                        End If

                    End If
                End With
            Next
            ' This drops the trailing comma. An empty list stays empty.
            If Len(Campos_Str) > 0 Then
                Campos_Str = Mid(Campos_Str, 1, Len(Campos_Str) - 1)
            End If
            ' Acciones_Cambio gets one entry per Campos column built so far. With no columns the
            ' array is sized to -1 and is empty. Columns added later by the LISCTR pass are not
            ' counted.
            ReDim Acciones_Cambio(Campos.Columns.Count - 1)
            ' This adds one spare empty slot at the end of MTxt, which the LISCTR pass fills. With
            ' no texts at all, i goes from -1 to 0 and MTxt holds just that slot.
            i = i + 1
            ReDim Preserve MTxt(i)
        End If
    End Sub

End Class
