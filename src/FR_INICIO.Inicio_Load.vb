Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Meltavia.Version7
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    '  NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    '  Se puede modificar usando el Diseñador de Windows Forms.  
    '  No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FR_INICIO))
        Me.BuscaEmpresa = New System.Windows.Forms.OpenFileDialog()
        Me.Iconos = New System.Windows.Forms.ImageList(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LblUSU = New System.Windows.Forms.Label()
        Me.LblPAS = New System.Windows.Forms.Label()
        Me.USUARIO = New System.Windows.Forms.TextBox()
        Me.PASSWORD = New System.Windows.Forms.TextBox()
        Me.Nueva = New System.Windows.Forms.Button()
        Me.Buscar_Empresa = New System.Windows.Forms.Button()
        Me.Abriendo = New System.Windows.Forms.Label()
        Me.CreaConn = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.DIG7 = New System.Windows.Forms.Button()
        Me.DIG8 = New System.Windows.Forms.Button()
        Me.DIG9 = New System.Windows.Forms.Button()
        Me.DIG6 = New System.Windows.Forms.Button()
        Me.DIG5 = New System.Windows.Forms.Button()
        Me.DIG4 = New System.Windows.Forms.Button()
        Me.DIG3 = New System.Windows.Forms.Button()
        Me.DIG2 = New System.Windows.Forms.Button()
        Me.DIG1 = New System.Windows.Forms.Button()
        Me.DIG0 = New System.Windows.Forms.Button()
        Me.BORDIG = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.VerPassword = New System.Windows.Forms.CheckBox()
        Me.AZAbajo = New System.Windows.Forms.Button()
        Me.AZArriba = New System.Windows.Forms.Button()
        Me.AZDerecha = New System.Windows.Forms.Button()
        Me.AZIzquierda = New System.Windows.Forms.Button()
        Me.Izquierda = New System.Windows.Forms.Button()
        Me.AZBorra = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Iconos
        '
        Me.Iconos.ImageStream = CType(resources.GetObject("Iconos.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.Iconos.TransparentColor = System.Drawing.Color.White
        Me.Iconos.Images.SetKeyName(0, "")
        Me.Iconos.Images.SetKeyName(1, "")
        Me.Iconos.Images.SetKeyName(2, "")
        Me.Iconos.Images.SetKeyName(3, "")
        Me.Iconos.Images.SetKeyName(4, "")
        Me.Iconos.Images.SetKeyName(5, "")
        Me.Iconos.Images.SetKeyName(6, "")
        Me.Iconos.Images.SetKeyName(7, "")
        Me.Iconos.Images.SetKeyName(8, "")
        Me.Iconos.Images.SetKeyName(9, "")
        Me.Iconos.Images.SetKeyName(10, "")
        Me.Iconos.Images.SetKeyName(11, "")
        Me.Iconos.Images.SetKeyName(12, "")
        Me.Iconos.Images.SetKeyName(13, "")
        Me.Iconos.Images.SetKeyName(14, "")
        Me.Iconos.Images.SetKeyName(15, "")
        Me.Iconos.Images.SetKeyName(16, "")
        Me.Iconos.Images.SetKeyName(17, "")
        Me.Iconos.Images.SetKeyName(18, "")
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.GrayText
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(4, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(1003, 36)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Jalmera  versión  xx.y"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblUSU
        '
        Me.LblUSU.Font = New System.Drawing.Font("Microsoft Sans Serif", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblUSU.Location = New System.Drawing.Point(225, 554)
        Me.LblUSU.Name = "LblUSU"
        Me.LblUSU.Size = New System.Drawing.Size(106, 25)
        Me.LblUSU.TabIndex = 2
        Me.LblUSU.Text = "Usuario"
        '
        'LblPAS
        '
        Me.LblPAS.Font = New System.Drawing.Font("Microsoft Sans Serif", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblPAS.Location = New System.Drawing.Point(225, 586)
        Me.LblPAS.Name = "LblPAS"
        Me.LblPAS.Size = New System.Drawing.Size(106, 24)
        Me.LblPAS.TabIndex = 2
        Me.LblPAS.Text = "Password"
        '
        'USUARIO
        '
        Me.USUARIO.BackColor = System.Drawing.Color.Aqua
        Me.USUARIO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.USUARIO.Location = New System.Drawing.Point(330, 554)
        Me.USUARIO.Name = "USUARIO"
        Me.USUARIO.Size = New System.Drawing.Size(128, 26)
        Me.USUARIO.TabIndex = 1
        '
        'PASSWORD
        '
        Me.PASSWORD.BackColor = System.Drawing.Color.Aqua
        Me.PASSWORD.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PASSWORD.Location = New System.Drawing.Point(330, 586)
        Me.PASSWORD.Name = "PASSWORD"
        Me.PASSWORD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PASSWORD.Size = New System.Drawing.Size(128, 26)
        Me.PASSWORD.TabIndex = 2
        '
        'Nueva
        '
        Me.Nueva.BackColor = System.Drawing.Color.AntiqueWhite
        Me.Nueva.Location = New System.Drawing.Point(613, 575)
        Me.Nueva.Name = "Nueva"
        Me.Nueva.Size = New System.Drawing.Size(128, 32)
        Me.Nueva.TabIndex = 0
        Me.Nueva.TabStop = False
        Me.Nueva.Text = "Crear Empresa"
        Me.Nueva.UseVisualStyleBackColor = False
        '
        'Buscar_Empresa
        '
        Me.Buscar_Empresa.BackColor = System.Drawing.Color.AntiqueWhite
        Me.Buscar_Empresa.Location = New System.Drawing.Point(276, 617)
        Me.Buscar_Empresa.Name = "Buscar_Empresa"
        Me.Buscar_Empresa.Size = New System.Drawing.Size(203, 40)
        Me.Buscar_Empresa.TabIndex = 0
        Me.Buscar_Empresa.TabStop = False
        Me.Buscar_Empresa.Text = "Buscar Empresa"
        Me.Buscar_Empresa.UseVisualStyleBackColor = False
        '
        'Abriendo
        '
        Me.Abriendo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Abriendo.Location = New System.Drawing.Point(171, 662)
        Me.Abriendo.Name = "Abriendo"
        Me.Abriendo.Size = New System.Drawing.Size(464, 32)
        Me.Abriendo.TabIndex = 5
        Me.Abriendo.Text = "Abriendo empresa"
        Me.Abriendo.Visible = False
        '
        'CreaConn
        '
        Me.CreaConn.BackColor = System.Drawing.Color.AntiqueWhite
        Me.CreaConn.Location = New System.Drawing.Point(613, 621)
        Me.CreaConn.Name = "CreaConn"
        Me.CreaConn.Size = New System.Drawing.Size(128, 32)
        Me.CreaConn.TabIndex = 0
        Me.CreaConn.TabStop = False
        Me.CreaConn.Text = "Crear Conexión SQL"
        Me.CreaConn.UseVisualStyleBackColor = False
        '
        'DIG7
        '
        Me.DIG7.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG7.Location = New System.Drawing.Point(10, 543)
        Me.DIG7.Name = "DIG7"
        Me.DIG7.Size = New System.Drawing.Size(35, 35)
        Me.DIG7.TabIndex = 9
        Me.DIG7.Text = "7"
        Me.DIG7.UseVisualStyleBackColor = False
        '
        'DIG8
        '
        Me.DIG8.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG8.Location = New System.Drawing.Point(45, 543)
        Me.DIG8.Name = "DIG8"
        Me.DIG8.Size = New System.Drawing.Size(35, 35)
        Me.DIG8.TabIndex = 10
        Me.DIG8.Text = "8"
        Me.DIG8.UseVisualStyleBackColor = False
        '
        'DIG9
        '
        Me.DIG9.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG9.Location = New System.Drawing.Point(80, 543)
        Me.DIG9.Name = "DIG9"
        Me.DIG9.Size = New System.Drawing.Size(35, 35)
        Me.DIG9.TabIndex = 11
        Me.DIG9.Text = "9"
        Me.DIG9.UseVisualStyleBackColor = False
        '
        'DIG6
        '
        Me.DIG6.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG6.Location = New System.Drawing.Point(80, 578)
        Me.DIG6.Name = "DIG6"
        Me.DIG6.Size = New System.Drawing.Size(35, 34)
        Me.DIG6.TabIndex = 8
        Me.DIG6.Text = "6"
        Me.DIG6.UseVisualStyleBackColor = False
        '
        'DIG5
        '
        Me.DIG5.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG5.Location = New System.Drawing.Point(45, 578)
        Me.DIG5.Name = "DIG5"
        Me.DIG5.Size = New System.Drawing.Size(35, 34)
        Me.DIG5.TabIndex = 7
        Me.DIG5.Text = "5"
        Me.DIG5.UseVisualStyleBackColor = False
        '
        'DIG4
        '
        Me.DIG4.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG4.Location = New System.Drawing.Point(10, 578)
        Me.DIG4.Name = "DIG4"
        Me.DIG4.Size = New System.Drawing.Size(35, 34)
        Me.DIG4.TabIndex = 6
        Me.DIG4.Text = "4"
        Me.DIG4.UseVisualStyleBackColor = False
        '
        'DIG3
        '
        Me.DIG3.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG3.Location = New System.Drawing.Point(80, 612)
        Me.DIG3.Name = "DIG3"
        Me.DIG3.Size = New System.Drawing.Size(35, 36)
        Me.DIG3.TabIndex = 5
        Me.DIG3.Text = "3"
        Me.DIG3.UseVisualStyleBackColor = False
        '
        'DIG2
        '
        Me.DIG2.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG2.Location = New System.Drawing.Point(45, 612)
        Me.DIG2.Name = "DIG2"
        Me.DIG2.Size = New System.Drawing.Size(35, 36)
        Me.DIG2.TabIndex = 4
        Me.DIG2.Text = "2"
        Me.DIG2.UseVisualStyleBackColor = False
        '
        'DIG1
        '
        Me.DIG1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG1.Location = New System.Drawing.Point(10, 612)
        Me.DIG1.Name = "DIG1"
        Me.DIG1.Size = New System.Drawing.Size(35, 36)
        Me.DIG1.TabIndex = 3
        Me.DIG1.Text = "1"
        Me.DIG1.UseVisualStyleBackColor = False
        '
        'DIG0
        '
        Me.DIG0.BackColor = System.Drawing.Color.WhiteSmoke
        Me.DIG0.Location = New System.Drawing.Point(10, 648)
        Me.DIG0.Name = "DIG0"
        Me.DIG0.Size = New System.Drawing.Size(35, 34)
        Me.DIG0.TabIndex = 12
        Me.DIG0.Text = "0"
        Me.DIG0.UseVisualStyleBackColor = False
        '
        'BORDIG
        '
        Me.BORDIG.BackColor = System.Drawing.Color.WhiteSmoke
        Me.BORDIG.Location = New System.Drawing.Point(45, 648)
        Me.BORDIG.Name = "BORDIG"
        Me.BORDIG.Size = New System.Drawing.Size(35, 34)
        Me.BORDIG.TabIndex = 13
        Me.BORDIG.Text = "C"
        Me.BORDIG.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.AntiqueWhite
        Me.Button1.Location = New System.Drawing.Point(496, 618)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(91, 40)
        Me.Button1.TabIndex = 0
        Me.Button1.TabStop = False
        Me.Button1.Text = "Activar Config SQLServer"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'VerPassword
        '
        Me.VerPassword.AutoSize = True
        Me.VerPassword.Location = New System.Drawing.Point(287, 589)
        Me.VerPassword.Name = "VerPassword"
        Me.VerPassword.Size = New System.Drawing.Size(42, 17)
        Me.VerPassword.TabIndex = 20
        Me.VerPassword.Text = "Ver"
        Me.VerPassword.UseVisualStyleBackColor = True
        '
        'AZAbajo
        '
        Me.AZAbajo.BackColor = System.Drawing.Color.WhiteSmoke
        Me.AZAbajo.Image = CType(resources.GetObject("AZAbajo.Image"), System.Drawing.Image)
        Me.AZAbajo.Location = New System.Drawing.Point(126, 584)
        Me.AZAbajo.Name = "AZAbajo"
        Me.AZAbajo.Size = New System.Drawing.Size(35, 34)
        Me.AZAbajo.TabIndex = 15
        Me.AZAbajo.UseVisualStyleBackColor = False
        '
        'AZArriba
        '
        Me.AZArriba.BackColor = System.Drawing.Color.WhiteSmoke
        Me.AZArriba.Image = CType(resources.GetObject("AZArriba.Image"), System.Drawing.Image)
        Me.AZArriba.Location = New System.Drawing.Point(126, 549)
        Me.AZArriba.Name = "AZArriba"
        Me.AZArriba.Size = New System.Drawing.Size(35, 35)
        Me.AZArriba.TabIndex = 14
        Me.AZArriba.UseVisualStyleBackColor = False
        '
        'AZDerecha
        '
        Me.AZDerecha.BackColor = System.Drawing.Color.WhiteSmoke
        Me.AZDerecha.Image = CType(resources.GetObject("AZDerecha.Image"), System.Drawing.Image)
        Me.AZDerecha.Location = New System.Drawing.Point(160, 620)
        Me.AZDerecha.Name = "AZDerecha"
        Me.AZDerecha.Size = New System.Drawing.Size(35, 35)
        Me.AZDerecha.TabIndex = 17
        Me.AZDerecha.UseVisualStyleBackColor = False
        '
        'AZIzquierda
        '
        Me.AZIzquierda.BackColor = System.Drawing.Color.WhiteSmoke
        Me.AZIzquierda.Image = CType(resources.GetObject("AZIzquierda.Image"), System.Drawing.Image)
        Me.AZIzquierda.Location = New System.Drawing.Point(121, 620)
        Me.AZIzquierda.Name = "AZIzquierda"
        Me.AZIzquierda.Size = New System.Drawing.Size(35, 35)
        Me.AZIzquierda.TabIndex = 16
        Me.AZIzquierda.UseVisualStyleBackColor = False
        '
        'Izquierda
        '
        Me.Izquierda.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Izquierda.Image = CType(resources.GetObject("Izquierda.Image"), System.Drawing.Image)
        Me.Izquierda.Location = New System.Drawing.Point(121, 484)
        Me.Izquierda.Name = "Izquierda"
        Me.Izquierda.Size = New System.Drawing.Size(35, 35)
        Me.Izquierda.TabIndex = 24
        Me.Izquierda.UseVisualStyleBackColor = False
        '
        'AZBorra
        '
        Me.AZBorra.BackColor = System.Drawing.Color.WhiteSmoke
        Me.AZBorra.Image = CType(resources.GetObject("AZBorra.Image"), System.Drawing.Image)
        Me.AZBorra.Location = New System.Drawing.Point(166, 571)
        Me.AZBorra.Name = "AZBorra"
        Me.AZBorra.Size = New System.Drawing.Size(35, 35)
        Me.AZBorra.TabIndex = 18
        Me.AZBorra.UseVisualStyleBackColor = False
        '
        'FR_INICIO
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.ClientSize = New System.Drawing.Size(1008, 701)
        Me.Controls.Add(Me.AZBorra)
        Me.Controls.Add(Me.AZIzquierda)
        Me.Controls.Add(Me.AZDerecha)
        Me.Controls.Add(Me.AZAbajo)
        Me.Controls.Add(Me.AZArriba)
        Me.Controls.Add(Me.VerPassword)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.DIG0)
        Me.Controls.Add(Me.BORDIG)
        Me.Controls.Add(Me.DIG3)
        Me.Controls.Add(Me.DIG2)
        Me.Controls.Add(Me.DIG1)
        Me.Controls.Add(Me.DIG6)
        Me.Controls.Add(Me.DIG5)
        Me.Controls.Add(Me.DIG4)
        Me.Controls.Add(Me.DIG9)
        Me.Controls.Add(Me.DIG8)
        Me.Controls.Add(Me.DIG7)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CreaConn)
        Me.Controls.Add(Me.Buscar_Empresa)
        Me.Controls.Add(Me.Nueva)
        Me.Controls.Add(Me.PASSWORD)
        Me.Controls.Add(Me.USUARIO)
        Me.Controls.Add(Me.LblPAS)
        Me.Controls.Add(Me.LblUSU)
        Me.Controls.Add(Me.Abriendo)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "FR_INICIO"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ''' <summary>
    ''' Runs once when the form loads, in a fixed order: it sizes the form and its controls, sets
    ''' the startup flags, prepares the keypad, sets the title, and finally fills Favoritos from
    ''' CONFIG.TXT.
    ''' </summary>
    Private Sub Inicio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The original form size is captured before the form is resized, because every Resolu call
        ' below scales against these first dimensions.
        PantaOriginalX = Size.Width
        PantaOriginalY = Size.Height
        ' Width is passed with "X" and height with "Y". The form uses the "FORMSIZE" mode, while
        ' the controls below use "NOFUENTESGRANDES". Each result goes through CInt before it is
        ' used as a size.
        Size = New System.Drawing.Size(CInt(Resolu(Size.Width.ToString, "X", PantaOriginalX, PantaOriginalY, "FORMSIZE")), CInt(Resolu(Size.Height.ToString, "Y", PantaOriginalX, PantaOriginalY, "FORMSIZE")))
        ' Mueve y cambia el tamaño de todos los controles del formulario
        Dim ctl As Control
        ' Controls holds only the form's direct children. Every control built in
        ' InitializeComponent is added straight to the form, so all of them are resized here.
        For Each ctl In Controls
            ' Controls are scaled after the form, but always against the saved original form size,
            ' so each control keeps its place relative to the form.
            ctl.Size = New System.Drawing.Size(CInt(Resolu(ctl.Size.Width.ToString, "X", PantaOriginalX, PantaOriginalY, "NOFUENTESGRANDES")), CInt(Resolu(ctl.Size.Height.ToString, "Y", PantaOriginalX, PantaOriginalY, "NOFUENTESGRANDES")))
            ' Location is scaled separately from Size, one axis at a time. A control's position
            ' therefore does not depend on its new size.
            ctl.Location = New System.Drawing.Point(CInt(Resolu(ctl.Location.X.ToString, "X", PantaOriginalX, PantaOriginalY, "NOFUENTESGRANDES")), CInt(Resolu(ctl.Location.Y.ToString, "Y", PantaOriginalX, PantaOriginalY, "NOFUENTESGRANDES")))
        Next
        ' Only on a screen at most 800 wide and at least 1280 tall are the user and password
        ' fields moved further, by fixed pixels, after scaling.
        If Ancho_Pantalla <= 800 And Alto_Pantalla >= 1280 Then ' sobre todo para equipos tactiles
            ' The 50-pixel and 30-pixel offsets are added after scaling, so they are not scaled
            ' themselves.
            USUARIO.Location = New Point(USUARIO.Location.X + 50, USUARIO.Location.Y)
            PASSWORD.Location = New Point(PASSWORD.Location.X + 50, PASSWORD.Location.Y)
            VerPassword.Location = New Point(VerPassword.Location.X + 30, VerPassword.Location.Y)
        End If
        Primera_Carga = True
        ' While this stays True, closing the form ends the whole application through
        ' FR_INICIO_Closing.
        Conexión_erronea = True
        ' The digit buttons share one click handler that is wired here and not in the designer.
        AddHandler DIG0.Click, AddressOf DIGITOS_Click
        AddHandler DIG1.Click, AddressOf DIGITOS_Click
        AddHandler DIG2.Click, AddressOf DIGITOS_Click
        AddHandler DIG3.Click, AddressOf DIGITOS_Click
        AddHandler DIG4.Click, AddressOf DIGITOS_Click
        AddHandler DIG5.Click, AddressOf DIGITOS_Click
        AddHandler DIG6.Click, AddressOf DIGITOS_Click
        AddHandler DIG7.Click, AddressOf DIGITOS_Click
        AddHandler DIG8.Click, AddressOf DIGITOS_Click
        AddHandler DIG9.Click, AddressOf DIGITOS_Click
        ' BORDIG is recoloured with the digits, but no click handler is wired to it here.
        BORDIG.BackColor = Color.LightSteelBlue
        DIG1.BackColor = Color.LightSteelBlue
        DIG2.BackColor = Color.LightSteelBlue
        DIG3.BackColor = Color.LightSteelBlue
        DIG4.BackColor = Color.LightSteelBlue
        DIG5.BackColor = Color.LightSteelBlue
        DIG6.BackColor = Color.LightSteelBlue
        DIG7.BackColor = Color.LightSteelBlue
        DIG8.BackColor = Color.LightSteelBlue
        DIG9.BackColor = Color.LightSteelBlue
        DIG0.BackColor = Color.LightSteelBlue
        ' Both fields start blank. If either is still blank when Buscar_Empresa_Click runs, it is
        ' set to ADMIN there.
        USUARIO.Text = ""
        PASSWORD.Text = ""

        ' This replaces the designer's placeholder title, so the version shown comes only from
        ' this line.
        If Glo_VeriFactu Then Label1.Text = "Jalmera nueva versión Veri*Factu VF 5.12" Else Label1.Text = "Jalmera  versión 12.5"
        Crea_Config()
        If Abrira_Config Then ' Cargando el fichero CONFIG para colocar las empresas
            Dim Ficheroren As String
            ' Favourites start at index 1; index 0 stays empty, and i ends equal to the number of
            ' favourites loaded.
            i = 0
            ' Favoritos is reset to a single empty slot, so favourites from any earlier load are
            ' dropped.
            ReDim Favoritos(i)
' Every GoTo in the Catch jumps back here. There is no limit on retries for a busy or missing
' file.
Bucle0:
            Try
                ' An error is recognised only by its Spanish message text: a busy file is retried
                ' after a delay, and a missing file is recreated and retried.
                FileOpen(1, WsofysPath & "\CONFIG.TXT", OpenMode.Input)
            Catch ex As System.Exception
                If InStr(ex.ToString, "siendo utilizado") <> 0 Then
                    Retardo(1, False)
                    GoTo Bucle0
                ElseIf InStr(ex.ToString, "No se pudo encontrar") <> 0 Then
                    Crea_Config()
                    GoTo Bucle0
                Else
                    ' Any other error ends the load here, with Favoritos in the same shape as when
                    ' there is no config file. File 1 was never opened, so nothing is left to
                    ' close.
                    MsgBox("No se pudo abrir " & WsofysPath & "\CONFIG.TXT" & vbCrLf & vbCrLf & ex.Message)
                    ReDim Favoritos(1)
                    Favoritos(1) = ""
                    Exit Sub
                End If
            End Try
            While Not EOF(1)
                ' Each LineInput reads one full line from file number 1, without its line ending.
                ' Reading stops at EOF.
                Ficheroren = LineInput(1)
                ' Lines starting with "-" are skipped.
                If Mid(Ficheroren, 1, 1) <> "-" Then
                    ' Only company files other than CONFIG.MDB are kept, upper-cased, and
                    ' duplicates are not removed.
                    If Es_Empresa(Ficheroren) = True And InStr(UCase(Ficheroren), "CONFIG.MDB") = 0 Then
                        i += 1
                        ' ReDim Preserve grows the array one slot at a time and keeps the earlier
                        ' entries. For example, the third accepted line lands at index 3.
                        ReDim Preserve Favoritos(i)
                        Favoritos(i) = UCase(Ficheroren)
                    End If
                End If
            End While
            ' File number 1 must be closed here before any other FileOpen can use it.
            FileClose(1)
        Else
            ' Without a config file, index 1 still exists and holds an empty entry.
            ReDim Favoritos(1)
            ' Code that reads Favoritos(1) can rely on that slot existing, both here and after an
            ' open failure.
            Favoritos(1) = ""
        End If
    End Sub

End Class
