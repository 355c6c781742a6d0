Imports eProcesos
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports VB = Microsoft.VisualBasic
Imports System.IO.Ports
Imports System.Drawing.Printing
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports System.IO
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render

Partial Public Class FR_MANT

    ''' <summary>
    ''' Reads Pantalla, the ART, FAM and USU grids and the shared MBot and MIma arrays. It also
    ''' writes NUMBOTONES, BOTARTINI, BOTARTFIN, ISNART, ISNFAM, IMAFAM and IBOT into those rows, so
    ''' the tables must be loaded before it runs.
    ''' </summary>
    Private Sub TpvTac_Inicio()
        Dim miboton As MiButton

        Dim ArrayColors1(20) As Drawing.Color
        Dim ArrayColors2(20) As Drawing.Color
        Dim MiImas As Image = Nothing
        Dim MiPvp As String
        Dim CmpDes As String
        Dim dcbot1 As DataColumn

        ' Colour code handed to MiColor for the background of every "-" and "+" paging button;
        ' "501" is used for all foregrounds and "561" for family and user backgrounds.
        Dim MiVisu As String = "512"
        Dim SW1 As String = ""
        Dim PadreAnt As String = ""
        Dim Pcs As String


        ' Derives the parameter prefix, and the replacements must run in this order. "TPV-TAC"
        ' gives "TPVTAC", "CAP-TAC" gives "CAPTAC" which is mapped to "TPVTAC", and "TPV-TAC-FR"
        ' gives "TPVTACFR" which becomes "TPVTAF". Because "PED" becomes "TPV", "TPV-PED" ends up
        ' as "TPVTPV".
        Pcs = Microsoft.VisualBasic.Replace(Pantalla, "-", "")
        Pcs = Microsoft.VisualBasic.Replace(Pcs, "PED", "TPV")
        If Pcs = "ALBPESTAC" Or Pcs = "CAPTAC" Then
            Pcs = "TPVTAC"
        End If
        Pcs = Microsoft.VisualBasic.Replace(Pcs, "TPVTACFR", "TPVTAF")

        'Situacio de les imatges de la venta quan esta activada aquesta opció

        MiPvp = Par(Pcs & "IMA")


        ' By how they are used below: 01 holds the horizontal/vertical gap, 02/05/08 the column
        ' and row counts of the article/family/user grids, 03/06/09 their cell sizes, and 04/07/10
        ' their top-left origins, all in design coordinates later scaled by Resolu.
        Dim Bot01Vx As Integer
        Dim Bot01Vy As Integer
        Dim Bot02X As Integer
        Dim Bot02Y As Integer
        Dim Bot03X As Integer
        Dim Bot03Y As Integer
        Dim Bot04X As Integer
        Dim Bot04Y As Integer
        Dim Bot05X As Integer
        Dim Bot05Y As Integer
        Dim Bot06X As Integer
        Dim Bot06Y As Integer
        Dim Bot07X As Integer
        Dim Bot07Y As Integer
        Dim Bot08X As Integer
        Dim Bot08Y As Integer
        Dim Bot09X As Integer
        Dim Bot09Y As Integer
        Dim Bot10X As Integer
        Dim Bot10Y As Integer

        ' Each pair comes from parameters Pcs & "001" to Pcs & "020"; for example, the article
        ' grid origin on prefix TPVTAC is read from TPVTAC007 and TPVTAC008.
        Bot01Vx = Valor(Par(Pcs & "001"))
        Bot01Vy = Valor(Par(Pcs & "002"))

        Bot02X = Valor(Par(Pcs & "003"))
        Bot02Y = Valor(Par(Pcs & "004"))

        Bot03X = Valor(Par(Pcs & "005"))
        Bot03Y = Valor(Par(Pcs & "006"))

        Bot04X = Valor(Par(Pcs & "007"))
        Bot04Y = Valor(Par(Pcs & "008"))

        Bot05X = Valor(Par(Pcs & "009"))
        Bot05Y = Valor(Par(Pcs & "010"))

        Bot06X = Valor(Par(Pcs & "011"))
        Bot06Y = Valor(Par(Pcs & "012"))

        Bot07X = Valor(Par(Pcs & "013"))
        Bot07Y = Valor(Par(Pcs & "014"))

        Bot08X = Valor(Par(Pcs & "015"))
        Bot08Y = Valor(Par(Pcs & "016"))

        Bot09X = Valor(Par(Pcs & "017"))
        Bot09Y = Valor(Par(Pcs & "018"))

        Bot10X = Valor(Par(Pcs & "019"))
        Bot10Y = Valor(Par(Pcs & "020"))

        Dim Sw2SalFor2 As Boolean = False

        ' I1 is fixed at 1, so every control built here goes onto TabPages(0) and every Botones
        ' caption starts with "01".
        Dim I1 As Int16 = 1
        ' I2 is read back after each Añade_Boton call as the index of the button just added. Being
        ' Int16, it and the counters below cannot go past 32767.
        Dim I2 As Int16 = UBound(MBot) - 1

        ' Picture boxes are appended after whatever MIma already holds; NumIma is the last used
        ' index and grows by one per article and family.
        Dim NumIma As Integer = UBound(MIma)

        Dim X As Integer
        Dim Y As Integer
        Dim S00Prv As Integer
        Dim S00Prv1 As Integer
        Dim Fam As Integer = 0
        Dim Cont1 As Int16 = 0
        Dim Cont2 As Int16 = 0


        ' FAMILIAS ---------------------------------------------------------
        For Each Dr As DataRow In GridDs(Gi("ART")).Tables(0).Rows
            ' First pass, where each unbroken run of rows with the same FAMART is counted and the
            ' count is stored in that family's NUMBOTONES. ART rows must be grouped by family,
            ' because a family appearing in two runs keeps only the last run's count. Rows with
            ' FAMART 0 are never stored, and a FAMART with no FAM row leaves druFam empty, so
            ' druFam(0) fails.
            QuitarNulos(Dr, True, False, "")
            ' Example for families 3,3,3,7,7: when the first 7 arrives, family 3 gets NUMBOTONES
            ' 3, and family 7's count of 2 is stored after the loop.
            If CInt(Fam) <> Dr("FAMART") Then
                If CInt(Fam) <> 0 Then
                    Dim druFam() As DataRow = GridDs(Gi("FAM")).Tables(0).Select("CODFAM=" & CInt(Fam))
                    druFam(0)("NUMBOTONES") = Cont1
                End If
                Fam = Dr("FAMART")
                Cont1 = 0
                Cont2 = 0
            End If
            Cont1 += 1
        Next
        ' The in-loop store only fires on a family change, so the final run is written here.
        If CInt(Fam) <> 0 Then
            Dim druFam() As DataRow = GridDs(Gi("FAM")).Tables(0).Select("CODFAM=" & CInt(Fam))
            druFam(0)("NUMBOTONES") = Cont1
        End If


        ' ARTICULOS -------------------------------------------
        Fam = 0
        Dim FamArt As Integer = 0
        Dim Fil As Integer = 1
        Dim Col As Integer = 1
        Dim Cont3 As Int16

        Cont1 = 0
        Cont2 = 0

        Sw2SalFor2 = False

        X = Bot04X
        Y = Bot04Y

        ' Second pass: one button plus one picture box per article, laid out in pages of
        ' (Bot02X*Bot02Y - 2) cells per family, the two spare cells holding "-" and "+".
        For Each Dr As DataRow In GridDs(Gi("ART")).Tables(0).Rows
            QuitarNulos(Dr, True, False, "")
            ' Runs on the first row of each family and resets the page counter Fil, the cell
            ' counter Cont1 and the cursor to the article grid origin.
            If CInt(FamArt) <> Dr("FAMART") Then
                Cont2 = 0
                FamArt = Dr("FAMART")
                Dim droFam() As DataRow = GridDs(Gi("FAM")).Tables(0).Select("CODFAM=" & CInt(FamArt))
                Dim NumBotones As Integer = droFam(0)("NUMBOTONES")
                ' Cont2 counts the rows of this family that have a parent.
                If Dr.Table.Columns.IndexOf("ARTPADRE") <> -1 Then Cont2 = GridDs(Gi("ART")).Tables(0).Select("ARTPADRE<>'' AND FAMART=" & FamArt).Length
                ' Example for a 4-column, 3-row grid, which has 12 cells and 10 articles per page:
                ' 25 top-level articles give 25/10 = 2.5, which is passed to F_Redon. The result
                ' Col is then used as the last page number by the wrap-around jumps of the "-" and
                ' "+" buttons.
                Col = F_Redon((NumBotones - Cont2) / (Bot02X * Bot02Y - 2), 1, True)
                Fil = 1
                Cont1 = 0
                ' Paging only starts when the top-level articles overflow the whole grid. Twelve
                ' articles on a 12-cell grid use every cell with no "-" or "+", while thirteen
                ' switch to 10 per page.
                If (NumBotones - Cont2) > (Bot02Y * Bot02X) Then
                    Sw2SalFor2 = True
                Else
                    Sw2SalFor2 = False
                End If
                ' From here on Cont2 counts the child rows already seen in this family, so that
                ' the column wrap below can discount them.
                Cont2 = 0
                X = Bot04X
                Y = Bot04Y
            End If

            ' Eti is True for top-level rows and False for rows with a non-empty ARTPADRE, which
            ' are laid out separately further down.
            Dim Eti As Boolean = True
            If Dr.Table.Columns.IndexOf("ARTPADRE") <> -1 Then
                If Dr("ARTPADRE") <> "" Then Eti = False
            End If


            If Eti Then
                ' A page holds (cells - 2) rows. When that is reached, Fil moves to the next page
                ' and Cont1 goes back to 0, so the increment below makes it 1 and triggers the
                ' paging buttons for the new page.
                If Sw2SalFor2 And Cont1 = (Bot02X * Bot02Y - 2) Then
                    Fil = Fil + 1
                    Cont1 = 0
                    X = Bot04X
                    Y = Bot04Y
                End If
            Else
                Cont2 += 1
            End If

            Cont1 += 1

            ' The "-" and "+" pair is created once per page, on that page's first row, and only
            ' when the family needs paging.
            If Sw2SalFor2 And Cont1 = 1 Then
                miboton = New MiButton

                ' Names carry the family in 7 digits and the page in 2; for example, family 12
                ' page 2 gives "ART000001202-".
                miboton.Nombre = "ART" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00") & "-"

                miboton.Name = miboton.Nombre
                ' Bottom-left cell of the article grid, offset one pixel. Like every position and
                ' size here, it is given in design units and scaled through Resolu against
                ' PantaOriginalX/PantaOriginalY.
                miboton.Location = New System.Drawing.Point(Resolu(CStr(Bot04X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Bot04Y + (Bot02Y - 1) * (Bot03Y + Bot01Vy) + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot03X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot03Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
                miboton.BackColor = MiColor(MiVisu, "", "")
                miboton.ForeColor = MiColor("501", "", "")

                Tab.TabPages(I1 - 1).Controls.Add(miboton)


                dcbot1 = New DataColumn
                dcbot1.DataType = System.Type.GetType("System.String")

                dcbot1.ColumnName = miboton.Nombre
                ' The caption is the tab number in two digits followed by the control's index on
                ' that tab page, formatted through formato.
                dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
                Botones.Columns.Add(dcbot1)

                miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
                miboton.Visible = False
                miboton.Text = "-"
                miboton.Datos = "ARTPAG" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00") & "-"

                AddHandler miboton.BackColorChanged, AddressOf Boton_BackcolorChanged

                CmpDes = ""
                If Fil = 1 Then
                    ' "-" on page 1 wraps round to the last page Col; on later pages it goes to
                    ' the previous page.
                    CmpDes = CmpDes & "(FUN-TPV-TACFUN=ARTPAG" & VB.Format(Col, "00") & ")"
                Else
                    CmpDes = CmpDes & "(FUN-TPV-TACFUN=ARTPAG" & VB.Format(Fil - 1, "00") & ")"
                End If
                miboton.Acc = CmpDes

                Añade_Boton(I2, miboton)

                Dim droFam() As DataRow = GridDs(Gi("FAM")).Tables(0).Select("CODFAM=" & CInt(FamArt))
                ' BOTARTINI is set only while it is still 0, so it keeps the family's first button
                ' index, while BOTARTFIN is overwritten each time and ends at the last. This
                ' relies on BOTARTINI starting at 0.
                If droFam(0)("BOTARTINI") = 0 Then droFam(0)("BOTARTINI") = I2
                droFam(0)("BOTARTFIN") = I2


                miboton = New MiButton

                miboton.Nombre = "ART" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00") & "+"

                miboton.Name = miboton.Nombre
                miboton.Location = New System.Drawing.Point(Resolu(CStr(Bot04X + (Bot02X - 1) * (Bot03X + Bot01Vx) + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Bot04Y + (Bot02Y - 1) * (Bot03Y + Bot01Vy) + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot03X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot03Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
                miboton.BackColor = MiColor(MiVisu, "", "")
                miboton.ForeColor = MiColor("501", "", "")
                Tab.TabPages(I1 - 1).Controls.Add(miboton)
                dcbot1 = New DataColumn
                dcbot1.DataType = System.Type.GetType("System.String")
                dcbot1.ColumnName = miboton.Nombre
                dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
                Botones.Columns.Add(dcbot1)
                miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
                miboton.Visible = False
                miboton.Text = "+"
                miboton.Datos = "ARTPAG" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00") & "+"

                AddHandler miboton.BackColorChanged, AddressOf Boton_BackcolorChanged

                CmpDes = ""
                ' "+" on the last page (Fil = Col) wraps back to page 01; otherwise it goes to the
                ' next page.
                If Fil = Col Then
                    CmpDes = CmpDes & "(FUN-TPV-TACFUN=ARTPAG" & VB.Format(1, "00") & ")"
                Else
                    CmpDes = CmpDes & "(FUN-TPV-TACFUN=ARTPAG" & VB.Format(Fil + 1, "00") & ")"
                End If

                miboton.Acc = CmpDes


                Añade_Boton(I2, miboton)

                ' The family row is looked up again because droFam from the "-" block is reused
                ' for the "+" button.
                droFam = GridDs(Gi("FAM")).Tables(0).Select("CODFAM=" & CInt(FamArt))
                If droFam(0)("BOTARTINI") = 0 Then droFam(0)("BOTARTINI") = I2
                droFam(0)("BOTARTFIN") = I2

            End If

            ' Skips the bottom-left cell kept for "-". On a 4x3 grid, Cont1 = 4*2+1 = 9, so
            ' articles 9 and 10 take cells 2 and 3 of the last row and "+" keeps cell 4.
            If Sw2SalFor2 And Cont1 = (Bot02X * (Bot02Y - 1) + 1) Then X = X + Bot03X + Bot01Vx
            miboton = New MiButton


            ' The last two digits restart on every page, so the page digits are what keep names
            ' unique within a family, for example "ART00000120203" for the third article on page
            ' 2.
            miboton.Nombre = "ART" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00") & VB.Format(Cont1, "00")

            miboton.Name = miboton.Nombre
            miboton.Location = New System.Drawing.Point(Resolu(CStr(X), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
            miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot03X), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot03Y), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            miboton.BackColor = MiColor(MiVisu, "", "")
            miboton.ForeColor = MiColor("501", "", "")
            Tab.TabPages(I1 - 1).Controls.Add(miboton)
            dcbot1 = New DataColumn
            dcbot1.DataType = System.Type.GetType("System.String")
            dcbot1.ColumnName = miboton.Nombre
            dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
            Botones.Columns.Add(dcbot1)
            miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
            Eti = True
            If Dr.Table.Columns.IndexOf("ARTPADRE") <> -1 Then
                If Dr("ARTPADRE") <> "" Then Eti = False
            End If
            ' Only top-level rows move the cursor. The wrap tests (Cont1 - Cont2) because Cont1
            ' also counts child rows, which do not take a cell here; with 4 columns, the row
            ' breaks after every fourth top-level article.
            If Eti Then
                X = X + Bot03X + Bot01Vx
                ' Guards the Mod against a zero column count.
                If Bot02X <> 0 Then
                    If (Cont1 - Cont2) Mod Bot02X = 0 Then
                        X = Bot04X
                        Y = Y + Bot03Y + Bot01Vy
                    End If
                End If
            End If

            miboton.Visible = False
            miboton.Text = Dr("DESART")
            miboton.Datos = "ARTPAG" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00")
            miboton.Def = Dr("CODART")


            ' One picture box per article, stacked over its button with the same location and
            ' size; MIma and IndexIma grow together so they stay the same length.
            NumIma += 1

            ReDim Preserve MIma(NumIma)
            ReDim Preserve IndexIma(NumIma)
            MIma(NumIma) = New PictureBox
            MIma(NumIma).Location = miboton.Location
            MIma(NumIma).Size = miboton.Size

            ' The price column is picked by parameter TPVTACPVP (for example "3" reads PV3ART).
            ' Grouping rows (AGRSNART "T") pass -1 instead of a price.
            Dim PvpArtTpv As Double = Dr("PV" & Par("TPVTACPVP") & "ART")
            If Dr("AGRSNART") = "T" Then PvpArtTpv = -1
            ' Uses the default picture when the row has no usable image flag (ISNART not "S") or
            ' when MiPvp forces it.
            If Dr("ISNART") <> "S" Or MiPvp = "N" Then
                ' The default file is loaded from disk once and cloned per box, so no two boxes
                ' share one Image object. The separator replacement adapts the path to the running
                ' platform.
                If MiImas Is Nothing Then MiImas = Image.FromFile(Replace(WsofysPath + "\BpcBot01.png", "\", IO.Path.DirectorySeparatorChar))
                MIma(NumIma).Image = MiImas.Clone
                ' When the company flag OKAYCON is set, articles whose codes start with C03, C05,
                ' C06 or C07 get their own file instead, loaded fresh each time.
                If Empresa("OKAYCON") Then
                    If Mid(Dr("CODART"), 1, 3) = "C03" Then MIma(NumIma).Image = Image.FromFile(Replace(WsofysPath + "\BpcBot02.png", "\", IO.Path.DirectorySeparatorChar))
                    If Mid(Dr("CODART"), 1, 3) = "C05" Then MIma(NumIma).Image = Image.FromFile(Replace(WsofysPath + "\BpcBot03.png", "\", IO.Path.DirectorySeparatorChar))
                    If Mid(Dr("CODART"), 1, 3) = "C06" Then MIma(NumIma).Image = Image.FromFile(Replace(WsofysPath + "\BpcBot04.png", "\", IO.Path.DirectorySeparatorChar))
                    If Mid(Dr("CODART"), 1, 3) = "C07" Then MIma(NumIma).Image = Image.FromFile(Replace(WsofysPath + "\BpcBot05.png", "\", IO.Path.DirectorySeparatorChar))
                End If
                ' Datos_Imagen_Tpv draws onto the picture with the code, full description and
                ' price; mode "1" is used for default pictures and mode "2" for stored ones.
                MIma(NumIma).Image = Datos_Imagen_Tpv(Pantalla, "ART", MIma(NumIma).Image, Dr("CODART"), Dr("DESART"), PvpArtTpv, "1")
                MIma(NumIma).SizeMode = PictureBoxSizeMode.Normal
                ' Writes "S" into ISNART on the in-memory row once the default picture has been
                ' drawn.
                Dr("ISNART") = "S"
            Else
                ' Stored image from IMAART; only the first 20 characters of the description are
                ' passed, and the picture is stretched to the cell.
                MIma(NumIma).Image = Convierte_Dato_Imagen(Dr, "IMAART")
                MIma(NumIma).Image = Datos_Imagen_Tpv(Pantalla, "ART", MIma(NumIma).Image, Dr("CODART"), Mid(Dr("DESART"), 1, 20), PvpArtTpv, "2")
                MIma(NumIma).SizeMode = PictureBoxSizeMode.StretchImage

            End If

            ' The picture box takes the button's name and, like the button, starts hidden; clicks
            ' go to PictureBox_Click.
            MIma(NumIma).Name = miboton.Nombre
            Tab.TabPages(I1 - 1).Controls.Add(MIma(NumIma))

            AddHandler MIma(NumIma).Click, AddressOf PictureBox_Click
            MIma(NumIma).Visible = False
            ' Name tooltips are only added when Glo_Desarrollo is set.
            If Glo_Desarrollo Then Me.ToolTip1.SetToolTip(MIma(NumIma), miboton.Nombre)
            If Dr.Table.Columns.IndexOf("ARTPADRE") <> -1 Then
                ' Example Datos for family 12, page 1, picture 45:
                ' "ARTPAG000001201|IMA045AGRSNART=N|ARTPADRE=". The picture index is appended with
                ' no separator before AGRSNART.
                miboton.Datos = miboton.Datos + "|IMA" & VB.Format(NumIma, "000") & "AGRSNART=" & Dr("AGRSNART") & "|" & "ARTPADRE=" & Dr("ARTPADRE")
                If Dr("ARTPADRE") <> "" Then
                    miboton.Datos = miboton.Datos + "|AGRSNMAT=T"
                    ' Child rows get their own grid that restarts at the article origin each time
                    ' ARTPADRE changes. Cont2 is reset to 1 so the children of one parent fill the
                    ' cells from top-left, Bot02X per row, over the top-level buttons.
                    If Dr("ARTPADRE") <> PadreAnt Then
                        S00Prv = Bot04X
                        S00Prv1 = Bot04Y
                        PadreAnt = Dr("ARTPADRE")
                        Cont2 = 1
                    End If
                    ' Moves both the button and its picture box, overriding the position given at
                    ' creation.
                    miboton.Location = New System.Drawing.Point(Resolu(CStr(S00Prv), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(S00Prv1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                    MIma(NumIma).Location = miboton.Location
                    S00Prv = S00Prv + Bot03X + Bot01Vx
                    If Cont2 Mod Bot02X = 0 Then
                        S00Prv = Bot04X
                        S00Prv1 = S00Prv1 + Bot03Y + Bot01Vy
                    End If
                End If
            Else
                miboton.Datos = miboton.Datos + "|IMA" & VB.Format(NumIma, "000") & "AGRSNART=" & Dr("AGRSNART") & "|" & "ARTPADRE="
            End If

            miboton.Visible = False
            CmpDes = ""

            ' On CAP-TAC a touch only copies code and description into CODDAP/DESDAP.
            If Pantalla = "CAP-TAC" Then
                CmpDes = CmpDes & "(FUN-ASIGNACION=CODDAP|" & Dr("CODART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=DESDAP|" & Dr("DESART") & ")"
            ElseIf Dr("AGRSNART") = "T" Then
                CmpDes = CmpDes & "(FUN-TAC-BORCOL=ART)"
                CmpDes = CmpDes & "(FUN-ASIGNACION=CODDAC|" & Dr("CODART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=DESDAC|" & Dr("DESART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=FAMART|" & Dr("FAMART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=KOUDAC|" & Dr("KOUART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=PESART|" & Dr("PESART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=PE1ART|" & Dr("PE1ART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=GLOART|" & Dr("GLOART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=TE1ART|" & Dr("TE1ART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=AGRSNART|" & Dr("AGRSNART") & ")"
                CmpDes = CmpDes & "(FUN-CCOLOR-BOT=ART" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00") & VB.Format(Cont1, "00") & "|503|501)"
                CmpDes = CmpDes & "(FUN-TPV-TACFUN=ARTGRUPO|" & Dr("CODART") & ")"
            Else
                CmpDes = CmpDes & "(FUN-TAC-BORCOL=ART)"
                CmpDes = CmpDes & "(FUN-ASIGNACION=CODDAC|" & Dr("CODART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=DESDAC|" & Dr("DESART") & ")"
                ' With Glo_FrutasVerduras the price is handled by FR-PRE for the article code;
                ' otherwise all six price columns are copied.
                If Glo_FrutasVerduras = True Then
                    CmpDes = CmpDes & "(FUN-TPV-FR-PRE=" & Dr("CODART") & ")"
                Else
                    CmpDes = CmpDes & "(FUN-ASIGNACION=PV1ART|" & Dr("PV1ART") & ")"
                    CmpDes = CmpDes & "(FUN-ASIGNACION=PV2ART|" & Dr("PV2ART") & ")"
                    CmpDes = CmpDes & "(FUN-ASIGNACION=PV3ART|" & Dr("PV3ART") & ")"
                    CmpDes = CmpDes & "(FUN-ASIGNACION=PV4ART|" & Dr("PV4ART") & ")"
                    CmpDes = CmpDes & "(FUN-ASIGNACION=PV5ART|" & Dr("PV5ART") & ")"
                    CmpDes = CmpDes & "(FUN-ASIGNACION=PV6ART|" & Dr("PV6ART") & ")"
                    CmpDes = CmpDes & "(FUN-ASIGNACION=FAMART|" & Dr("FAMART") & ")"
                    ' Exactly one of these six conditions can hold, so PREDAC takes PV1ART to
                    ' PV6ART according to @TARMESA 1 to 6.
                    CmpDes = CmpDes & "(FUN-CONDVALORS=(@TARMESA|=|1)|(FUN-ASIGNACION=PREDAC|" & Dr("PV1ART") & ")|)"
                    CmpDes = CmpDes & "(FUN-CONDVALORS=(@TARMESA|=|2)|(FUN-ASIGNACION=PREDAC|" & Dr("PV2ART") & ")|)"
                    CmpDes = CmpDes & "(FUN-CONDVALORS=(@TARMESA|=|3)|(FUN-ASIGNACION=PREDAC|" & Dr("PV3ART") & ")|)"
                    CmpDes = CmpDes & "(FUN-CONDVALORS=(@TARMESA|=|4)|(FUN-ASIGNACION=PREDAC|" & Dr("PV4ART") & ")|)"
                    CmpDes = CmpDes & "(FUN-CONDVALORS=(@TARMESA|=|5)|(FUN-ASIGNACION=PREDAC|" & Dr("PV5ART") & ")|)"
                    CmpDes = CmpDes & "(FUN-CONDVALORS=(@TARMESA|=|6)|(FUN-ASIGNACION=PREDAC|" & Dr("PV6ART") & ")|)"
                End If
                CmpDes = CmpDes & "(FUN-ASIGNACION=FAMART|" & Dr("FAMART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=KOUDAC|" & Dr("KOUART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=PESART|" & Dr("PESART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=PE1ART|" & Dr("PE1ART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=GLOART|" & Dr("GLOART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=TE1ART|" & Dr("TE1ART") & ")"
                CmpDes = CmpDes & "(FUN-ASIGNACION=AGRSNART|" & Dr("AGRSNART") & ")"
                CmpDes = CmpDes & "(BOT-DATOS)"
                CmpDes = CmpDes & "(BOT-VISOR)"
                CmpDes = CmpDes & "(FUN-CCOLOR-BOT=ART" & VB.Format(FamArt, "0000000") & VB.Format(Fil, "00") & VB.Format(Cont1, "00") & "|503|501)"
                ' When BALPCSIS is "B", choosing an employee to charge switches the operation to
                ' VENTAS, and any operation other than price lookup asks for an employee. With any
                ' other BALPCSIS value the line is added directly.
                If Par("BALPCSIS") = "B" Then
                    CmpDes = CmpDes & "(FUN-CONDVALORS=(@OPERACION|=|ELEGIR EMPLEADO PARA COBRAR)|(FUN-ASIGNACION=OPERACION|VENTAS)|)(FUN-CONDVALORS=(@OPERACION|<>|CONSULTA PRECIOS)|(BOT-EMPLE)|)"
                Else
                    CmpDes = CmpDes & "(FUN-TAC-LINDAC=)"
                End If

                ' Child articles add a BOT-FAM13 action at the end of their script.
                If Dr.Table.Columns.IndexOf("ARTPADRE") <> -1 Then
                    If Dr("ARTPADRE") <> "" Then
                        CmpDes = CmpDes & "(BOT-FAM13)"
                    End If
                End If
            End If

            miboton.Acc = CmpDes

            Añade_Boton(I2, miboton)

            ' Updates the family's button range and stores this article's button index in the
            ' row's IBOT.
            Dim druFam() As DataRow = GridDs(Gi("FAM")).Tables(0).Select("CODFAM=" & CInt(FamArt))
            If druFam(0)("BOTARTINI") = 0 Then druFam(0)("BOTARTINI") = I2
            druFam(0)("BOTARTFIN") = I2
            Dr("IBOT") = I2
        Next

        'FAMILIES -------------------------------------------------------------------
        Fil = 1
        ' Family section: the page counter, the cell counter and the cursor restart at the family
        ' grid origin.
        Cont1 = 0
        X = Bot07X
        Y = Bot07Y

        ' BOTINIFAM gets I2 + 1 before any family button is added and BOTFINFAM gets I2 after the
        ' last, so together they bound the family section.
        Texto("BOTINIFAM").Text = CStr(I2 + 1)

        Dim ImaFam As MemoryStream
        Dim ArrBytes As Byte()

        For Each Dr As DataRow In GridDs(Gi("FAM")).Tables(0).Rows
            QuitarNulos(Dr, True, False, "")
            Cont1 = Cont1 + 1
            ' Builds paging buttons inside the loop only while the pages so far cannot hold every
            ' family. On a 4x3 grid (10 per page) with 25 families, pages 1 and 2 pass (10 and 20
            ' < 25), page 3 fails (30), and its buttons are added after the loop.
            If (Fil * (Bot05Y * Bot05X - 2)) < GridDs(Gi("FAM")).Tables(0).Rows.Count Then

                ' The "-" takes the bottom-left cell of page Fil when the cursor reaches it: Cont1
                ' = 9 on page 1 and 19 on page 2 for a 4x3 grid. It is placed at the running
                ' cursor, which is then advanced.
                If Cont1 = ((Fil - 1) * (Bot05X * Bot05Y - 2) + Bot05X * (Bot05Y - 1) + 1) Then
                    miboton = New MiButton
                    miboton.Nombre = "FAM-" & Cont1
                    miboton.Name = miboton.Nombre
                    miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                    miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot06X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot06Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                    miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
                    miboton.BackColor = MiColor(MiVisu, "", "")
                    miboton.ForeColor = MiColor("501", "", "")

                    Tab.TabPages(I1 - 1).Controls.Add(miboton)


                    dcbot1 = New DataColumn
                    dcbot1.DataType = System.Type.GetType("System.String")

                    dcbot1.ColumnName = miboton.Nombre
                    dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
                    Botones.Columns.Add(dcbot1)

                    miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
                    X = X + Bot06X + Bot01Vx

                    ' Only a "-" falling within the first full grid (Cont1 <= Bot05X*Bot05Y),
                    ' which is page 1's, starts visible.
                    If Cont1 > (Bot05Y * Bot05X) Then
                        miboton.Visible = False
                    Else
                        miboton.Visible = True
                    End If
                    miboton.Text = "-"
                    miboton.Datos = "FAMPAG" & VB.Format(Fil, "00")
                    CmpDes = ""
                    CmpDes = CmpDes & "(FUN-TAC-BORCOL=FAM)"
                    CmpDes = CmpDes & "(FUN-TPV-TACFUN=FAMPAG" & VB.Format(Fil - 1, "00") & ")"
                    miboton.Acc = CmpDes

                    Añade_Boton(I2, miboton)
                    ' Cont3 keeps page 1's "-" index so that, after the loop, its jump can be
                    ' pointed at the last page.
                    If Fil - 1 = 0 Then Cont3 = I2

                End If


                ' The "+" is placed after the page's last family, at Cont1 = 11, 21 and so on for
                ' 10 per page. The cursor then goes back to the origin for the next page.
                If Cont1 = (Fil * (Bot05X * Bot05Y - 2) + 1) Then
                    miboton = New MiButton
                    miboton.Nombre = "FAM+" & Cont1
                    miboton.Name = miboton.Nombre

                    miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                    miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot06X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot06Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                    miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
                    miboton.BackColor = MiColor(MiVisu, "", "")
                    miboton.ForeColor = MiColor("501", "", "")

                    Tab.TabPages(I1 - 1).Controls.Add(miboton)

                    dcbot1 = New DataColumn
                    dcbot1.DataType = System.Type.GetType("System.String")
                    dcbot1.ColumnName = miboton.Nombre
                    dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
                    Botones.Columns.Add(dcbot1)
                    miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
                    miboton.Text = "+"
                    miboton.Datos = "FAMPAG" & VB.Format(Fil, "00")
                    CmpDes = ""
                    CmpDes = CmpDes & "(FUN-TAC-BORCOL=FAM)"
                    CmpDes = CmpDes & "(FUN-TPV-TACFUN=FAMPAG" & VB.Format(Fil + 1, "00") & ")"
                    miboton.Acc = CmpDes
                    Añade_Boton(I2, miboton)
                    X = Bot07X
                    Y = Bot07Y
                    Fil = Fil + 1

                End If
            End If


            ' On pages after the first, the cursor skips the bottom-left cell at the start of the
            ' last row, keeping it for that page's "-", whether that button is made in the loop or
            ' after it.
            If Fil > 1 And X = Bot07X And Y = Bot07Y + (Bot06Y + Bot01Vy) * (Bot05Y - 1) Then
                X = X + Bot06X + Bot01Vx
            End If

            miboton = New MiButton
            miboton.Nombre = "FAM" & VB.Format(Cont1, "00")
            miboton.Name = miboton.Nombre
            miboton.Location = New System.Drawing.Point(Resolu(CStr(X), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
            miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot06X), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot06Y), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            miboton.BackColor = MiColor("561", "", "")
            miboton.ForeColor = MiColor("501", "", "")

            Tab.TabPages(I1 - 1).Controls.Add(miboton)
            dcbot1 = New DataColumn
            dcbot1.DataType = System.Type.GetType("System.String")
            dcbot1.ColumnName = miboton.Nombre
            dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
            Botones.Columns.Add(dcbot1)
            miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
            X = X + Bot06X + Bot01Vx
            ' Each earlier page used two cells for "-" and "+" that Cont1 did not count, so
            ' 2*(Fil-1) is added back. With 4 columns on page 2, family 11 counts as 13 and family
            ' 14 as 16, so the row breaks after the fourth family as on page 1.
            If (Cont1 + (Fil - 1) * 2) Mod Bot05X = 0 Then
                X = Bot07X
                Y = Y + Bot06Y + Bot01Vy
            End If
            ' Only families on page 1 start visible.
            If Fil > 1 Then
                miboton.Visible = False
            Else
                miboton.Visible = True
            End If
            miboton.Text = Dr("NOMFAM")
            miboton.Datos = "FAMPAG" & VB.Format(Fil, "00")
            miboton.Def = Dr("CODFAM")

            NumIma = NumIma + 1
            ReDim Preserve MIma(NumIma)
            ReDim Preserve IndexIma(NumIma)
            MIma(NumIma) = New PictureBox
            MIma(NumIma).Location = miboton.Location
            MIma(NumIma).Size = miboton.Size
            If Glo_Desarrollo Then Me.ToolTip1.SetToolTip(MIma(NumIma), miboton.Nombre)
            ' Default case: the default picture is saved as JPEG bytes into IMAFAM and ISNFAM is
            ' set to "S". Both branches then read the picture back from IMAFAM.
            If (Dr("ISNFAM") <> "S" Or MiPvp = "N") Then
                SW1 = "1"
                Dr("ISNFAM") = "S"

                If MiImas Is Nothing Then MiImas = Image.FromFile(Replace(WsofysPath + "\BpcBot01.png", "\", IO.Path.DirectorySeparatorChar))
                ImaFam = New MemoryStream()
                MiImas.Save(ImaFam, Imaging.ImageFormat.Jpeg)
                ArrBytes = ImaFam.ToArray
                Dr("IMAFAM") = ArrBytes
            Else
                SW1 = "2"
            End If
            MIma(NumIma).Image = Convierte_Dato_Imagen(Dr, "IMAFAM")
            ' SW1 tells Datos_Imagen_Tpv which case applied ("1" for default, "2" for stored), and
            ' the price argument is 0 for families.
            MIma(NumIma).Image = Datos_Imagen_Tpv(Pantalla, "FAM", MIma(NumIma).Image, Dr("CODFAM"), Mid(Dr("NOMFAM"), 1, 20), 0, SW1)
            MIma(NumIma).SizeMode = PictureBoxSizeMode.StretchImage

            MIma(NumIma).Location = miboton.Location
            MIma(NumIma).Name = miboton.Nombre
            Tab.TabPages(I1 - 1).Controls.Add(MIma(NumIma))
            AddHandler MIma(NumIma).Click, AddressOf PictureBox_Click
            ' The picture box takes the button's visibility and the button is hidden, so on screen
            ' the picture stands in for the family button.
            MIma(NumIma).Visible = miboton.Visible
            miboton.Visible = False


            miboton.Datos = miboton.Datos + "|IMA" & VB.Format(NumIma, "000")
            CmpDes = ""
            CmpDes = CmpDes & "(FUN-TAC-BORCOL=FAM)"
            ' On TPV-PED a family touch also clears TOTALCAN before the family is activated.
            If Pantalla = "TPV-PED" Then
                CmpDes = CmpDes & "(FUN-ASIGNACION=TOTALCAN|)"
            End If
            CmpDes = CmpDes & "(FUN-TPV-TACFUN=FAMACT|" & Dr("CODFAM") & ")"
            CmpDes = CmpDes & "(FUN-ASIGNACION=WFAM|" & Dr("CODFAM") & ")"
            CmpDes = CmpDes & "(FUN-CCOLOR-BOT=FAM" & VB.Format(Cont1, "00") & "|503|501)"

            miboton.Acc = CmpDes
            Añade_Boton(I2, miboton)
            Dr("IBOT") = I2
        Next
        ' The last page's "-" and "+" were not made in the loop, so they go at its bottom-left and
        ' bottom-right cells. Page 1's "-", whose action pointed at page 00, is redirected to this
        ' last page.
        If Fil > 1 Then
            Cont1 = Cont1 + 1
            MBot(Cont3).Acc = "(FUN-TPV-TACFUN=FAMPAG" & VB.Format(Fil, "00") & ")"
            miboton = New MiButton
            miboton.Nombre = "FAM-" & Cont1
            miboton.Name = miboton.Nombre
            X = Bot07X
            Y = Bot07Y + (Bot06Y + Bot01Vy) * (Bot05Y - 1)
            miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
            miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot06X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot06Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
            miboton.BackColor = MiColor(MiVisu, "", "")
            miboton.ForeColor = MiColor("501", "", "")
            Tab.TabPages(I1 - 1).Controls.Add(miboton)
            dcbot1 = New DataColumn

            dcbot1.DataType = System.Type.GetType("System.String")

            dcbot1.ColumnName = miboton.Nombre
            dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
            Botones.Columns.Add(dcbot1)
            miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
            miboton.Visible = False
            miboton.Text = "-"
            miboton.Datos = "FAMPAG" & VB.Format(Fil, "00")
            CmpDes = ""
            CmpDes = CmpDes & "(FUN-TAC-BORCOL=FAM)"
            CmpDes = CmpDes & "(FUN-TPV-TACFUN=FAMPAG" & VB.Format(Fil - 1, "00") & ")"
            miboton.Acc = CmpDes
            Añade_Boton(I2, miboton)

            Cont1 = Cont1 + 1
            miboton = New MiButton
            miboton.Nombre = "FAM+" & Cont1
            miboton.Name = miboton.Nombre
            X = Bot07X + (Bot06X + Bot01Vx) * (Bot05X - 1)
            Y = Bot07Y + (Bot06Y + Bot01Vy) * (Bot05Y - 1)
            miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
            miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot06X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot06Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
            miboton.BackColor = MiColor(MiVisu, "", "")
            miboton.ForeColor = MiColor("501", "", "")
            Tab.TabPages(I1 - 1).Controls.Add(miboton)

            dcbot1 = New DataColumn

            dcbot1.DataType = System.Type.GetType("System.String")

            dcbot1.ColumnName = miboton.Nombre
            dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
            Botones.Columns.Add(dcbot1)
            miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
            miboton.Visible = False
            miboton.Text = "+"
            miboton.Datos = "FAMPAG" & VB.Format(Fil, "00")
            CmpDes = ""
            CmpDes = CmpDes & "(FUN-TAC-BORCOL=FAM)"
            ' "+" on the last page wraps back to page 01.
            CmpDes = CmpDes & "(FUN-TPV-TACFUN=FAMPAG" & VB.Format(1, "00") & ")"
            miboton.Acc = CmpDes
            Añade_Boton(I2, miboton)

        End If
        ' The last index used in the family section.
        Texto("BOTFINFAM").Text = CStr(I2)


        ' USUARIOS -------------------------------------------------------------------
        Fil = 1
        Cont1 = 0
        X = Bot10X
        Y = Bot10Y

        Texto("BOTINIUSU").Text = CStr(I2 + 1)

        For Each Dr As DataRow In GridDs(Gi("USU")).Tables(0).Rows
            Cont1 = Cont1 + 1

            If (Fil * (Bot08Y * Bot08X - 2)) < GridDs(Gi("USU")).Tables(0).Rows.Count Then
                If Cont1 = ((Fil - 1) * (Bot08X * Bot08Y - 2) + Bot08X * (Bot08Y - 1) + 1) Then
                    miboton = New MiButton
                    miboton.Nombre = "USU-" & Cont1
                    miboton.Name = miboton.Nombre
                    ' The "-" goes to the bottom-left cell of the user grid.
                    X = Bot10X
                    Y = Bot10Y + (Bot09Y + Bot01Vy) * (Bot08Y - 1)
                    miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                    miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot09X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot09Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                    miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
                    miboton.BackColor = MiColor(MiVisu, "", "")
                    miboton.ForeColor = MiColor("501", "", "")
                    Tab.TabPages(I1 - 1).Controls.Add(miboton)
                    dcbot1 = New DataColumn
                    dcbot1.DataType = System.Type.GetType("System.String")
                    dcbot1.ColumnName = miboton.Nombre
                    dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
                    Botones.Columns.Add(dcbot1)
                    miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")

                    X = X + Bot09X + Bot01Vx

                    If Cont1 > (Bot08Y * Bot08X) Then
                        miboton.Visible = False
                    Else
                        miboton.Visible = True
                    End If
                    miboton.Text = "-"
                    miboton.Datos = "USUPAG" & VB.Format(Fil, "00")
                    CmpDes = ""
                    CmpDes = CmpDes & "(FUN-TAC-BORCOL=USU)"
                    CmpDes = "(FUN-TPV-TACFUN=USUPAG" & VB.Format(Fil - 1, "00") & ")"
                    miboton.Acc = CmpDes

                    Añade_Boton(I2, miboton)

                    ' Cont3 is reused for the users' page-1 "-"; the family value was already
                    ' consumed at the family block's end.
                    If Fil - 1 = 0 Then Cont3 = I2

                End If

                If Cont1 = (Fil * (Bot08X * Bot08Y - 2) + 1) Then
                    miboton = New MiButton
                    miboton.Nombre = "USU+" & Cont1
                    miboton.Name = miboton.Nombre
                    ' The "+" goes to the bottom-right cell; the cursor then returns to the origin
                    ' for the next page.
                    X = Bot10X + (Bot09X + Bot01Vx) * (Bot08X - 1)
                    Y = Bot10Y + (Bot09Y + Bot01Vy) * (Bot08Y - 1)
                    miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                    miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot09X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot09Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                    miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
                    miboton.BackColor = MiColor(MiVisu, "", "")
                    miboton.ForeColor = MiColor("501", "", "")
                    Tab.TabPages(I1 - 1).Controls.Add(miboton)
                    dcbot1 = New DataColumn
                    dcbot1.DataType = System.Type.GetType("System.String")
                    dcbot1.ColumnName = miboton.Nombre
                    dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
                    Botones.Columns.Add(dcbot1)
                    miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
                    miboton.Text = "+"
                    miboton.Datos = "USUPAG" & VB.Format(Fil, "00")
                    CmpDes = ""
                    CmpDes = CmpDes & "(FUN-TAC-BORCOL=USU)"
                    CmpDes = "(FUN-TPV-TACFUN=USUPAG" & VB.Format(Fil + 1, "00") & ")"
                    miboton.Acc = CmpDes

                    Añade_Boton(I2, miboton)


                    X = Bot10X
                    Y = Bot10Y

                    Fil = Fil + 1

                End If
            End If


            ' Same skip of the bottom-left cell on later pages as for families.
            If Fil > 1 And X = Bot10X And Y = Bot10Y + (Bot09Y + Bot01Vy) * (Bot08Y - 1) Then
                X = X + Bot09X + Bot01Vx
            End If
            miboton = New MiButton
            miboton.Nombre = "USU" & VB.Format(Cont1, "00")
            miboton.Name = miboton.Nombre
            miboton.Location = New System.Drawing.Point(Resolu(CStr(X), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
            miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot09X), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot09Y), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            miboton.BackColor = MiColor("561", "", "")
            miboton.ForeColor = MiColor("501", "", "")
            Tab.TabPages(I1 - 1).Controls.Add(miboton)
            dcbot1 = New DataColumn
            dcbot1.DataType = System.Type.GetType("System.String")
            dcbot1.ColumnName = miboton.Nombre
            dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
            Botones.Columns.Add(dcbot1)
            miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
            X = X + Bot09X + Bot01Vx
            ' Same row-wrap offset of two cells per earlier page as for families.
            If (Cont1 + (Fil - 1) * 2) Mod Bot08X = 0 Then
                X = Bot10X
                Y = Y + Bot09Y + Bot01Vy
            End If
            If Fil > 1 Then
                miboton.Visible = False
            Else
                miboton.Visible = True
            End If
            miboton.Text = Dr("NOMUSU").ToString()
            miboton.Datos = "USUPAG" & VB.Format(Fil, "00")
            miboton.Def = Dr("CODUSU")
            CmpDes = ""
            CmpDes = CmpDes & "(FUN-TAC-BORCOL=USU)"
            ' A user touch stores the user code, the till Glo_Caja and the user name, recolours
            ' the button and runs BOT-SELEMP.
            CmpDes = CmpDes & "(FUN-ASIGNACION=EMPCAC|" & Dr("CODUSU") & ")"
            CmpDes = CmpDes & "(FUN-ASIGNACION=CAJCAC|" & Glo_Caja & ")"
            CmpDes = CmpDes & "(FUN-ASIGNACION=NOMUSU|" & Dr("NOMUSU") & ")"
            CmpDes = CmpDes & "(FUN-CCOLOR-BOT=USU" & VB.Format(Cont1, "00") & "|503|501)"
            CmpDes = CmpDes & "(BOT-SELEMP)"

            ' With BALPCSIS "B", the user's open documents (states O, N, Q) for this till are
            ' looked up. When TPVTACSIS is "M" only documents with a table (MESACAC) are picked;
            ' otherwise only those without one. '@EMPCAC' uses the same @ form as the @TARMESA and
            ' @OPERACION conditions.
            If Par("BALPCSIS") = "B" Then
                If Par("TPVTACSIS") = "M" Then
                    CmpDes = CmpDes & "(FUN-ASIGNASELE=SELECT DOCCAC, TIPCAC, NUMCAC, EMPCAC, CLICAC FROM CAC WHERE EMPCAC = '@EMPCAC' AND ESTCAC IN ('O','N','Q') AND ISNULL(MESACAC,'') <> '' AND CAJCAC = " & Glo_Caja & "|DOCCAC|TIPCAC|NUMCAC|EMPCAC|CLICAC)"
                Else
                    CmpDes = CmpDes & "(FUN-ASIGNASELE=SELECT DOCCAC, TIPCAC, NUMCAC, EMPCAC, CLICAC FROM CAC WHERE EMPCAC = '@EMPCAC' AND ESTCAC IN ('O','N','Q') AND ISNULL(MESACAC,'') = '' AND CAJCAC = " & Glo_Caja & "|DOCCAC|TIPCAC|NUMCAC|EMPCAC|CLICAC)"
                End If
                CmpDes = CmpDes & "(FUN-CONDVALORS=(@OPERACION|<>|ELEGIR EMPLEADO PARA COBRAR)|(FUN-TAC-LINDAC=)|(BOT-IMPYCOB))"
            Else
                ' Other BALPCSIS values set the operation to VENTAS and clear CODDAC.
                CmpDes = CmpDes & "(FUN-ASIGNACION=OPERACION|VENTAS)(FUN-ASIGNACION=CODDAC|)"
            End If

            miboton.Acc = CmpDes

            Añade_Boton(I2, miboton)

            ' The user's button index is stored in the row's IBOT.
            Dr("IBOT") = I2
        Next

        ' The users' last page gets its closing "-" and "+", and page 1's "-" is pointed at it, as
        ' was done for families.
        If Fil > 1 Then

            MBot(Cont3).Acc = "(FUN-TPV-TACFUN=USUPAG" & VB.Format(Fil, "00") & ")"
            Cont1 = Cont1 + 1
            miboton = New MiButton
            miboton.Nombre = "USU-" & Cont1
            miboton.Name = miboton.Nombre
            X = Bot10X
            Y = Bot10Y + (Bot09Y + Bot01Vy) * (Bot08Y - 1)
            miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
            miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot09X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot09Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
            miboton.BackColor = MiColor(MiVisu, "", "")
            miboton.ForeColor = MiColor("501", "", "")
            Tab.TabPages(I1 - 1).Controls.Add(miboton)
            dcbot1 = New DataColumn

            dcbot1.DataType = System.Type.GetType("System.String")

            dcbot1.ColumnName = miboton.Nombre
            dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
            Botones.Columns.Add(dcbot1)
            miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
            miboton.Visible = False
            miboton.Text = "-"
            miboton.Datos = "USUPAG" & VB.Format(Fil, "00")
            CmpDes = ""
            CmpDes = CmpDes & "(FUN-TAC-BORCOL=USU)"
            CmpDes = "(FUN-TPV-TACFUN=USUPAG" & VB.Format(Fil - 1, "00") & ")"
            miboton.Acc = CmpDes
            Añade_Boton(I2, miboton)
            Cont1 = Cont1 + 1
            miboton = New MiButton
            miboton.Nombre = "USU+" & Cont1
            miboton.Name = miboton.Nombre
            X = Bot10X + (Bot09X + Bot01Vx) * (Bot08X - 1)
            Y = Bot10Y + (Bot09Y + Bot01Vy) * (Bot08Y - 1)
            miboton.Location = New System.Drawing.Point(Resolu(CStr(X + 1), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(Y + 1), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
            miboton.Size = New System.Drawing.Size(Resolu(CStr(Bot09X - 0), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(Bot09Y - 0), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
            miboton.Font = New Drawing.Font(Me.Font.Name, Me.Font.Size * 2, FontStyle.Bold)
            miboton.BackColor = MiColor(MiVisu, "", "")
            miboton.ForeColor = MiColor("501", "", "")
            Tab.TabPages(I1 - 1).Controls.Add(miboton)
            dcbot1 = New DataColumn

            dcbot1.DataType = System.Type.GetType("System.String")

            dcbot1.ColumnName = miboton.Nombre
            dcbot1.Caption = VB.Format(I1, "00") + formato(Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "00000", 0)
            Botones.Columns.Add(dcbot1)
            miboton.Caption = Campos_Caption(I1, Tab.TabPages(I1 - 1).Controls.IndexOf(miboton), "", "0")
            miboton.Visible = False
            miboton.Text = "+"
            miboton.Datos = "USUPAG" & VB.Format(Fil, "00")
            CmpDes = ""
            CmpDes = CmpDes & "(FUN-TAC-BORCOL=USU)"
            ' "+" on the last user page wraps back to page 01.
            CmpDes = "(FUN-TPV-TACFUN=USUPAG" & VB.Format(1, "00") & ")"
            miboton.Acc = CmpDes
            Añade_Boton(I2, miboton)

        End If
        ' BOTINIUSU and BOTFINUSU bound the user section's button indexes.
        Texto("BOTFINUSU").Text = CStr(I2)


    End Sub

End Class
