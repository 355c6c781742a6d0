' Draws codes, prices and descriptions onto touch-till button images, registers new buttons,
' rotates article pictures and text on two display panels, blocks the screen until an employee
' identifies, and briefly bounces labels, text boxes or buttons as a visual signal. Buttons go
' into the form's MBot array and IBot collection under one shared index. Each panel keeps its own
' row index and countdown in hidden text fields. EstaBloqueado and the last-animated names are
' form state shared with other calls, so repeated calls can return at once.
Imports CrystalDecisions.CrystalReports.Engine
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports Microsoft.PointOfService
Imports System.IO.Ports
Imports System.Management
Imports MailKit.Net.Imap
Imports MimeKit
Imports MailKit.Net.Smtp
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Data
Imports System.Data.SqlClient
Imports Meltavia.Comun_Publico
Imports Meltavia.FR_MANT
Imports WinSCP
Imports SigPlusNET
Imports [Select].Pdf

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Returns the caller's image with text drawn on it, or the image untouched when Formato is
    ''' neither "1" nor "2" or when drawing fails. Format "1" sizes fonts as a percentage of the
    ''' image height and wraps the description onto at most three lines. Format "2" sizes fonts from
    ''' the width in inches and writes the description on a single line.
    ''' </summary>
    Function Datos_Imagen_Tpv(Pantalla As String, TipoBoton As String, Img As Image, Codigo As String, Descripcion As String, Precio As Double, Formato As String) As Image
        'Formato 1-> graba texto en imagen y presenta posteriormente dicha imagen
        'Formato 2-> si el flag asociado a imagen de art indica que debe presentarse el codigo y descripcion asociado a la imagen no los presenta al crear la imagen
        Datos_Imagen_Tpv = Img
        ' Slots 1 to 3 hold the wrapped description lines, and slot 0 stays unused.
        Dim Linea(3) As String
        Try
            ' Graphics.FromImage draws onto the caller's image itself, which is returned with the
            ' text added (a 24-bit one as a copy, below). An image with an indexed pixel format
            ' makes FromImage throw, and the catch then returns it untouched.
            Using Mg As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Img)
            Dim Desc As String
            Dim I As Int16
            Dim I_Lin As Int16
            Dim TamaDesc As Int16
            Dim Avanza As Int16
            Select Case Formato
                Case "1"
                    If TipoBoton = "ART" Then
                        Escribe_Texto(Mg, Codigo, "COURIER NEW", 7, Brushes.Black, New Point(0, 0))
                        If Pantalla = "TPV-TAC-FR" Then
                            TamaDesc = 12
                        Else
                            TamaDesc = 9
                        End If
                        ' Assigning to Int16 rounds the percentage. For example, an 80-pixel-high
                        ' image on the "TPV-TAC-FR" screen gives 12*80/100 = 9.6, so a 10-point
                        ' price.
                        TamaDesc = TamaDesc * Img.Height / 100
                        If Precio = -1 Then
                            Escribe_Texto(Mg, ">>>>", "COURIER NEW", TamaDesc, Brushes.Black, New Point(50, 0))
                        Else
                            Escribe_Texto(Mg, mk_edit("1", Precio, False), "COURIER NEW", TamaDesc, Brushes.Black, New Point(50, 0))
                        End If
                    End If
                    ' Each word of four or more characters closes a line at the next space, while
                    ' shorter words keep their space and join the next word. A run longer than ten
                    ' characters is cut after its eleventh. For example, "PAN DE MOLDE INTEGRAL"
                    ' gives the lines "PAN DE", "MOLDE" and "INTEGRAL".
                    I_Lin = 1
                    Desc = ""
                    For I = 1 To Len(Descripcion)
                        If Mid(Descripcion, I, 1) = " " And Len(Desc) > 3 Then
                            Linea(I_Lin) = Desc
                            Desc = ""
                            I_Lin = I_Lin + 1
                            ' Once three lines are filled, the rest of the description is dropped.
                            If I_Lin > 3 Then Exit For
                        Else
                            Desc = Desc & Mid(Descripcion, I, 1)
                            If Len(Desc) > 10 Then
                                Linea(I_Lin) = Desc
                                Desc = ""
                                I_Lin = I_Lin + 1
                                If I_Lin > 3 Then Exit For
                            End If
                        End If
                    Next
                    Avanza = 0
                    If Pantalla = "TPV-TAC-FR" Then
                        TamaDesc = 14
                    Else
                        If TipoBoton = "FAM" Then
                            TamaDesc = 15
                            Avanza = 10
                        Else
                            TamaDesc = 10
                        End If
                    End If
                    TamaDesc = TamaDesc * Img.Height / 100
                    ' Text left over after the loop becomes the last line only if a slot is still
                    ' free.
                    If Desc <> "" And I_Lin <= 3 Then
                        Linea(I_Lin) = Desc
                    End If
                    If Linea(1) <> "" Then
                        Escribe_Texto(Mg, Linea(1), "ARIAL", TamaDesc, Brushes.Black, New Point(5, Img.Height - (85 * Img.Height / 100)))
                    End If
                    If Linea(2) <> "" Then
                        Escribe_Texto(Mg, Linea(2), "ARIAL", TamaDesc, Brushes.Black, New Point(5, Img.Height + Avanza - (70 * Img.Height / 100)))
                    End If
                    If Linea(3) <> "" Then
                        Escribe_Texto(Mg, Linea(3), "ARIAL", TamaDesc, Brushes.Black, New Point(5, Img.Height + Avanza + Avanza - (55 * Img.Height / 100)))
                    End If
                Case "2"
                    'Partimos de la base que si no he descargado la imagen teniendo presente el codigo y la descripcion grabualos aqui bajo la imagen
                    If TipoBoton = "ART" And Par("TPVTACARTI") = "N" Then Return Img
                    If TipoBoton = "FAM" And Par("TPVTACFAMI") = "N" Then Return Img
                    ' The font is 7 points for each inch of image width. For example, a 192-pixel
                    ' image at 96 dpi gives 14 points.
                    TamaDesc = 7 * Img.Width / Img.HorizontalResolution
                    If Precio = -1 Then
                        If Empresa("DEMO129") Then
                            Escribe_Texto(Mg, Codigo + " >>>", "COURIER NEW", TamaDesc, Brushes.Black, New Point(0, 0))
                        Else
                            Escribe_Texto(Mg, Codigo + " >>>", "COURIER NEW", TamaDesc, Brushes.White, New Point(0, 0))
                        End If
                    Else
                        If Empresa("SOLNIEVE") Or Empresa("DEMO129") Then
                            Escribe_Texto(Mg, Codigo + " " + mk_edit("1", Precio, False) + "€", "COURIER NEW", TamaDesc, Brushes.Black, New Point(0, 0))
                        Else
                            Escribe_Texto(Mg, Codigo + " " + mk_edit("1", Precio, False) + "€", "COURIER NEW", TamaDesc, Brushes.White, New Point(0, 0))
                        End If

                    End If
                    TamaDesc = 7 * Img.Width / Img.HorizontalResolution
                    If Empresa("SOLNIEVE") Or Empresa("DEMO129") Then
                        ' The description starts below the code line at a height derived from the
                        ' font size. With 14 points at 96 dpi, y = 14*96/60, which is about 22
                        ' pixels.
                        Escribe_Texto(Mg, Descripcion, "ARIAL", TamaDesc, Brushes.Black, New Point(15, TamaDesc * Img.VerticalResolution / 60))
                    Else
                        Escribe_Texto(Mg, Descripcion, "ARIAL", TamaDesc, Brushes.White, New Point(15, TamaDesc * Img.VerticalResolution / 60))
                    End If
            End Select

            End Using
        Catch EX As Exception

        End Try
        ' Mono's WinForms (Debian's 6.8) leaves a borderless picture box blank where a 24-bit picture
        ' fills it, as the tiles' BpcBot01.png and the families' JPEG do: a 32-bit copy is shown.
        If Img IsNot Nothing AndAlso Img.PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb Then Img = New Bitmap(Img)
        Return Img
    End Function



    ''' <summary>
    ''' Draws one string in bold at the given point. The Font is built per call and disposed
    ''' straight after drawing, so callers pass only its family name and size.
    ''' </summary>
    Private Sub Escribe_Texto(Mg As System.Drawing.Graphics, Cadena As String, Fuente As String, Tama As Single, Pincel As Brush, Punto As Point)
        Using Letra As New Font(Fuente, Tama, FontStyle.Bold)
            Mg.DrawString(Cadena, Letra, Pincel, Punto)
        End Using
    End Sub

    ''' <summary>
    ''' Contador is incremented before use, so each new button takes the next index, and MBot is
    ''' grown to fit it. MBot and IBot receive that same index. Every added button routes its Click
    ''' and Enter events to Boton_Click and Boton_GotFocus.
    ''' </summary>
    Private Sub Añade_Boton(ByRef Contador As Int16, ByRef NewBot As MiButton)
        Contador = Contador + 1
        ReDim Preserve MBot(Contador)
        IBot.Add(Contador, NewBot.Nombre)
        MBot(Contador) = NewBot
        AddHandler NewBot.Click, AddressOf Boton_Click
        AddHandler NewBot.Enter, AddressOf Boton_GotFocus
    End Sub

    ''' <summary>
    ''' Meant to be called repeatedly. For each of the "GEN" and "CRU" grids, a countdown of zero
    ''' shows the current row and reloads the countdown from its SEGUNDOS column, then advances the
    ''' row index. Any other countdown value is decremented by one.
    ''' </summary>
    Private Sub Muestra_Publi_BalanzaPc_General()
        If Empresa("CABANENC") Then

        End If
        ' An empty grid leaves its panel, index and countdown unchanged.
        If GridDs(Gi("GEN")).Tables(0).rows.count <> 0 Then
            If Texto("ISEGGEN").Text = 0 Then
                If GridDs(Gi("GEN")).Tables(0).rows(TextoText("IGEN"))("ISNART") = "S" Then
                    If GridDs(Gi("GEN")).Tables(0).rows(TextoText("IGEN"))("IMAART") IsNot DBNull.Value Then
                        Dim DatosBinarios As Byte()
                        DatosBinarios = CType(GridDs(Gi("GEN")).Tables(0).rows(TextoText("IGEN"))("IMAART"), Byte())
                        Dim MemoryAuxiliar As New System.IO.MemoryStream(DatosBinarios)
                        ' The previous picture is disposed only after the new one is in place, so
                        ' the picture box never holds a disposed image. The MemoryStream stays
                        ' open because Image.FromStream needs its stream for the image's lifetime.
                        Dim Anterior As Image = MIma(1).Image
                        MIma(1).Image = Image.FromStream(MemoryAuxiliar)
                        If Anterior IsNot Nothing Then Anterior.Dispose()
                    Else
                        MIma(1).Image = Nothing
                    End If
                Else
                    MIma(1).Image = Nothing
                End If
                ' The panel text is the description, then DTECART passed through
                ' Comun_Publico.Cadena, then OFERTAS, each on its own line.
                Dim Informacion_Texto_Articulo As String = GridDs(Gi("GEN")).Tables(0).rows(TextoText("IGEN"))("DESART")
                Informacion_Texto_Articulo &= vbNewLine & Comun_Publico.Cadena(GridDs(Gi("GEN")).Tables(0).rows(TextoText("IGEN"))("DTECART"))
                Informacion_Texto_Articulo &= vbNewLine & GridDs(Gi("GEN")).Tables(0).rows(TextoText("IGEN"))("OFERTAS")
                Texto("INFOGEN").Text = Informacion_Texto_Articulo
                Texto("ISEGGEN").Text = GridDs(Gi("GEN")).Tables(0).rows(TextoText("IGEN"))("SEGUNDOS")
                Texto("IGEN").Text = Texto("IGEN").Text + 1
                ' The index wraps around to the first row. With three rows, showing row 2 sets
                ' IGEN to 3, which is reset to 0.
                If TextoText("IGEN") > GridDs(Gi("GEN")).Tables(0).rows.count - 1 Then
                    Texto("IGEN").Text = 0
                End If
            Else
                If Texto("ISEGGEN").Text > 0 Then
                    Texto("ISEGGEN").Text = Texto("ISEGGEN").Text - 1
                End If
            End If
        End If
        ' Same rotation as above for the second grid, using picture box 2 and the ICRU and ISEGCRU
        ' fields.
        If GridDs(Gi("CRU")).Tables(0).rows.count <> 0 Then
            If Texto("ISEGCRU").Text = 0 Then
                If GridDs(Gi("CRU")).Tables(0).rows(TextoText("ICRU"))("ISNART") = "S" Then
                    If GridDs(Gi("CRU")).Tables(0).rows(TextoText("ICRU"))("IMAART") IsNot DBNull.Value Then
                        Dim DatosBinarios As Byte()
                        DatosBinarios = CType(GridDs(Gi("CRU")).Tables(0).rows(TextoText("ICRU"))("IMAART"), Byte())
                        Dim MemoryAuxiliar As New System.IO.MemoryStream(DatosBinarios)
                        Dim Anterior As Image = MIma(2).Image
                        MIma(2).Image = Image.FromStream(MemoryAuxiliar)
                        If Anterior IsNot Nothing Then Anterior.Dispose()
                    Else
                        MIma(2).Image = Nothing
                    End If
                Else
                    MIma(2).Image = Nothing
                End If
                Dim Informacion_Texto_Articulo As String = GridDs(Gi("CRU")).Tables(0).rows(TextoText("ICRU"))("DESART")
                Informacion_Texto_Articulo &= vbNewLine & Comun_Publico.Cadena(GridDs(Gi("CRU")).Tables(0).rows(TextoText("ICRU"))("DTECART"))
                Informacion_Texto_Articulo &= vbNewLine & GridDs(Gi("CRU")).Tables(0).rows(TextoText("ICRU"))("OFERTAS")
                Texto("INFOCRU").Text = Informacion_Texto_Articulo
                Texto("ISEGCRU").Text = GridDs(Gi("CRU")).Tables(0).rows(TextoText("ICRU"))("SEGUNDOS")
                Texto("ICRU").Text = Texto("ICRU").Text + 1
                If TextoText("ICRU") > GridDs(Gi("CRU")).Tables(0).rows.count - 1 Then
                    Texto("ICRU").Text = 0
                End If
            Else
                If Texto("ISEGCRU").Text > 0 Then
                    Texto("ISEGCRU").Text = Texto("ISEGCRU").Text - 1
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' EstaBloqueado stops a second prompt from opening while one is already on screen.
    ''' </summary>
    Private Sub Pide_Empleado_Password()
        If EstaBloqueado Then Exit Sub
        Dim V_Usu As String
        V_Usu = ""
        ' The request is repeated until Procesa_Funcion returns a non-empty user, so the screen
        ' cannot be left without an identified employee.
        Do While V_Usu = ""
            EstaBloqueado = True
            V_Usu = Procesa_Funcion("(FUN-PIDE-DATOS=U-USUPAS||)")
        Loop
        Glo_Usu = V_Usu
        If Not Empresa("METALTEX") Then
            ' Parameters are reloaded for the new user, except when the METALTEX Empresa check is
            ' true. The time of the last keystroke is then reset, and the lock is cleared.
            Get_Par(True)
        End If
        UltimoSegundoTecleado = Now
        EstaBloqueado = False
    End Sub

    ''' <summary>
    ''' Moves the label up one pixel per step and then back down the same number of steps, so it
    ''' ends where it started. Application.DoEvents repaints between steps, and empty nested loops
    ''' set the pace.
    ''' </summary>
    Public Sub Animacion_Label(NombreLabel As String)
        ' Animating the same label twice in a row is skipped.
        If Ultimo_Label_Animado = NombreLabel Then Exit Sub
        Ultimo_Label_Animado = NombreLabel
        If Par("AVISOMOV") = "N" Then Exit Sub
        Dim MLabel As MiLabel = CType(Label(NombreLabel), MiLabel) 'Para hacer locate al boton
        Dim Bucle As Int16
        Dim I As Int16
        Dim J As Int16
        Dim Salto As Int16
        Dim Salto2 As Int16
        Dim Valta As Int16
        Dim Valtb As Int16
        Dim TamaFuente As Int16
        If Existe_Texto(NombreLabel) Then
            ' The first two characters of the field's column caption are read as a font size.
            ' Non-numeric text reads as 0.
            TamaFuente = Val(Mid(Campos.Columns(NombreLabel).Caption, 1, 2))
        Else
            TamaFuente = 0
        End If
        Valta = 1
        Valtb = 20
        J = 10000
        I = 1000
        ' A numeric AVISOMOV replaces the outer delay count of 1000. The inner count is 10000
        ' going up and half that coming down, so the return is faster.
        If IsNumeric(Par("AVISOMOV")) Then I = Par("AVISOMOV")
        ' With a font size set, the loop runs from 1 to 40 in steps of 5, which is 8 pixel moves
        ' each way instead of 20.
        If TamaFuente <> 0 Then
            Valtb = 40
            Valta = 5
        End If
        For Bucle = 1 To Valtb Step Valta
            MLabel.Location = New Point(MLabel.Location.X, MLabel.Location.Y - 1)
            Application.DoEvents
            For Salto = 1 To I
                For Salto2 = 1 To J
                Next Salto2
            Next Salto
        Next Bucle
        For Bucle = 1 To Valtb Step Valta
            MLabel.Location = New Point(MLabel.Location.X, MLabel.Location.Y + 1)
            Application.DoEvents
            For Salto = 1 To I
                For Salto2 = 1 To J / 2
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Works like Animacion_Label for a text box. The caption of the box's own column is read
    ''' without first checking that the field exists.
    ''' </summary>
    Public Sub Animacion_Texto(NombreTexto As String) ' Para animar al entrar o salir al recepciobar un scanner, o recibir por serie
        If Ultimo_Texto_Animado = NombreTexto Then Exit Sub
        Ultimo_Texto_Animado = NombreTexto
        If Par("AVISOMOV") = "N" Then Exit Sub
        Dim MTexto As MiTextbox = Texto(NombreTexto) 'Para hacer locate al boton
        Dim Bucle As Int16
        Dim I As Int16
        Dim J As Int16
        Dim Salto As Int16
        Dim Salto2 As Int16
        Dim Valta As Int16
        Dim Valtb As Int16
        Dim TamaFuente As Int16
        TamaFuente = Val(Mid(Campos.Columns(MTexto.Nombre).Caption, 1, 2)) 'Si tiene grande la letra hacemos salto mas grande y mas lento
        Valta = 1
        Valtb = 20
        J = 10000
        I = 1000
        If IsNumeric(Par("AVISOMOV")) Then I = Par("AVISOMOV")
        If TamaFuente <> 0 Then
            Valtb = 40
            Valta = 5
        End If
        For Bucle = 1 To Valtb Step Valta
            MTexto.Location = New Point(MTexto.Location.X, MTexto.Location.Y - 1)
            Application.DoEvents
            For Salto = 1 To I
                For Salto2 = 1 To J
                Next Salto2
            Next Salto
        Next Bucle
        For Bucle = 1 To Valtb Step Valta
            MTexto.Location = New Point(MTexto.Location.X, MTexto.Location.Y + 1)
            Application.DoEvents
            For Salto = 1 To I
                For Salto2 = 1 To J / 2
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Unlike the label and text-box versions, the last animated name is not checked, so the button
    ''' bounces on every call while AVISOMOV is not "N".
    ''' </summary>
    Public Sub Animacion_Boton(NombreBoton As String) ' Para animar al entrar o salir al recepciobar un scanner, o recibir por serie
        If Par("AVISOMOV") = "N" Then Exit Sub
        Dim Bucle As Int16
        Dim Salto As Int16
        Dim Salto2 As Int16
        Dim I As Int16
        I = 1000
        If IsNumeric(Par("AVISOMOV")) Then I = Par("AVISOMOV")
        Dim MBoton As MiButton = Boton(NombreBoton) 'Para hacer locate al boton
        ' Always 20 one-pixel moves up, then 20 back down with half the inner delay.
        For Bucle = 1 To 20
            MBoton.Location = New Point(MBoton.Location.X, MBoton.Location.Y - 1)
            Application.DoEvents
            For Salto = 1 To I
                For Salto2 = 1 To 10000
                Next Salto2
            Next Salto
        Next Bucle
        For Bucle = 1 To 20
            MBoton.Location = New Point(MBoton.Location.X, MBoton.Location.Y + 1)
            Application.DoEvents
            For Salto = 1 To I
                For Salto2 = 1 To 5000
                Next Salto2
            Next Salto
        Next Bucle
    End Sub
End Class
