''' <summary>
''' How screens look: the two looks (classic and Version11), the built-in button icons, the
''' translation of texts, scaling helpers, monitors and the design-mode helpers.
''' </summary>
Partial Module Comun_Publico

    Public Glo_Idioma As Boolean
    ''' <summary>The user has the screens' messages written for a screen reader (USU.INVUSU).</summary>
    Public Invidente As Boolean
    ''' <summary>Horizontal scale of the display against the design size; 1 shows screens as designed.</summary>
    Public ResolucionX As Double = 1
    Private Diseño_Abierto As FR_DISEÑO

    ''' <summary>Design-mode editor of a screen's objects, created the first time it is used.</summary>
    Public ReadOnly Property DiseñoFrm As FR_DISEÑO
        Get
            If Diseño_Abierto Is Nothing OrElse Diseño_Abierto.IsDisposed Then Diseño_Abierto = New FR_DISEÑO
            Return Diseño_Abierto
        End Get
    End Property

    ''' <summary>Built-in icons of the standard buttons and of the screen header, as Base64 images.</summary>
    Public T_Logo, T_YouTube, T_abajo, T_ace, T_aceptarp, T_actualip, T_actualiz, T_alt, T_altasp, T_altd, T_ama, T_ant,
        T_arriba, T_ayu, T_baj, T_bajd, T_bus, T_buscarp, T_calcu, T_can, T_cancelap, T_canima, T_captura, T_codbar, T_con,
        T_conp, T_cop, T_des, T_email, T_env, T_excel, T_ficdoc, T_gps, T_gra, T_im1, T_im2, T_imagen, T_imagenes, T_imp,
        T_imprimip, T_mas, T_menos, T_mod, T_mtexto, T_pri, T_prid, T_roj, T_sal, T_sig, T_ult, T_ultd, T_ver, T_verima,
        T_word As String

    ''' <summary>True for the screens drawn with the Version11 look (ESTFRM "11").</summary>
    Public Function Version11(ByVal EstFrm As String) As Boolean
        Return Trim(Cadena(EstFrm)) = "11"
    End Function

    ''' <summary>
    ''' Fills the built-in icons for the look in use. The program ships no icon art: every icon is
    ''' a blank placeholder of the look's size (32 pixels for Version11, 16 for the classic look),
    ''' but for the traffic lights' green, amber and red, plain squares of their colour.
    ''' </summary>
    Public Sub Carga_Iconos(ByVal Version_11 As Boolean)
        Dim Lado As Integer = IIf(Version_11, 32, 16)
        Dim Blanco As String = Icono(Lado, Color.Empty)
        T_Logo = Blanco : T_YouTube = Blanco : T_abajo = Blanco : T_ace = Blanco : T_aceptarp = Blanco : T_actualip = Blanco
        T_actualiz = Blanco : T_alt = Blanco : T_altasp = Blanco : T_altd = Blanco : T_ant = Blanco
        T_arriba = Blanco : T_ayu = Blanco : T_baj = Blanco : T_bajd = Blanco : T_bus = Blanco : T_buscarp = Blanco
        T_calcu = Blanco : T_can = Blanco : T_cancelap = Blanco : T_canima = Blanco : T_captura = Blanco : T_codbar = Blanco
        T_con = Blanco : T_conp = Blanco : T_cop = Blanco : T_des = Blanco : T_email = Blanco : T_env = Blanco
        T_excel = Blanco : T_ficdoc = Blanco : T_gps = Blanco : T_gra = Blanco : T_im1 = Blanco : T_im2 = Blanco
        T_imagen = Blanco : T_imagenes = Blanco : T_imp = Blanco : T_imprimip = Blanco : T_mas = Blanco : T_menos = Blanco
        T_mod = Blanco : T_mtexto = Blanco : T_pri = Blanco : T_prid = Blanco : T_sal = Blanco
        T_sig = Blanco : T_ult = Blanco : T_ultd = Blanco : T_verima = Blanco : T_word = Blanco
        T_ver = Icono(Lado, Color.Green) : T_ama = Icono(Lado, Color.Orange) : T_roj = Icono(Lado, Color.Red)
    End Sub

    ''' <summary>A square PNG of Lado pixels filled with Relleno (Color.Empty: blank), as Base64.</summary>
    Private Function Icono(ByVal Lado As Integer, ByVal Relleno As Color) As String
        Using Imagen As New Bitmap(Lado, Lado), Flujo As New IO.MemoryStream
            If Relleno <> Color.Empty Then
                Using Lienzo As Graphics = Graphics.FromImage(Imagen)
                    Lienzo.Clear(Relleno)
                End Using
            End If
            Imagen.Save(Flujo, Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(Flujo.ToArray)
        End Using
    End Function

    Public Function Base64_Imagen(ByVal Base64 As String) As Image
        Return Image.FromStream(New IO.MemoryStream(Convert.FromBase64String(Base64)))
    End Function

    ''' <summary>Texto in the company's language (Par IDIOMA): the IDITRA row whose ORIIDITRA is Texto.</summary>
    Public Function Idioma(ByVal Texto As String) As String
        Dim Filas() As DataRow
        If DsIDITRA Is Nothing OrElse DsIDITRA.Tables.Count = 0 OrElse Trim(Cadena(Texto)) = "" Then Return Texto
        Filas = DsIDITRA.Tables(0).Select("ORIIDITRA = '" & Replace(Trim(Texto), "'", "''") & "'")
        If Filas.Length = 0 Then Return Texto
        Return Cadena(Filas(0)("FINIDITRA"))
    End Function

    ''' <summary>Resolu for the Version11 look.</summary>
    Public Function Resolu_V10(ByVal Dato As String, ByVal Eje As String, ByVal OriginalX As Double, ByVal OriginalY As Double, ByVal Que As String) As Single
        Return Resolu(Dato, Eje, OriginalX, OriginalY, Que)
    End Function

    ''' <summary>A distance on the display back in design units of a screen designed Original wide (Resolu undone).</summary>
    Public Function Resolu_Real(ByVal Distancia As Integer, ByVal Original As Double, ByVal Eje As String) As Integer
        Dim Mil As Double = Resolu("1000", Eje, Original, Original, "REAL")
        If Mil = 0 Then Return Distancia
        Return CInt(Distancia * 1000 / Mil)
    End Function

    Public Function Monitores() As Integer
        Return Screen.AllScreens.Length
    End Function

    ''' <summary>Shows, next to the pointer, which object of the screen was right-clicked and where it is.</summary>
    Public Sub Mensaje_Objeto(ByVal Objeto As Object, ByVal Punto As Point)
        Dim Control As Control = TryCast(Objeto, Control)
        If Control Is Nothing Then Exit Sub
        Dim Aviso As New ToolTip
        Aviso.Show(Control.Name & "  (" & Control.Location.X & "," & Control.Location.Y & ")  " & Control.Width & "x" & Control.Height, Control, Punto, 4000)
    End Sub

End Module
