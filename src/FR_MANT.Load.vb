' Builds a screen when the form loads, driven by one configuration row. The row named by
' Comm_Pantalla is read from DsFrm, and is loaded through Carga_Panta_Config if it is missing. Its
' columns set the form's size and position, its colours, an optional header panel, its tab pages,
' a polling timer and a read-only list grid. The builders run in a fixed order: AddGrids_Previo,
' AddLabels, AddTextos(False), AddGrids, AddBotones, AddOtrosGraficos and AddCuadros, then the
' list, then AddTextos(True), Activa_Calculos and Manejador. After a licence check, a list screen
' is filled through Selecciona and any other screen starts through Scr_Init.
Imports Meltavia.Cursores.Salida
Imports Meltavia.Datos
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Threading

Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Meltavia.Cursores
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs once per load and is where the screen's controls are decided. The Add* builders and the
    ''' list code below all depend on Fila_Frm, Pantalla, PantaOriginalX and PantaOriginalY, so
    ''' those are set first. Every exit before the end returns with Cargando still True. When the
    ''' screen is missing, the form is also closed.
    ''' </summary>
    Private Sub FR_MANT_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' i and j are Int16, so tab, column and control counts walked with them must stay below
        ' 32768.
        Dim i, j, ind_Salida, ind_Coma, num_cpos, Ind_Boton, Num_Texto, Num_Boton, Num_lin, Num_Bot, Num_Txt, Ind_Txt, Num_Combo As Int16
        Dim Linea, Linea_ant, Nombre_Tabla, Nombre_Campo, Pars_A_LAred, Instruc, Valorces, Dato, Mensabot, Foro As String
        Dim TxtCampos() As String, DT As DataTable, Data_Column As DataColumn, Font As System.Drawing.Font, Fuentegrid As Single, CampoTexto, CampoBoton As String
        ' Scale for the header panel buttons. It stays 1 except on a PRIN screen without tabs in
        ' the newer style, where it becomes 1.2. The online help button then grows from 140x60 to
        ' 168x72, and its offset from the right edge grows by the same factor.
        Dim Factor_Resolucion As Single = 1
        Dim bXXX As Boolean
        Dim Fuentebot As System.Drawing.FontStyle
        Dim Bot As MiButton
        Dim Tex As MiTextbox
        Dim Fontesct As Single, ColorForeCo As String
        Dim FilaTexto() As DataRow, FilaBoton() As DataRow, Filita As DataRow
        '
        Last_Hora_Verifactu = Now
        ' If the screen name is found inside Pantallas_Ram, the global Glo_Sistema_Paint2 flag is
        ' turned off, and nothing here sets it back. InStr matches substrings, so a short name
        ' such as U-CAL also matches when only U-CAL2 is listed.
        If Glo_Sistema_Paint2 Then
            If InStr(Pantallas_Ram, Comm_Pantalla) > 0 Then Glo_Sistema_Paint2 = False 'Espera
        End If
        Cargando = True
        ' Keeps copies of Comm_Envio and Comm_Pantalla_Acciones while the flag is still on,
        ' because the licence check further down can empty the originals.
        If Glo_Sistema_Paint2 Then
            Sistema_Paint2_Comm_Envio = Comm_Envio
            Sistema_Paint2_Comm_Pantalla_Acciones = Comm_Pantalla_Acciones
        End If
        Ejecutando_Acciones_Reloj = False
        Esperando_RS232 = False
        Ultimo_Label_Animado = ""
        Ultimo_Texto_Animado = ""
        Last_OrderBy = ""
        DebePasarPorCero = False
        PesoEstable = False
        Si_Va_A = ""
        Debe_Ir_A = ""
        ' Size adjustments read from parameters. FormFontSize is a percentage applied to the form
        ' font (12 with 25 gives 15). A TabFontSize of 0 falls back to a default chosen below. A
        ' non-zero ListaPrinFontSize overrides the list's own FTAFRM size.
        FormFontSize = Valor(Par("RESTAMPAN"))
        TxtFontSize = Valor(Par("RESTAMTXT"))
        LblFontSize = Valor(Par("RESTAMLBL"))
        CuaFontSize = Valor(Par("RESTAMCUA"))
        TabFontSize = Valor(Par("RESTAMPES"))
        GridFontSize = Valor(Par("RESTAMLIS"))
        ListaPrinFontSize = Valor(Par("RESTAMLIP"))
        Grids_Con_Botones = ""
        Ultima_Select = ""
        ' The control arrays restart with a single slot on each load. The licence loops below walk
        ' from 0 to UBound minus 1, so they never treat the last slot as a control.
        ReDim MTxt(0)
        ReDim MBot(0)
        ReDim MCua(0)
        ReDim MOpt(0)
        ReDim MCom(0)
        ReDim Fas_Bot(0)
        ReDim MIma(0)
        ReDim IndexIma(0)
        If Glo_Tpv Then Glo_Hoy = ""
        ' The enabled and disabled colours are kept as colour code strings, the form that MiColor
        ' takes throughout this method, not as Color values.
        ColorL_Disable = "504"
        ColorF_Disable = "505"
        ColorL_Enable = "506"
        ColorF_Enable = "507"
        Permite_ActivaTab_Teclado = True
        OverWriteMode = False
        If Existe_Icono Then Me.Icon = i_icono
        Editando_NumGrid = -1
        Permite_Insertar_Linea = True
        Primera_Carga = True
        Pantalla_Limpia = True
        TabOcultos = ""

        'Primero inserto el LOG
        Pantalla = Comm_Pantalla
        ' Pantalla, copied from Comm_Pantalla just above, is the key for the configuration lookup
        ' and for every screen-specific branch below.
        IdPantalla = Comm_IdPantalla
        Select_Actual = ""
        Colores_Listas = ""
        If Not Depura_Men Then Depura("#-LOAD " & Pantalla)
        Fic = ""
        Loc_Acciones = ""
        Datos_ok = False
        Datos_ant = False
        Buscando = False
        Enviando = False
        Es_Alta = False
        Es_Modi = False
        Textos_En_Pestaña1 = False
        Procesando_AbrFrm = False

        'TOMA DE VARIABLES PARA EL FORM
        Fila_Frm = DsFrm.Tables(0).Select("NOMFRM = '" & Pantalla & "'")
        ' The screen name is placed between single quotes in the DataTable.Select filter, so it
        ' must not contain one. When no row matches, the configuration is reloaded once and the
        ' lookup repeated. A second miss shows a message, closes the form and leaves with Cargando
        ' still True.
        If UBound(Fila_Frm) = -1 Then
            Carga_Panta_Config(Pantalla, False) 'No está cargado en DsFrm entonces lo actualizo 
            Fila_Frm = DsFrm.Tables(0).Select("NOMFRM = '" & Pantalla & "'") 'Vuelvo a mirar
            If UBound(Fila_Frm) = -1 Then
                MsgBox("La pantalla " & Pantalla & " no existe", vbCritical + vbSystemModal, "AVISO")
                Me.Close()
                Exit Sub
            End If
        End If
        Teclas = Teclado.Copy()
        With Fila_Frm(0)
            ' POSFRM 1 centres the form on the screen and 2 centres it on the parent; any other
            ' value keeps the designed start position. An empty POSFRM is written back as 1
            ' further down, after this read, so it only affects later loads of this screen from
            ' the cached row.
            If .Item("POSFRM") = "1" Then
                Me.StartPosition = FormStartPosition.CenterScreen
            ElseIf .Item("POSFRM") = "2" Then
                Me.StartPosition = FormStartPosition.CenterParent
            End If
            EstFrm = Cadena(Fila_Frm(0)("ESTFRM"))
            TitFrm = Cadena(Fila_Frm(0)("TITFRM"))
            If Glo_Idioma Then TitFrm = Idioma(TitFrm)
            Fi1Frm = Cadena(Fila_Frm(0)("FI1FRM"))
            Fi2Frm = Cadena(Fila_Frm(0)("FI2FRM"))
            ' A zero RESTAMPES chooses the tab font size: 7 for the newer style when ResolucionX
            ' is not 1, otherwise 10.
            If TabFontSize = 0 Then
                If Version11(EstFrm) Then
                    If ResolucionX = 1 Then
                        TabFontSize = 10
                    Else
                        TabFontSize = 7
                    End If
                Else
                    TabFontSize = 10
                End If
            End If
            Carga_Iconos(Version11(EstFrm))

            Dim _CadDat As String = Cadena(.Item("DATFRM"))
            ' Only a non-empty DATFRM replaces cnn; with an empty one the connection already held
            ' in cnn stays in use.
            If _CadDat <> "" Then
                cnn = Genera_Cnn(Cadena(.Item("DATFRM")))
            End If
            ' The designed size from TAXFRM and TAYFRM is the reference passed to every Resolu
            ' call below, so it must be stored before any control is sized or placed.
            Tamx = .Item("TAXFRM")
            Tamy = .Item("TAYFRM")
            PantaOriginalX = .Item("TAXFRM")
            PantaOriginalY = .Item("TAYFRM")
            Me.Size = New System.Drawing.Size(Resolu(CType(.Item("TAXFRM"), String), "X", PantaOriginalX, PantaOriginalY, "FORMSIZE"), Resolu(CType(.Item("TAYFRM"), String), "Y", PantaOriginalX, PantaOriginalY, "FORMSIZE"))
            ' A maximized form designed narrower than 1000 or lower than 600 goes back to the
            ' normal state; for example, a 1024x560 design is restored because of its height.
            If Me.WindowState = FormWindowState.Maximized And (PantaOriginalX < 1000 Or PantaOriginalY < 600) Then Me.WindowState = FormWindowState.Normal
            Dim XX, YY As Integer
            ' The calculator and the touch keypad are placed from Comm_Par1 and Comm_Par2, which
            ' become 10 when empty. The keypad's values are scaled through Resolu, while the
            ' calculator's are raw pixels. Both values are emptied afterwards so they do not carry
            ' over to the next screen that is opened.
            If Pantalla = "U-CAL" Or Pantalla = "TAC-TEC" Then 'Calculadora y TPV
                If Nada(Comm_Par1, True) Then Comm_Par1 = "10"
                If Nada(Comm_Par2, True) Then Comm_Par2 = "10"
                If Pantalla = "TAC-TEC" Then
                    XX = Resolu(Comm_Par1, "X", PantaOriginalX, PantaOriginalY, "FORMLOCATION")
                    YY = Resolu(Comm_Par2, "Y", PantaOriginalX, PantaOriginalY, "FORMLOCATION")
                    Me.Location = New System.Drawing.Point(XX, YY)
                Else
                    Me.Location = New System.Drawing.Point(Comm_Par1, Comm_Par2)
                End If
                Comm_Par1 = ""
                Comm_Par2 = ""
            Else
                XX = Resolu(CType(.Item("POXFRM"), String), "X", PantaOriginalX, PantaOriginalY, "FORMLOCATION")
                YY = Resolu(CType(.Item("POYFRM"), String), "Y", PantaOriginalX, PantaOriginalY, "FORMLOCATION")
                ' On a U-BALPC screen with more than one monitor, and with neither development
                ' flag set, the configured position is replaced by the fixed point 1025,225.
                If Mid(Pantalla, 1, 7) = "U-BALPC" Then
                    If Not (Glo_Desarrollo Or Glo_DesarrolloBraletro) Then
                        If Monitores() > 1 Then
                            XX = 1025
                            YY = 225
                        End If
                    End If
                End If
                Me.Location = New System.Drawing.Point(XX, YY)
            End If
            'Monta Panel de control y Logo
            If Version11(EstFrm) Then
                ' Header panel of the newer style, as wide as the form. Its height is 113 design
                ' units on a PRIN screen without tabs and 71 otherwise.
                MiPanel = New System.Windows.Forms.Panel()
                MiPanel.Name = "MIPANEL"
                If Mid(Pantalla, 1, 4) = "PRIN" And Val(.Item("TABFRM")) = 0 Then
                    MiPanel.Size = New System.Drawing.Size(Me.Size.Width, Resolu(CStr(113), "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
                    Factor_Resolucion = 1.2
                Else
                    MiPanel.Size = New System.Drawing.Size(Me.Size.Width, Resolu(CStr(71), "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
                End If
                MiPanel.Location = New System.Drawing.Point(0, 0)
                MiPanel.BackColor = MiColor("801", , Pantalla)
                '
                If Pantalla <> "U-PIST-CLU" Then 'La Pista Clubs
                    ' The header buttons are anchored from the panel's right edge. On a 1024-wide
                    ' panel with factor 1, Acerca de spans 674 to 784 and the online button 784 to
                    ' 924, so they abut exactly. Minimise starts at 924 and close at 974. Acerca
                    ' de appears only on the initial screen and opens U-ACERCADE through
                    ' Boton_Click via its Enl value.
                    If Pantalla = Pantalla_Inicial Then
                        Dim NBoton2 As New MiButton
                        NBoton2.Text = "Acerca de"
                        NBoton2.BackColor = MiColor("801", , Pantalla)
                        NBoton2.ForeColor = Color.White
                        NBoton2.Size = New System.Drawing.Size(110 * Factor_Resolucion, 60 * Factor_Resolucion)
                        NBoton2.Location = New System.Drawing.Point(MiPanel.Size.Width - (350 * Factor_Resolucion), 25 * Factor_Resolucion)
                        NBoton2.Font = New System.Drawing.Font("ARIAL", Resolu(CType(8 * Factor_Resolucion, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), System.Drawing.FontStyle.Regular)
                        NBoton2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                        NBoton2.FlatStyle = FlatStyle.Flat
                        NBoton2.FlatAppearance.BorderSize = 0
                        ToolTip1.SetToolTip(NBoton2, NBoton2.Nombre & ":" & "Acerca de Jalmera")
                        MiPanel.Controls.Add(NBoton2)
                        NBoton2.Enl = "U-ACERCADE"
                        NBoton2.Name = "ACERCADE"
                        NBoton2.Nombre = "ACERCADE"
                        AddHandler NBoton2.Click, AddressOf Boton_Click
                    End If
                    'Soporte Online
                    Dim NBoton As New MiButton
                    NBoton.Text = "Asist.Online"
                    NBoton.BackColor = MiColor("801", , Pantalla)
                    NBoton.ForeColor = Color.White
                    NBoton.Size = New System.Drawing.Size(140 * Factor_Resolucion, 60 * Factor_Resolucion)
                    NBoton.Location = New System.Drawing.Point(MiPanel.Size.Width - (240 * Factor_Resolucion), 25 * Factor_Resolucion)
                    NBoton.Font = New System.Drawing.Font("ARIAL", Resolu(CType(8 * Factor_Resolucion, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), System.Drawing.FontStyle.Regular)
                    NBoton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                    NBoton.FlatStyle = FlatStyle.Flat
                    NBoton.FlatAppearance.BorderSize = 0
                    ToolTip1.SetToolTip(NBoton, NBoton.Nombre & ":" & "Ayuda Online Braletro Informática")
                    MiPanel.Controls.Add(NBoton)
                    AddHandler NBoton.Click, AddressOf Asistencia_Online
                    ' On U-USUPAS the online button is still created and added, but hidden.
                    If Pantalla = "U-USUPAS" Then NBoton.Visible = False
                    Dim NBoton3 As New MiButton
                    NBoton3.Text = "_"
                    NBoton3.BackColor = MiColor("801", , Pantalla)
                    NBoton3.ForeColor = Color.White
                    NBoton3.Location = New System.Drawing.Point(MiPanel.Size.Width - (100 * Factor_Resolucion), 5 * Factor_Resolucion)
                    NBoton3.Size = New System.Drawing.Size(30 * Factor_Resolucion, 60 * Factor_Resolucion)
                    NBoton3.Font = New System.Drawing.Font("ARIAL", Resolu(CType(20 * Factor_Resolucion, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), System.Drawing.FontStyle.Regular)
                    NBoton3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                    NBoton3.FlatStyle = FlatStyle.Flat
                    NBoton3.FlatAppearance.BorderSize = 0
                    MiPanel.Controls.Add(NBoton3)
                    ToolTip1.SetToolTip(NBoton3, NBoton3.Nombre & ":" & "Minimizar " & Pantalla)
                    AddHandler NBoton3.Click, AddressOf MinimizaMe
                    Dim NBoton1 As New MiButton
                    NBoton1.Text = "X"
                    NBoton1.BackColor = MiColor("801", , Pantalla)
                    NBoton1.ForeColor = Color.White
                    NBoton1.Location = New System.Drawing.Point(MiPanel.Size.Width - (50 * Factor_Resolucion), 15 * Factor_Resolucion)
                    NBoton1.Size = New System.Drawing.Size(30 * Factor_Resolucion, 60 * Factor_Resolucion)
                    NBoton1.Font = New System.Drawing.Font("ARIAL", Resolu(CType(18 * Factor_Resolucion, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), System.Drawing.FontStyle.Regular)
                    NBoton1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                    NBoton1.FlatStyle = FlatStyle.Flat
                    NBoton1.FlatAppearance.BorderSize = 0
                    ToolTip1.SetToolTip(NBoton1, NBoton1.Nombre & ":" & "Salir de " & Pantalla)
                    MiPanel.Controls.Add(NBoton1)
                    AddHandler NBoton1.Click, AddressOf SalirMe
                    '
                    Dim pic_logo As New PictureBox
                    ' The logo is decoded from the Base64 text in T_Logo. It is placed at half the
                    ' panel width minus 50, which is x 462 on a 1024-wide panel, as a square
                    ' scaled from 80.
                    pic_logo.Image = Base64_Imagen(T_Logo)
                    pic_logo.SizeMode = PictureBoxSizeMode.StretchImage
                    pic_logo.Size = New System.Drawing.Size(Resolu(CStr(80), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(80), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                    pic_logo.Location = New System.Drawing.Point(-50 + (MiPanel.Size.Width / 2), 0)
                    pic_logo.BackColor = Color.Black
                    pic_logo.Name = "NUEVOLOGO"
                    MiPanel.Controls.Add(pic_logo)
                End If
                ' The two message labels are added on every newer-style screen, U-PIST-CLU
                ' included, and start with empty text.
                LblMenBraletro1 = New MiLabel
                LblMenBraletro1.Nombre = "LBL_MENSOFYS"
                LblMenBraletro1.Name = LblMenBraletro1.Nombre
                LblMenBraletro1.Text = ""
                LblMenBraletro1.ForeColor = Color.White
                LblMenBraletro1.BackColor = MiColor("801", , Pantalla)
                LblMenBraletro1.Font = New System.Drawing.Font("ARIAL", Resolu(CType(6, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), System.Drawing.FontStyle.Regular)
                ' The label's position depends on the ratio of Ancho_Pantalla to Alto_Pantalla. At
                ' 1920 by 1080 (1.78) it sits at y 10, and at 1280 by 1024 (1.25) at y 20.
                If Ancho_Pantalla / Alto_Pantalla > 1.6 Then
                    LblMenBraletro1.Location = New System.Drawing.Point(10, 10)
                Else
                    LblMenBraletro1.Location = New System.Drawing.Point(10, 20)
                End If
                LblMenBraletro1.Size = New System.Drawing.Size(Me.Width - 10, 25)
                MiPanel.Controls.Add(LblMenBraletro1)

                LblMenBraletro2 = New MiLabel
                LblMenBraletro2.Nombre = "LBL_MENSOFYS2"
                LblMenBraletro2.Name = LblMenBraletro2.Nombre
                LblMenBraletro2.Text = ""
                LblMenBraletro2.TextAlign = ContentAlignment.BottomLeft
                LblMenBraletro2.ForeColor = Color.White
                LblMenBraletro2.BackColor = MiColor("801", , Pantalla)
                LblMenBraletro2.Font = New System.Drawing.Font("ARIAL", Resolu(CType(5, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE"), System.Drawing.FontStyle.Regular)
                If Ancho_Pantalla / Alto_Pantalla > 1.6 Then
                    LblMenBraletro2.Location = New System.Drawing.Point(10, Resolu(CStr(10), "Y", PantaOriginalX, PantaOriginalY, "LBLLOCATION"))
                    ' The second label is half the form width less 70 above that ratio, or less 50
                    ' otherwise, which gives 442 or 462 on a form 1024 wide.
                    LblMenBraletro2.Size = New System.Drawing.Size(Me.Width / 2 - 70, 50)
                Else
                    LblMenBraletro2.Location = New System.Drawing.Point(10, Resolu(CStr(5), "Y", PantaOriginalX, PantaOriginalY, "LBLLOCATION"))
                    LblMenBraletro2.Size = New System.Drawing.Size(Me.Width / 2 - 50, 50)
                End If
                MiPanel.Controls.Add(LblMenBraletro2)
                ' The panel joins the form only after all its children are in place. Its mouse and
                ' double-click events go to the form's shared handlers.
                Me.Controls.Add(MiPanel)
                AddHandler MiPanel.MouseDown, AddressOf ObjetoMouseDown
                AddHandler MiPanel.MouseUp, AddressOf ObjetoMouseUp
                AddHandler MiPanel.MouseMove, AddressOf ObjetoMouseMove
                AddHandler MiPanel.DoubleClick, AddressOf MiPanel_DoubleClick
            End If
            ' Each timer block below sets Hay_Reloj. When more than one block matches the same
            ' screen, each creates its own timer, except the task block on the initial screen,
            ' which keeps an existing one; Reloj refers to the last one created.
            Quitar_Reloj_AlSalir = False
            Hay_Reloj = False
            ' Hooked before Titulo_Pantalla and before the initial screen appends its licence text
            ' to Text, so those title changes already raise Me_Text_TextChanged.
            AddHandler Me.TextChanged, AddressOf Me_Text_TextChanged
            Titulo_Pantalla()
            ' In the newer style, any COFFRM background is overridden with colour 803. A
            ' newer-style screen without tabs later switches to 502.
            If Not Nada(Fila_Frm(0)("COLFRM")) Then Me.ForeColor = MiColor(CType(Fila_Frm(0)("COLFRM"), String), ":COLFRM", Pantalla)
            If Not Nada(Fila_Frm(0)("COFFRM")) Then Me.BackColor = MiColor(CType(Fila_Frm(0)("COFFRM"), String), ":COFFRM", Pantalla)
            If Version11(EstFrm) Then Me.BackColor = MiColor("803", , Pantalla)
            Fic = Cadena(Fila_Frm(0)("FICFRM")) 'SI SE ESPECIFICA EL CAMPO DE SELECCION LO GUARDO 
            Lfic = Len(Fic)
            ' An unknown FICFRM table only gives a warning here and loading continues. The key
            ' checks on the list skip it, because they require the table to exist in Clv.
            If Fic <> "" Then
                If Clv.Tables.IndexOf(Fic) = -1 Then
                    MsgBox("AVISO: El fichero " & Fic & " no está definido correctamente", vbCritical + vbSystemModal)
                End If
            End If
            If Nada(Fila_Frm(0)("POSFRM")) Then Fila_Frm(0)("POSFRM") = "1"

            'MENSAJES DE AYUDA EN EL WINDOWS BAR 
            Msg1.Size = New System.Drawing.Size(Resolu(CStr((Me.Fila_Frm(0).Item("TAXFRM") / 2) - 30), "X", PantaOriginalX, PantaOriginalY, "TEXTSIZE"), Resolu(CStr(30), "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
            Msg1.TabStop = False
            Msg2.Size = New System.Drawing.Size(Resolu(CStr((Me.Fila_Frm(0).Item("TAXFRM") / 2) - 30), "X", PantaOriginalX, PantaOriginalY, "TEXTSIZE"), Resolu(CStr(30), "Y", PantaOriginalX, PantaOriginalY, "TEXTSIZE"))
            ' Both help lines get the same size, scaled from Msg2's current font size; Msg1 is
            ' regular and Msg2 bold.
            Fontesct = Resolu(Msg2.Font.Size, "X", PantaOriginalX, PantaOriginalY, "TXTFONTSIZE")
            Msg1.Font = New System.Drawing.Font(Msg2.Font.Name, Fontesct, System.Drawing.FontStyle.Regular)
            Msg2.Font = New System.Drawing.Font(Msg2.Font.Name, Fontesct, System.Drawing.FontStyle.Bold)
            Msg2.TabStop = False
            ' The two help lines sit side by side near the bottom. Each is half the design width
            ' minus 30 wide, and Msg2 starts at half the width plus 10. They sit 66 units above
            ' the bottom on designs 700 or more high, and 60 otherwise. With TAXFRM 1024 and
            ' TAYFRM 768, that gives widths of 482, Msg2 at x 522 and y 702 before scaling.
            If Valor(Fila_Frm(0).Item("TAYFRM")) >= 700 Then
                Msg1.Location = New System.Drawing.Point(Resolu(CStr(20), "X", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"), Resolu(Fila_Frm(0).Item("TAYFRM") - 66, "Y", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"))
                Msg2.Location = New System.Drawing.Point(Resolu(CStr(10 + ((Fila_Frm(0).Item("TAXFRM")) / 2)), "X", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"), Resolu(Fila_Frm(0).Item("TAYFRM") - 66, "Y", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"))
            Else
                Msg1.Location = New System.Drawing.Point(Resolu(CStr(20), "X", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"), Resolu(Fila_Frm(0).Item("TAYFRM") - 60, "Y", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"))
                Msg2.Location = New System.Drawing.Point(Resolu(CStr(10 + ((Fila_Frm(0).Item("TAXFRM")) / 2)), "X", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"), Resolu(Fila_Frm(0).Item("TAYFRM") - 60, "Y", PantaOriginalX, PantaOriginalY, "TEXTLOCATION"))
            End If

            ' On the initial screen, this one-second timer exists only when Glo_GestionFoco is on.
            If (.Item("NOMFRM") = Pantalla_Inicial) And Glo_GestionFoco Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 1000
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If
            If Fila_Frm(0)("NOMFRM") = "U-PED-PREF" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 60000
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If

            If Fila_Frm(0)("NOMFRM") = "U-CON-DOMI" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 60000
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If

            If Fila_Frm(0)("NOMFRM") = "U-PRI-CPC" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 30000
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If
            If Mid(CStr(Fila_Frm(0)("NOMFRM")), 1, 7) = "U-BALPC" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 1000
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If

            If Fila_Frm(0)("NOMFRM") = "U-CPC-EST" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 1000
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If
            If Fila_Frm(0)("NOMFRM") = "U-IMPETI" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 250
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If

            ' The task screen polls every 15 seconds, or every 5 when parameter 0TIPO is V.
            If Fila_Frm(0)("NOMFRM") = "U-M_TAREAS" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                If Par("0TIPO") <> "V" Then 'Buscando o cambiando
                    Reloj.Interval = 15000
                Else
                    Reloj.Interval = 5000
                End If
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If
            ' Screens with their own timed display (U-CINTA, U-M_CRONO, U-TAC-CLU and U-PIST-CLU)
            ' also hide both help lines.
            If Fila_Frm(0)("NOMFRM") = "U-CINTA" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 5000
                Reloj.Start()
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
                Quitar_Reloj_AlSalir = True
                Msg1.Visible = False
                Msg2.Visible = False
            End If
            ' This company-specific till timer polls every minute but leaves Quitar_Reloj_AlSalir
            ' as it was: False, unless an earlier block for the same screen set it.
            If Fila_Frm(0)("NOMFRM") = "PRIN-TPV" And Empresa("ALVADEX") Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 60000
                Reloj.Start()
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
            End If
            If Fila_Frm(0)("NOMFRM") = "U-M_CRONO" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 1000
                Reloj.Start()
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
                Quitar_Reloj_AlSalir = True
                Msg1.Visible = False
                Msg2.Visible = False
            End If
            ' When either development flag is set, the club touch screen polls every 10 seconds
            ' instead of every second.
            If Fila_Frm(0)("NOMFRM") = "U-TAC-CLU" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                    Reloj.Interval = 10000
                Else
                    Reloj.Interval = 1000
                End If
                Reloj.Start()
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
                Quitar_Reloj_AlSalir = True
                Msg1.Visible = False
                Msg2.Visible = False
            End If
            If Fila_Frm(0)("NOMFRM") = "U-PIST-CLU" Then
                Hay_Reloj = True
                Reloj = New System.Windows.Forms.Timer
                Reloj.Interval = 20000
                Reloj.Start()
                Quitar_Reloj_AlSalir = True
                AddHandler Reloj.Tick, AddressOf Reloj_Tick
                Msg1.Visible = False
                Msg2.Visible = False
            End If

            'PONE EL NOMBRE DE LA EMPRESA EN EL FORM O ICONO 
            If Fila_Frm(0)("NOMFRM") = Pantalla_Inicial Then
                ' Interval is 5 seconds when Existen_Tareas_PorSegundos is set and 60 otherwise.
                ' Quitar_Reloj_AlSalir is not set by this block.
                If Existen_Tareas And Not Hay_Reloj Then
                    Hay_Reloj = True
                    Reloj = New System.Windows.Forms.Timer
                    If Existen_Tareas_PorSegundos Then
                        Reloj.Interval = 5000
                    Else
                        Reloj.Interval = 60000
                    End If
                    Reloj.Start()
                    AddHandler Reloj.Tick, AddressOf Reloj_Tick
                End If
                Dim LBLANK As Int16

                ' The title is padded to column 70 before the licence text, so a 40-character Text
                ' gets 30 spaces and anything 67 or longer still gets 3. Len is taken before Trim,
                ' so trailing spaces count. The executable and configuration stamps keep only the
                ' first five characters of what Ultima_Modif returns.
                If SqlServer Then
                    LBLANK = 70 - Len(Text)
                    If LBLANK < 3 Then LBLANK = 3
                    Text = Trim(Text) & Space(LBLANK) & "Lic. #" & Glo_Licencia & " " & Cat_Prg & "   EXE:" & Mid(Ultima_Modif(WsofysPath & "\CYNONIA.EXE"), 1, 5) & "  CFG:" & Mid(Ultima_Modif(Config_Path & "CONFIG.MDB"), 1, 5)
                Else
                    Text = Trim(Text) & Space(30) & Cat_Prg & "   " & Glo_PathSin
                End If
                ' For Invidente the whole title is replaced with the plain TitFrm, which drops the
                ' licence text. The task counter can still be appended on the next line.
                If Invidente Then Text = TitFrm
                ' Sessions whose user name starts with TAREAS do not get the task counter in the
                ' title.
                If Existen_Tareas And Mid(Glo_Usu, 1, 6) <> "TAREAS" Then Text = Text & "   Tareas 000"
                Msg1.Visible = False
                Msg2.Visible = False
            End If

            'ESCONDE LAS AYUDAS EN ALGUNA PANTALLAS 
            If InStr(Pantalla, "WINC") > 0 Or Pantalla = "TPV-PED" Or InStr(Pantalla, "PDAT") > 0 Or Pantalla = "U-CAL" Or Mid(Pantalla, 1, 4) = "PRIN" Or InStr(Pantalla, "-TAC") > 0 Or InStr(Pantalla, "TAC-") > 0 Or Mid(Pantalla, 1, 7) = "U-BALPC" Then
                Msg1.Visible = False
                Msg2.Visible = False
            End If

            'CARGA VARIABLES DE ENTORNO PARA EL SCR_INIT 
            Fuentegrid = 12.0
            ' The base form font is 12, scaled only for the older style. A result over 50 is taken
            ' as a sign of wrong regional decimal settings and only triggers a warning; the size
            ' is still applied.
            If Not Version11(EstFrm) Then Fuentegrid = Resolu(CType(Fuentegrid, String), "X", PantaOriginalX, PantaOriginalY, "FORMFONTSIZE")
            If Fuentegrid > 50 Then
                MsgBox("AVISO: Revise en Panel de Control / Configuración regional la configuración del Símbolo decimal (debe ser .) y Símbolo de separación de miles (debe ser ,) para el funcionamiento correcto de Meltavia", vbCritical + vbSystemModal)
            End If
            If FormFontSize <> 0 Then
                ' For example, FormFontSize 25 turns 12 into 12 * 1.25 = 15.
                Fuentegrid = Fuentegrid * (1 + (FormFontSize / 100))
            End If
            Me.Font = New System.Drawing.Font(Me.Font.Name, Fuentegrid, System.Drawing.FontStyle.Regular)
            'si quiere pestañas las monta y sino ... chimpun 
            Tabs = 0
            ' A non-zero TABFRM builds that many pages, placed by PTXFRM/PTYFRM and sized by
            ' TTXFRM/TTYFRM. The newer style uses MiTabControl; the older style uses a plain
            ' TabControl, and only the older style hooks OnDrawItem for its owner drawing.
            If Val(Fila_Frm(0).Item("TABFRM")) <> 0 Then 'Si hay tablas
                If Version11(EstFrm) Then
                    Tab = New MiTabControl
                Else
                    Tab = New System.Windows.Forms.TabControl
                End If
                Tab.TabStop = False
                Tab.Location = New System.Drawing.Point(Resolu(CType(Fila_Frm(0).Item("PTXFRM"), String), "X", PantaOriginalX, PantaOriginalY, "TABLOCATION"), Resolu(CType(Fila_Frm(0).Item("PTYFRM"), String), "Y", PantaOriginalX, PantaOriginalY, "TABLOCATION"))
                Tab.Size = New System.Drawing.Size(Resolu(CType(Fila_Frm(0).Item("TTXFRM"), String), "X", PantaOriginalX, PantaOriginalY, "TABSIZE"), Resolu(CType(Fila_Frm(0).Item("TTYFRM"), String), "Y", PantaOriginalX, PantaOriginalY, "TABSIZE"))
                'SETEA EL TAMAÑO DE LETRA DEL FORM 
                Fuentegrid = Resolu(CType(TabFontSize, String), "X", PantaOriginalX, PantaOriginalY, "TABFONTSIZE")
                Tab.SizeMode = TabSizeMode.Normal
                If Fuentegrid > 50 Then
                    MsgBox("AVISO: Revise en Panel de Control / Configuración regional la configuración del Símbolo decimal (debe ser .) y Símbolo de separación de miles (debe ser ,) para el funcionamiento correcto de Meltavia", vbCritical + vbSystemModal)
                End If
                ' PDAT screens force a tab font of 4, whatever the scaled value.
                If InStr(Pantalla, "PDAT") > 0 Then Fuentegrid = 4
                Tab.Font = New System.Drawing.Font(Tab.Font.Name, Fuentegrid, System.Drawing.FontStyle.Regular)
                Me.Controls.Add(Tab)
                Tab.DrawMode = TabDrawMode.OwnerDrawFixed
                If Not Version11(EstFrm) Then AddHandler Tab.DrawItem, AddressOf OnDrawItem
                'PONE EL COLOR DE FONDO EN FUNCION DEL TAG DE LA TABLA 
                Tabs = Fila_Frm(0).Item("TABFRM")
                ' Grid_Tab is redimensioned with upper bound Tabs, giving one slot per page plus
                ' index 0.
                ReDim Grid_Tab(Tabs)
                For i = 1 To Tabs
                    ' Page i reads column T(i-1)FRM, so page 1 uses T00FRM and page 3 uses T02FRM.
                    ' Element 1 is the caption and element 2 the colour code stored in Tag.
                    ' Element 3, when present, is appended to Tag after a bar, giving a Tag of the
                    ' form colour|extra.
                    TxtCampos = Get_Campos(CStr(.Item("T" & Format(i - 1, "00") & "FRM")))
                    If UBound(TxtCampos) < 2 AndAlso (Glo_Desarrollo Or Glo_DesarrolloBraletro) Then
                        MsgBox("AVISO: Error de configuración en T" & Format(i - 1, "00") & "FRM")
                    End If
                    '
                    TabPag = New System.Windows.Forms.TabPage
                    TabPag.Name = "TAB" & Format(i - 1, "00")
                    Fuentegrid = Resolu(CType(TabFontSize, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE")
                    TabPag.Font = New System.Drawing.Font(TabPag.Font.Name, Fuentegrid, System.Drawing.FontStyle.Regular)
                    TabPag.Tag = ""
                    If Not Nada(TxtCampos(1)) Then
                        If Glo_Idioma Then TxtCampos(1) = Idioma(TxtCampos(1))
                        If Pantalla <> "PRINCIPAL" Then 'AQUI LAS METEMOS LA PANTALLA PRINCIPAL
                            ' Outside PRINCIPAL, captions get right padding. They get four spaces
                            ' when shorter than 8 characters or on designs wider than 850, unless
                            ' ResolucionX is 1; otherwise they get one space. PRINCIPAL captions
                            ' get no padding.
                            If (Len(TxtCampos(1)) < 8 Or Tamx > 850) And ResolucionX <> 1 Then
                                TabPag.Text = TxtCampos(1) & "    "
                            Else
                                TabPag.Text = TxtCampos(1) & " "
                            End If
                        Else
                            TabPag.Text = TxtCampos(1)
                        End If
                        If UBound(TxtCampos) > 1 Then
                            TabPag.Tag = TxtCampos(2)
                            If Glo_Pda Then
                                TabPag.BackColor = Color.White
                            Else
                                ' PDA installations paint every page white and ignore the
                                ' configured colour, though the colour code still goes into Tag.
                                TabPag.BackColor = MiColor(TxtCampos(2), ":TAB" & CType(i, String), Pantalla)
                            End If
                        End If
                        If UBound(TxtCampos) > 2 Then TabPag.Tag = TabPag.Tag & "|" & CType(TxtCampos(3), String)
                    End If
                    '
                    Tab.TabPages.Add(TabPag)
                    AddHandler TabPag.Paint, AddressOf TabPage_Paint
                Next
                AddHandler Tab.Click, AddressOf TabPage_Click
            Else
                If Version11(EstFrm) Then Me.BackColor = MiColor("502", , Pantalla)
            End If
        End With

        ' The weighing label screens keep the Windows Forms timer's default of 100 milliseconds
        ' unless overridden. One company's listed users get 500 or 333. A non-empty
        ' ParPesajeLecturas overrides both with 1000 divided by its value, so 4 gives 250.
        If Pantalla = "U-ETI-CPC" Or Pantalla = "U-ETI-CPC2" Or Pantalla = "U-ETI-CPC3" Or Pantalla = "U-ETI-CPC4" Or
            Pantalla = "U-ETI-DPC" Or Pantalla = "U-ETI-PESC" Then
            Hay_Reloj = True
            Reloj = New System.Windows.Forms.Timer
            If Empresa("BELDERIX") And (Glo_Usu = "001" Or Glo_Usu = "004") Then Reloj.Interval = 500
            If Empresa("BELDERIX") And (Glo_Usu = "101" Or Glo_Usu = "102" Or Glo_Usu = "103") Then Reloj.Interval = 333
            If ParPesajeLecturas <> "" Then Reloj.Interval = 1000 / ParPesajeLecturas
            Reloj.Start()
            Quitar_Reloj_AlSalir = True
            AddHandler Reloj.Tick, AddressOf Reloj_Tick
        End If
        If Pantalla = "U-PED-PES" Then
            Hay_Reloj = True
            Reloj = New System.Windows.Forms.Timer
            Reloj.Interval = 500
            Reloj.Start()
            Quitar_Reloj_AlSalir = True
            AddHandler Reloj.Tick, AddressOf Reloj_Tick
        End If
        If Pantalla = "U-JAM-PAL" And ParPesaje <> "" Then
            Hay_Reloj = True
            Reloj = New System.Windows.Forms.Timer
            Reloj.Interval = 2000
            Reloj.Start()
            Quitar_Reloj_AlSalir = True
            AddHandler Reloj.Tick, AddressOf Reloj_Tick
        End If
        If Pantalla = "U-PES-TAC" Then
            Hay_Reloj = True
            Reloj = New System.Windows.Forms.Timer
            Reloj.Interval = 333
            Reloj.Start()
            Quitar_Reloj_AlSalir = True
            AddHandler Reloj.Tick, AddressOf Reloj_Tick
        End If
        If Pantalla = "U-PESBAL" Then
            Hay_Reloj = True
            Reloj = New System.Windows.Forms.Timer
            Reloj.Interval = 1000
            Reloj.Start()
            Quitar_Reloj_AlSalir = True
            AddHandler Reloj.Tick, AddressOf Reloj_Tick
        End If
        ' Any newer-style screen still without a timer gets a 333-millisecond one, unless
        ' Glo_Desarrollo is set.
        If Not Hay_Reloj And Version11(EstFrm) And Not Glo_Desarrollo Then
            Hay_Reloj = True
            Reloj = New System.Windows.Forms.Timer
            Reloj.Interval = 333
            Reloj.Start()
            Quitar_Reloj_AlSalir = True
            AddHandler Reloj.Tick, AddressOf Reloj_Tick
        End If

        With Fila_Frm(0)
            Hay_Lista = False
            ' LISFRM S marks a list screen. TALFRM gives the tab that holds the list, with 0
            ' meaning the form itself.
            If .Item("LISFRM") = "S" Then
                Tab_Lista = Val(.Item("TALFRM"))
                Hay_Lista = True
            End If
        End With
        '
        AddGrids_Previo()
        AddLabels()
        AddTextos(False)
        AddGrids()
        AddBotones()

        ' Grids_Con_Botones is a comma-wrapped name list, so ,GRID2, matches GRID2 but not GRID.
        ' SendToBack changes the order of Me.Controls and can shift the cached Ind_* positions.
        ' The name held at Ind_Baj beforehand is compared afterwards, and on any change every
        ' toolbar index is looked up again with IndexOf.
        If Grids_Con_Botones <> "" Then '12/12/2012 Enviar al fondo los grids que solapen a los botones
            Mensabot = ""
            If Ind_Baj > -1 Then Mensabot = Me.Controls(Ind_Baj).Name
            For i = 1 To Tot_Grids
                If InStr(Grids_Con_Botones, "," & Grid(i).Name & ",") > 0 Then Grid(i).SendToBack()
            Next
            If Ind_Baj > 0 Then
                If Mensabot <> Me.Controls(Ind_Baj).Name Then
                    Ind_Imp = Me.Controls.IndexOf(MBot(IBot("HER-IMP")))
                    Ind_Im1 = Me.Controls.IndexOf(MBot(IBot("HER-IM1")))
                    Ind_Im2 = Me.Controls.IndexOf(MBot(IBot("HER-IM2")))
                    Ind_Bus = Me.Controls.IndexOf(MBot(IBot("HER-BUS")))
                    Ind_Ace = Me.Controls.IndexOf(MBot(IBot("HER-ACE")))
                    Ind_Can = Me.Controls.IndexOf(MBot(IBot("HER-CAN")))
                    Ind_Pri = Me.Controls.IndexOf(MBot(IBot("HER-PRI")))
                    Ind_Ant = Me.Controls.IndexOf(MBot(IBot("HER-ANT")))
                    Ind_Sig = Me.Controls.IndexOf(MBot(IBot("HER-SIG")))
                    Ind_Ult = Me.Controls.IndexOf(MBot(IBot("HER-ULT")))
                    Ind_Alt = Me.Controls.IndexOf(MBot(IBot("HER-ALT")))
                    Ind_Baj = Me.Controls.IndexOf(MBot(IBot("HER-BAJ")))
                    Ind_Mod = Me.Controls.IndexOf(MBot(IBot("HER-MOD")))
                    Ind_Gra = Me.Controls.IndexOf(MBot(IBot("HER-GRA")))
                    Ind_Env = Me.Controls.IndexOf(MBot(IBot("HER-ENV")))
                    Ind_Ayu = Me.Controls.IndexOf(MBot(IBot("HER-AYU")))
                    Ind_Sal = Me.Controls.IndexOf(MBot(IBot("HER-SAL")))
                End If
            End If
        End If
        '20/02/2013
        AddOtrosGraficos()

        ' Saliendo can be set by the builders above. When it is, the rest of the setup is skipped,
        ' including the reset of Cargando.
        If Not Saliendo Then 'Por si ha salido al montar los objetos
            AddCuadros()
            With Fila_Frm(0)
                If .Item("LISFRM") = "S" Then
                    ' Cols_Selec is the select list used for the query: bars become commas. When
                    ' aliases are present, every occurrence of the codes _NB to _N6 is removed.
                    ' Campos_Lista is built below from the same SELFRM without that removal, so it
                    ' keeps the suffixes for the column loop to read.
                    Cols_Selec = Quita_Parentesis(Quita_Intros(Replace(.Item("SELFRM"), "|", ",")))
                    If InStr(Cols_Selec, " AS ") > 0 Then
                        Cols_Selec = Replace(Cols_Selec, "_NB", "")
                        Cols_Selec = Replace(Cols_Selec, "_NC", "")
                        Cols_Selec = Replace(Cols_Selec, "_NN", "")
                        Cols_Selec = Replace(Cols_Selec, "_ND", "")
                        Cols_Selec = Replace(Cols_Selec, "_NK", "")
                        Cols_Selec = Replace(Cols_Selec, "_N0", "")
                        Cols_Selec = Replace(Cols_Selec, "_N1", "")
                        Cols_Selec = Replace(Cols_Selec, "_N2", "")
                        Cols_Selec = Replace(Cols_Selec, "_N3", "")
                        Cols_Selec = Replace(Cols_Selec, "_N4", "")
                        Cols_Selec = Replace(Cols_Selec, "_N5", "")
                        Cols_Selec = Replace(Cols_Selec, "_N6", "")
                        ' Drops redundant aliases of the form X AS X. For each AS that has a comma
                        ' after it, Linea is the alias up to that comma and Linea_ant is the text
                        ' of the same length just before AS. For A, CODCLI AS CODCLI, B both are
                        ' CODCLI, so the text becomes A, CODCLI, B. The last alias, with no comma
                        ' after it, is never checked.
                        bXXX = False
                        i = 1
                        Do While Not bXXX
                            ind_Salida = InStr(i, Cols_Selec, " AS ")
                            If ind_Salida > 0 Then
                                ind_Coma = InStr(ind_Salida, Cols_Selec, ",")
                                If ind_Coma > 0 Then
                                    Linea = Mid(Cols_Selec, ind_Salida + 4, ind_Coma - ind_Salida - 4)
                                    Linea_ant = ""
                                    If ind_Salida - (ind_Coma - ind_Salida) + 4 > 0 And ind_Coma - ind_Salida - 4 > 0 Then
                                        Linea_ant = Mid(Cols_Selec, ind_Salida - (ind_Coma - ind_Salida) + 4, ind_Coma - ind_Salida - 4)
                                    End If
                                    If Linea = Linea_ant Then
                                        Cols_Selec = Replace(Cols_Selec, Linea & " AS " & Linea, Linea)
                                    End If
                                Else
                                    bXXX = True
                                End If
                            Else
                                bXXX = True
                            End If
                            If i = Len(Cols_Selec) Then
                                bXXX = True
                            Else
                                i = ind_Salida + 1
                            End If
                        Loop
                    End If 'Quito los campos iguales 
                    If InStr(Cols_Selec, "!") > 0 Then Cols_Selec = Traduce_Campos(Cols_Selec) 'Si tiene !

                    ' An empty FSEFRM makes the list read from the screen's own table Fic.
                    Fics_Selec = Cadena(.Item("FSEFRM"))
                    If Fics_Selec = "" Then Fics_Selec = Fic 'Vacío por defecto el que tiene la pantalla
                    Cond_Selec = ""
                    Orde_Selec = Cadena(.Item("CORFRM"))
                    ' When SqlServer is set, CODPAR_ESP becomes a CASE that adds a prefix such as
                    ' IV9X to the IV, RQ, CC and CR codes 10 to 13. IV10 then sorts as IV9XIV10,
                    ' after IV9, instead of between IV1 and IV2 as plain text ordering would put
                    ' it. Otherwise it simply orders by CODPAR.
                    If SqlServer Then
                        Orde_Selec = Replace(Orde_Selec, "CODPAR_ESP", "CASE WHEN CODPAR IN ('IV10', 'IV11', 'IV12', 'IV13') THEN 'IV9X' + CODPAR ELSE CASE WHEN CODPAR IN ('RQ10', 'RQ11', 'RQ12', 'RQ13') THEN 'RQ9X' + CODPAR ELSE CASE WHEN CODPAR IN ('CC10', 'CC11', 'CC12', 'CC13') THEN 'CC9X' + CODPAR ELSE CASE WHEN CODPAR IN ('CR10', 'CR11', 'CR12', 'CR13') THEN 'CR9X' + CODPAR ELSE CODPAR END END END END")
                    Else
                        Orde_Selec = Replace(Orde_Selec, "CODPAR_ESP", "CODPAR")
                    End If

                    ' When the order contains !P-, the whole string minus !P- is used as a
                    ' parameter name, and the parameter's value becomes the order; for example,
                    ' !P-ORDLIS gives Par of ORDLIS.
                    If InStr(Orde_Selec, "!P-") > 0 Then Orde_Selec = Par(Replace(Orde_Selec, "!P-", ""))
                    If Orde_Selec <> "" Then Orde_Selec = " ORDER BY " & Orde_Selec
                    Lista = New MiDataGrid
                    Lista.TabStop = False
                    Lista.Nombre = "LISTA"
                    Lista.Name = Lista.Nombre
                    Lista.Location = New System.Drawing.Point(Resolu(CType(.Item("PLXFRM"), String), "X", PantaOriginalX, PantaOriginalY, "GRIDLOCATION"), Resolu(CType(.Item("PLYFRM"), String), "Y", PantaOriginalX, PantaOriginalY, "GRIDLOCATION"))
                    Lista.Size = New System.Drawing.Size(Resolu(.Item("TLXFRM"), "X", PantaOriginalX, PantaOriginalY, "GRIDSIZE"), Resolu(.Item("TLYFRM"), "Y", PantaOriginalX, PantaOriginalY, "GRIDSIZE"))
                    Lista.ReadOnly = True
                    Lista.SelectionForeColor = Color.White
                    Lista.SelectionBackColor = Color.Blue
                    ' The table style maps to Table, the name DataAdapter.Fill gives the first
                    ' table it creates, so the list's data must arrive under that name.
                    Dim TS As New DataGridTableStyle()
                    TS.MappingName = "Table"
                    j = 0
                    Campos_Lista = Quita_Parentesis(Quita_Intros(.Item("SELFRM")))
                    'CAMPOS NSEFRM Y TXTFRM
                    If InStr(.Item("NSEFRM"), "!") > 0 Then .Item("NSEFRM") = Traduce_Campos(.Item("NSEFRM")) ' Cadena que contiene los !
                    ' Headers (NSEFRM), widths (TSEFRM) and columns (SELFRM) are parallel arrays.
                    ' The count check below only warns, and an index beyond a shorter array then
                    ' raises an error inside the column loop.
                    CamposNse = Get_Campos(Quita_Parentesis(Quita_Intros(.Item("NSEFRM"))))
                    TxtCampos = Get_Campos(Quita_Parentesis(Quita_Intros(.Item("TSEFRM"))))
                    CamposLis = Get_Campos(Quita_Parentesis(Campos_Lista))
                    ' Every key column of Fic must occur in the SELFRM text and have a text field.
                    ' InStr matches substrings, so a key COD already passes when only CODCLI is
                    ' listed. A missing key, a missing text or an empty key name shows a message,
                    ' sets Saliendo and leaves the load.
                    If Fic <> "" AndAlso Clv.Tables.IndexOf(Fic) <> -1 Then
                        For i = 0 To Clv.Tables(Fic).Columns.Count - 1
                            If Not Nada(Clv.Tables(Fic).Columns(i).ColumnName) Then
                                If InStr(Campos_Lista, Clv.Tables(Fic).Columns(i).ColumnName) = 0 Then
                                    MsgBox("AVISO: El campo " & Clv.Tables(Fic).Columns(i).ColumnName & " debe incluirlo en la lista principal aunque sea oculto. Pantalla " & Pantalla, vbCritical + vbSystemModal)
                                    Saliendo = True
                                    Exit Sub
                                End If
                                If Not Existe_Texto(Clv.Tables(Fic).Columns(i).ColumnName) And Not Nada(Clv.Tables(Fic).Columns(i).ColumnName) Then
                                    MsgBox("AVISO: El texto " & Clv.Tables(Fic).Columns(i).ColumnName & " debe existir. Pantalla " & Pantalla, vbCritical + vbSystemModal)
                                    Saliendo = True
                                    Exit Sub
                                End If
                            Else
                                MsgBox("AVISO: El fichero " & Fic & " debe tener campos clave", vbSystemModal)
                                Saliendo = True
                                Exit Sub
                            End If
                        Next
                    End If
                    If UBound(CamposNse) <> UBound(TxtCampos) Or UBound(CamposNse) <> UBound(CamposLis) Then
                        MsgBox("AVISO: Definición incorrecta de la lista. El número de campos de SELFRM(" & UBound(CamposLis) & "),NSEFRM(" & UBound(CamposNse) & "),TSEFRM(" & UBound(TxtCampos) & ") debe ser igual.", vbCritical + vbSystemModal)
                    End If
                    '
                    For i = 1 To UBound(CamposLis)
                        Dim TSColumn As New FormattableTextBoxColumn
                        TSColumn.NombreGrid = "LISTA"
                        AddHandler TSColumn.SetCellFormat, AddressOf FormatGridRow
                        Pars_A_LAred = ""
                        j = j + 1
                        Pars_A_LAred = CamposNse(j)
                        TSColumn.MappingName = Trim(Replace(CamposLis(i), "DISTINCT ", ""))
                        ' Masking AS VARCHAR as XX VARCHAR stops a cast from being read as an
                        ' alias. Both have the same length, so the position found is also valid in
                        ' the original text. For NOMCLI AS NOMBRE the mapping becomes NOMBRE, and
                        ' at most 20 characters of the alias are taken.
                        ind_Salida = InStr(Replace(CamposLis(i), " AS VARCHAR", " XX VARCHAR"), " AS ")
                        If ind_Salida > 0 Then 'Es un campo con alias y quiero el alias no el campo
                            TSColumn.MappingName = Trim(Mid(CamposLis(i), ind_Salida + 4, 20))
                        End If
                        If Glo_Idioma Then Pars_A_LAred = Idioma(Pars_A_LAred)
                        TSColumn.HeaderText = Pars_A_LAred
                        TSColumn.Width = Resolu(TxtCampos(j), "X", PantaOriginalX, PantaOriginalY, "GRIDCOLSIZE")
                        Dim TipoCampo As String = ""
                        Dim FormatoCampo As String = ""
                        ' The type and format come from the text field of the same name when one
                        ' exists. Only an alias without such a field falls back to its suffix
                        ' letters.
                        If Existe_Texto(TSColumn.MappingName) Then
                            TipoCampo = Texto(TSColumn.MappingName).Tip
                            FormatoCampo = Texto(TSColumn.MappingName).Formato
                        ElseIf ind_Salida > 0 Then 'Es un campo con alias y puse ! en el SELFRM (miro el formato)
                            ' For an alias with no text definition, the second-to-last character
                            ' is the type and the last is the format. Example: "TOTAL_N2" gives
                            ' type "N" and format "2". The last "_", at position 3 or later, is
                            ' taken, so the mapping name becomes "TOTAL". That matches the query
                            ' column after the suffix was stripped above.
                            TipoCampo = Mid(TSColumn.MappingName, Len(TSColumn.MappingName) - 1, 1)
                            FormatoCampo = Mid(TSColumn.MappingName, Len(TSColumn.MappingName), 1)
                            ind_Salida = InStrRev(TSColumn.MappingName, "_")
                            If ind_Salida > 2 Then TSColumn.MappingName = Trim(Mid(TSColumn.MappingName, 1, ind_Salida - 1))
                        End If
                        If TipoCampo = "N" Then
                            TSColumn.Alignment = HorizontalAlignment.Right
                        End If
                        ' And binds tighter than Or, so this accepts a single digit from 1 to 9 or
                        ' one of D, K, N, C, T and U. T is then handled as 3 and U as 1 before
                        ' Formato_Numero. Any other value, including an empty string or 0, leaves
                        ' the column unformatted.
                        If FormatoCampo >= "1" And FormatoCampo <= "9" Or FormatoCampo = "D" Or FormatoCampo = "K" Or FormatoCampo = "N" Or FormatoCampo = "C" Or FormatoCampo = "T" Or FormatoCampo = "U" Then
                            If FormatoCampo = "T" Then FormatoCampo = "3"
                            If FormatoCampo = "U" Then FormatoCampo = "1"
                            TSColumn.Format = Formato_Numero(FormatoCampo)
                        End If
                        ' ESTADOLG is shown as an image column. The list's row height becomes half
                        ' its width, for example 20 for a column 40 wide.
                        If TSColumn.MappingName = "ESTADOLG" Then
                            Dim DGEstado As New DataGridImageColumn
                            DGEstado.CenterImage = False
                            DGEstado.Width = TSColumn.Width
                            DGEstado.MappingName = TSColumn.MappingName
                            TS.GridColumnStyles.Add(DGEstado)
                            TS.PreferredRowHeight = TSColumn.Width / 2
                        Else
                            TS.GridColumnStyles.Add(TSColumn)
                        End If
                    Next
                    ' The header font is Arial 12 bold on every screen and is not scaled by
                    ' Resolu.
                    TS.HeaderFont = New System.Drawing.Font("ARIAL", 12.0, System.Drawing.FontStyle.Bold)
                    ' Colour precedence runs in order. CLLFRM sets the text and caption
                    ' foreground. CLTFRM then overrides the header and caption foreground, and
                    ' CFTFRM overrides CFLFRM for the header background. The newer style finally
                    ' forces a white caption on colour 801. PDA installations keep white row and
                    ' header backgrounds.
                    If Not Nada(.Item("CLLFRM")) Then
                        TS.ForeColor = MiColor(CType(.Item("CLLFRM"), String), ":CLLFRM", Pantalla)
                        Lista.CaptionForeColor = MiColor(CType(.Item("CLLFRM"), String), ":CLLFRM", Pantalla)
                    End If
                    If Not Nada(.Item("CFLFRM")) Then
                        If Glo_Pda Then
                            TS.BackColor = Color.White
                        Else
                            TS.BackColor = MiColor(CType(.Item("CFLFRM"), String), ":CFLFRM", Pantalla)
                        End If
                        Lista.CaptionBackColor = MiColor(CType(.Item("CFLFRM"), String), ":CFLFRM", Pantalla)
                    End If
                    If Not Nada(.Item("CLTFRM")) Then
                        TS.HeaderForeColor = MiColor(CType(.Item("CLTFRM"), String))
                        Lista.CaptionForeColor = MiColor(CType(.Item("CLTFRM"), String))
                    Else
                        If Not Nada(.Item("CLLFRM")) Then
                            TS.HeaderForeColor = MiColor(CType(.Item("CLLFRM"), String), ":CLLFRM", Pantalla)
                            Lista.CaptionForeColor = MiColor(CType(.Item("CLLFRM"), String), ":CLLFRM", Pantalla)
                        End If
                    End If
                    If Not Nada(.Item("CFTFRM")) Then
                        If Glo_Pda Then
                            TS.HeaderBackColor = Color.White
                        Else
                            TS.HeaderBackColor = MiColor(CType(.Item("CFTFRM"), String))
                        End If
                        Lista.CaptionBackColor = MiColor(CType(.Item("CFTFRM"), String))
                    Else
                        If Not Nada(.Item("CFLFRM")) Then
                            If Glo_Pda Then
                                TS.HeaderBackColor = Color.White
                            Else
                                TS.HeaderBackColor = MiColor(CType(.Item("CFLFRM"), String), ":CFLFRM", Pantalla)
                            End If
                            Lista.CaptionBackColor = MiColor(CType(.Item("CFLFRM"), String), ":CFLFRM", Pantalla)
                        End If
                    End If
                    If Version11(EstFrm) Then
                        Lista.CaptionForeColor = Color.White
                        Lista.CaptionBackColor = MiColor("801", "LISTA", Pantalla)
                    End If
                    If Not Nada(.Item("CLSFRM")) Then
                        TS.SelectionForeColor = MiColor(CType(.Item("CLSFRM"), String), ":CLSFRM", Pantalla)
                    End If
                    If Not Nada(.Item("CFSFRM")) Then
                        TS.SelectionBackColor = MiColor(CType(.Item("CFSFRM"), String), ":CFSFRM", Pantalla)
                    End If
                    Lista.TableStyles.Add(TS)
                    ' With FNOFRM set, FTIFRM picks the font style: 1 bold, 2 italic, 3 regular, 4
                    ' strikeout, 5 underline, and 6 to 9 combinations of these. Fuentebot starts
                    ' as FontStyle 0, Regular, so any other code gives regular. The size is
                    ' ListaPrinFontSize when non-zero, otherwise FTAFRM, and it is scaled only for
                    ' the older style.
                    If Not Nada(.Item("FNOFRM")) Then
                        Instruc = Cadena(.Item("FTIFRM"))
                        If Instruc = "1" Then Fuentebot = System.Drawing.FontStyle.Bold
                        If Instruc = "2" Then Fuentebot = System.Drawing.FontStyle.Italic
                        If Instruc = "3" Then Fuentebot = System.Drawing.FontStyle.Regular
                        If Instruc = "4" Then Fuentebot = System.Drawing.FontStyle.Strikeout
                        If Instruc = "5" Then Fuentebot = System.Drawing.FontStyle.Underline
                        If Instruc = "6" Then Fuentebot = System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline
                        If Instruc = "7" Then Fuentebot = System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic Or System.Drawing.FontStyle.Underline
                        If Instruc = "8" Then Fuentebot = System.Drawing.FontStyle.Italic Or System.Drawing.FontStyle.Underline
                        If Instruc = "9" Then Fuentebot = System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic
                        Instruc = Cadena(.Item("FNOFRM"))
                        If ListaPrinFontSize <> 0 Then
                            Fuentegrid = CSng(ListaPrinFontSize)
                        Else
                            Fuentegrid = CSng(.Item("FTAFRM"))
                        End If
                        If Not Version11(EstFrm) Then Fuentegrid = Resolu(CType(Fuentegrid, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE")
                        Lista.Font = New System.Drawing.Font(Instruc, Fuentegrid, Fuentebot)
                    Else
                        ' Without FNOFRM, the list keeps its font name and takes GridFontSize
                        ' scaled as a font size.
                        Fuentegrid = Resolu(CType(GridFontSize, String), "X", PantaOriginalX, PantaOriginalY, "FONTSIZE")
                        Lista.Font = New System.Drawing.Font(Lista.Font.Name, Fuentegrid, System.Drawing.FontStyle.Regular)
                    End If
                    ' TALFRM 0 places the list on the form; n places it on page n-1, so n must not
                    ' exceed the number of pages.
                    Tab_Lista = Val(.Item("TALFRM"))
                    If Tab_Lista = 0 Then
                        Me.Controls.Add(Lista)
                    Else
                        Me.Tab.TabPages(Tab_Lista - 1).Controls.Add(Lista)
                    End If
                End If
            End With
            ' The second AddTextos pass runs only once the list exists, and Activa_Calculos
            ' follows it.
            AddTextos(True)
            Activa_Calculos()
            ' M-CLI-OFTA puts its calendar on the thirteenth page, index 12, so that screen needs
            ' at least 13 tabs.
            If Pantalla = "M-CLI-OFTA" Then
                Cal = New MonthCalendar
                ' The screen's font, as U-CAL's calendar has: the tab page's (RESTAMPES, 10 by
                ' default) leaves the calendar under Mono without its day numbers.
                Cal.Font = Me.Font
                Cal.Location = New System.Drawing.Point(Resolu(CStr(780), "X", PantaOriginalX, PantaOriginalY, "CALENDARLOCATION"), Resolu(0, "Y", PantaOriginalX, PantaOriginalY, "CALENDARLOCATION"))
                AddHandler Cal.DateChanged, AddressOf Calendario_FechaCambiada
                AddHandler Cal.MouseDown, AddressOf Calendario_MouseDown
                Tab.TabPages(12).Controls.Add(Cal)
            End If
            ' U-CAL's calendar sits at the raw point 20,40 directly on the form, without scaling
            ' by Resolu.
            If Pantalla = "U-CAL" Then
                Cal = New MonthCalendar
                Cal.Location = New System.Drawing.Point(20, 40)
                AddHandler Cal.DateChanged, AddressOf Calendario_FechaCambiada
                AddHandler Cal.MouseDown, AddressOf Calendario_MouseDown
                Me.Controls.Add(Cal)
            End If
            Manejador()

            'FILTRO 4.0
            If Cat_Prg <> "---------" And Cat_Prg <> "CGPT--T00" And Pantalla <> "U-ACERCADE" AndAlso Not Check_Licen(Pantalla) Then
                Comm_Pantalla_Acciones = ""
                Comm_Envio = ""
                Comm_Enfoque = ""
                For i = 0 To UBound(MBot) - 1
                    If MBot(i).Nombre <> "HER-SAL" And MBot(i).Nombre <> "HER-AYU" Then
                        MBot(i).Enabled = False
                        If MBot(i).Name = "CLAVE" Or MBot(i).Name = "ACERCADE" Then MBot(i).Enabled = True
                    End If
                Next
                For i = 0 To UBound(MTxt) - 1
                    MTxt(i).Enabled = False
                Next
                For i = 0 To UBound(MCua) - 1
                    MCua(i).Enabled = False
                Next
                Sin_Licencia = True
                Exit Sub
            End If

            Mk_Normal()

            ' A list screen runs Mk_Enabled(False), Tb_Consulta and Busqueda_Defecto. It then
            ' fills the list using the CONFRM filter after Traduce_Campos. ACLFRM actions, the
            ' row-change actions, run once here for the initial row.
            If Hay_Lista Then
                Mk_Enabled(False)

                Tb_Consulta()
                'Define cual página pone por defecto el frame (si corresponde alta o ejecutar funciones )--> validar si es correcto 
                Busqueda_Defecto()
                '
                Dim Filt As String = Traduce_Campos(Cadena(Fila_Frm(0).Item("CONFRM")), False)

                Selecciona(False, Filt,)
                If ListaDs.Tables.Count > 0 Then
                    Dim Acc As String = Cadena(Fila_Frm(0).Item("ACLFRM"))
                    If Acc <> "" Then 'Si hay acciones asociadas al cambio de fila de la lista (Lista,Comp,Tesor)
                        Depura("     #### PROCESA ACCIONES AL CAMBIAR DE LINEA EN LA LISTA ACLFRM ####")
                        Procesa_Acciones(Acc)
                    End If
                    ' When rows exist, the free texts get their defaults and the current row is
                    ' selected again. With fewer than two tabs, Copy_Dt_Mk(True, False) also runs.
                    If ListaDs.Tables(0).Rows.Count > 0 Then
                        Textos_Libres_Defecto()
                        If Lista.CurrentRowIndex > -1 Then Lista.Select(Lista.CurrentRowIndex)
                    End If
                    If Tabs < 2 And ListaDs.Tables(0).Rows.Count > 0 Then Copy_Dt_Mk(True, False)
                End If
            Else
                ' A screen without a list runs Mk_Enabled(True) and starts through Scr_Init(True).
                Mk_Enabled(True)
                Scr_Init(True)
            End If
            ' A touch till (with its lists of articles, families and users) gets its touch buttons.
            If InStr(Pantalla, "TAC") > 0 AndAlso Gi.Contains("ART") AndAlso Gi.Contains("FAM") AndAlso Gi.Contains("USU") Then TpvTac_Inicio()

            ' TAAFRM is the 1-based page to show first, so TAAFRM 2 selects index 1. When either
            ' development flag is set, each page's controls are listed as index:name before and
            ' after that selection. For each page whose list changed, the text from the first
            ' differing character onward is collected into LineaCt and LineaMk.
            If Tabs > 0 Then
                Dim LineaCt, LineaMk As String
                Dim ArrCt(Tabs), ArrMk(Tabs) As String
                Dim SeIniciaCambio As Boolean
                If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                    For i = 0 To Tabs - 1
                        For j = 0 To Tab.TabPages(i).Controls.Count - 1
                            ArrCt(i) = ArrCt(i) & j & ":" & Tab.TabPages(i).Controls(j).Name & " "
                        Next
                    Next
                    Tab.SelectedIndex = Fila_Frm(0)("TAAFRM") - 1
                    For i = 0 To Tabs - 1
                        For j = 0 To Tab.TabPages(i).Controls.Count - 1
                            ArrMk(i) = ArrMk(i) & j & ":" & Tab.TabPages(i).Controls(j).Name & " "
                        Next
                    Next
                    For i = 0 To Tabs - 1
                        If ArrCt(i) <> ArrMk(i) Then 'Ha movido o añadido un campo
                            LineaCt = ""
                            LineaMk = ""
                            For j = 1 To Len(ArrMk(i))
                                If Mid(ArrCt(i), j, 1) <> Mid(ArrMk(i), j, 1) Then SeIniciaCambio = True
                                If SeIniciaCambio Then
                                    LineaCt = LineaCt & Mid(ArrCt(i), j, 1)
                                    LineaMk = LineaMk & Mid(ArrMk(i), j, 1)
                                End If
                            Next
                        End If
                    Next
                Else
                    Tab.SelectedIndex = Fila_Frm(0)("TAAFRM") - 1
                End If
            End If

            '15/06/2022 --> Nuevo actualiza_semaforos para que lo refresque
            If Fila_Frm(0)("NOMFRM") = Pantalla_Inicial Or Pantalla = "PRINCIPAL" Then Actualiza_Semaforos()

            ' A TAREAS user gets the tab control hidden. On the initial screen, that user's form
            ' is minimised and resized to 1024 by 250 design units.
            If Mid(Glo_Usu, 1, 6) = "TAREAS" Then
                If Tabs > 0 Then Tab.Hide()
                If Pantalla = Pantalla_Inicial Then
                    WindowState = System.Windows.Forms.FormWindowState.Minimized
                    Size = New System.Drawing.Size(Resolu(CStr(1024), "X", PantaOriginalX, PantaOriginalY, "FORMSIZE"), Resolu(CStr(250), "Y", PantaOriginalX, PantaOriginalY, "FORMSIZE"))
                End If
            End If
            If Version11(EstFrm) Then
                Msg1.Visible = False : Msg2.Visible = False
            End If
            ' Rnormal runs just before Cargando is reset, so it still sees the form as loading.
            Rnormal() 'Pone los restos 
            Cargando = False
        End If

    End Sub

End Class
