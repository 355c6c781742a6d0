Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Paints the company-choice screen. The first paint builds one button per favourite company in
    ''' design units, scaled by Resolu. Later paints may log in on their own. Every paint draws a
    ''' separator line under the buttons.
    ''' </summary>
    Private Sub FR_INICIO_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim campos() As String
        Dim defec As String
        Dim BotEmp As MiButton
        Dim x As Short
        Dim y As Short
        Dim lado_x As Short
        Dim lado_y As Short
        Dim Tamano_letra As Short
        Dim Margen_Izq As Short
        Dim Sep_x As Short
        Dim Sep_y As Short
        Dim Maximo_EMPRESAS As Short
        Dim i As Short
        Dim Margen_Bot As Short
        Dim miPen As System.Drawing.Pen
        ' The buttons are created only once. Primera_Carga is cleared first, so the repaints
        ' caused by adding controls do not build them again.
        If Primera_Carga Then
            Primera_Carga = False
            defec = Config("USUARIO:")
            Me.Text = "Elección de empresa"
            Inicial = "\SOFYSDAT"

            lado_x = 140
            lado_y = 55
            Tamano_letra = 14
            x = 20
            y = 60
            Margen_Izq = 20
            MarX = 800
            MarY = 450
            ' On a narrow screen the row width and the height limit shrink to about a third, so
            ' the grid wraps and stops sooner.
            If Ancho_Pantalla < 480 Then
                x = 40
                Margen_Izq = 40
                MarX = MarX / 3
                MarY = MarY / 3
            End If
            Sep_x = 20
            Sep_y = 10

            ' Favoritos is read from index 1, so its upper bound is the number of companies. With
            ' 1 to 4 companies the buttons are larger, start lower, and start further right the
            ' fewer they are. Cases 1 to 6 override the narrow-screen margin set just above.
            Maximo_EMPRESAS = UBound(Favoritos)
            Select Case Maximo_EMPRESAS
                Case 1
                    Margen_Izq = 300
                    x = Margen_Izq
                    y = 200
                    lado_x = 150
                    lado_y = 80
                    Tamano_letra = 20
                Case 2
                    Margen_Izq = 230
                    x = Margen_Izq
                    y = 200
                    lado_x = 150
                    lado_y = 80
                    Tamano_letra = 20
                Case 3
                    Margen_Izq = 140
                    x = Margen_Izq
                    y = 200
                    lado_x = 150
                    lado_y = 80
                    Tamano_letra = 20
                Case 4
                    Margen_Izq = 40
                    x = Margen_Izq
                    y = 200
                    lado_x = 150
                    lado_y = 80
                    Tamano_letra = 20
                Case 5
                    Margen_Izq = 40
                    x = Margen_Izq
                    y = 150
                    lado_x = 120
                    lado_y = 50
                    Tamano_letra = 15
                Case 6
                    Margen_Izq = 20
                    MarX = 700
                    x = Margen_Izq
                    y = 150
            End Select


            ' Beyond 42 companies, outside development, buttons shrink to 70% and rows widen to
            ' 900. With a 98-wide button and a step of 118, a row holds eight buttons instead of
            ' six.
            If Maximo_EMPRESAS > 42 And Not Glo_Desarrollo Then
                lado_x = lado_x * 0.7
                lado_y = lado_y * 0.7
                MarX = 900
            End If

            For i = 1 To Maximo_EMPRESAS

                BotEmp = New MiButton
                BotEmp.Name = "Empresa_" & CStr(i)

                BotEmp.Location = New Point(Resolu(CStr(x), "X", PantaOriginalX, PantaOriginalY, "BOTLOCATION"), Resolu(CStr(y), "Y", PantaOriginalX, PantaOriginalY, "BOTLOCATION"))
                BotEmp.Size = New Size(Resolu(CStr(lado_x), "X", PantaOriginalX, PantaOriginalY, "BOTSIZE"), Resolu(CStr(lado_y), "Y", PantaOriginalX, PantaOriginalY, "BOTSIZE"))
                ' The wrap test runs after the next x is computed. With defaults the step is 160:
                ' buttons sit at x 20, 180, 340, 500, 660 and 820. The next x, 980, exceeds 820
                ' (MarX plus the margin), so six buttons fill a row.
                x = x + lado_x + Sep_x
                If x > MarX + Margen_Izq Then
                    x = Margen_Izq
                    y = y + lado_y + Sep_y
                End If

                ' A favourite with one field uses it for the caption, tooltip and Acc. With two or
                ' more fields, the first is the caption and the second is the tooltip and Acc,
                ' which Boton_Click passes on.
                campos = Get_Campos(Favoritos(i))
                Dim emp As String = ""
                If UBound(campos) = 1 Then
                    ToolTip1.SetToolTip(BotEmp, campos(1))
                    emp = campos(1)
                    BotEmp.Acc = campos(1)
                Else
                    ToolTip1.SetToolTip(BotEmp, campos(2))
                    emp = campos(1)
                    BotEmp.Acc = campos(2)
                End If
                BotEmp.Text = emp
                BotEmp.BackColor = Color.LightGreen
                BotEmp.ForeColor = Color.Black
                BotEmp.Font = New System.Drawing.Font("COURIER NEW", Tamano_letra, FontStyle.Bold)
                Me.Controls.Add(BotEmp)

                AddHandler BotEmp.Click, AddressOf Boton_Click

                ' The first button is kept so that automatic logins can click it.
                If i = 1 Then Boton1 = BotEmp
                ' The button just added keeps its earlier row, and the loop stops once a wrap
                ' pushes y past MarY. With defaults, rows fall at y 60, 125 … 450, and the wrap to
                ' 515 ends the loop. That gives 7 rows of 6, or 42 buttons, and later favourites
                ' get none.
                If y > MarY Then Exit For
            Next

            No_Enter = True
            USUARIO.Focus()

        Else
            ' On later paints, an empty user name is filled from the "USUARIO:" configuration
            ' entry. Its first comma field, without the prefix, is the user and its second is the
            ' password. The first company is then opened.
            If Nada(USUARIO.Text, False) Then
                defec = Config("USUARIO:")
                If Not Nada(defec, False) Then

                    If USUARIO.Text = "" Then
                        campos = Get_Campos_Coma(defec)
                        USUARIO.Text = Replace(campos(1), "USUARIO:", "")
                        PASSWORD.Text = campos(2)
                        Boton1.PerformClick()
                    End If
                End If
            End If
        End If


        ' This also runs on the first paint. When the main user, password and company globals are
        ' all set, it logs in with them through the first button.
        If Nada(USUARIO.Text, False) Then

            If Glo_MainEmpresa <> "" And Glo_MainUsuario <> "" And Glo_MainPassword <> "" Then
                USUARIO.Text = Glo_MainUsuario
                PASSWORD.Text = Glo_MainPassword
                Boton1.PerformClick()
            End If
        End If

        Margen_Bot = 60
        miPen = New System.Drawing.Pen(System.Drawing.Color.Black, 3)
        ' The line spans the screen width at MarY plus 60 design units, scaled like the buttons.
        ' For defaults that is y 510, just under the last row.
        Using g As System.Drawing.Graphics = CreateGraphics()
            g.DrawLine(miPen, Resolu(CStr(0), "X", PantaOriginalX, PantaOriginalY, "DRAWLINE"), Resolu(CStr(MarY + Margen_Bot), "Y", PantaOriginalX, PantaOriginalY, "DRAWLINE"), Resolu(CStr(Ancho_Pantalla), "X", PantaOriginalX, PantaOriginalY, "DRAWLINE"), Resolu(CStr(MarY + Margen_Bot), "Y", PantaOriginalX, PantaOriginalY, "DRAWLINE"))
        End Using
        miPen.Dispose()
    End Sub

    Private Sub Boton_Click(ByVal sender As Object, ByVal e As System.EventArgs)


        ' Iniciando lets only the first click start a login; later clicks are ignored. An empty
        ' user becomes ADMIN, and ADMIN with no password gets ADMIN.
        If Iniciando Then Exit Sub
        If Nada(USUARIO.Text, False) Then USUARIO.Text = "ADMIN"
        If Nada(PASSWORD.Text, False) And USUARIO.Text = "ADMIN" Then PASSWORD.Text = "ADMIN"
        Iniciando = True
        sender.BACKCOLOR = Color.GreenYellow
        ' Late binding reads the MiButton's BackColor and Acc, so the sender must be one of the
        ' buttons built in the paint handler.
        Path_Completo_Ok(sender.ACC)
    End Sub

    Private Sub Buscar()

        ' The dialog lists BRALETRO*.TXT files. It starts in the development share, in a local
        ' share when C:\MYPUESTO exists, or otherwise under AppDrive plus Inicial.
        BuscaEmpresa.Filter = "Datos Jalmera|BRALETRO*.TXT"
        If Glo_Desarrollo Then
            BuscaEmpresa.InitialDirectory = "Z:\COMPARTIDO_VIRTUAL\SOFYSDAT"
        Else
            If Existe_dir("C:\MYPUESTO", False) Then
                BuscaEmpresa.InitialDirectory = "C:\COMPARTIDO_VIRTUAL\SOFYSDAT"
            Else
                BuscaEmpresa.InitialDirectory = AppDrive & Inicial
            End If
        End If

        BuscaEmpresa.ShowDialog()
        ' The login that FileOk makes closes the form while the dialog still keeps it disabled, and
        ' Mono ignores the Close of a disabled form: it closes once the dialog is gone.
        If Not Conexión_erronea Then Me.Close()
    End Sub

    Private Sub Empresa_FileOk(ByVal sender As Object, ByVal e As CancelEventArgs) Handles BuscaEmpresa.FileOk
        Dim Paht As String = ""
        Dim Nomb As String = ""
        Dim i As Integer
        Dim bar As Integer = 0
        ' The dialog may give the path with "/" (as under Mono); the folders are cut at "\", and a
        ' leading "/" stays, so the folder keeps the AppDrive spelling that CONFIG.TXT lists.
        Dim Fichero As String = Mid(BuscaEmpresa.FileName, 1, 1) & Replace(Mid(BuscaEmpresa.FileName, 2), "/", "\")
        ' This walks the path backwards. The file name is dropped, the last folder goes to Paht,
        ' and everything before it goes to Nomb, each with its closing backslash. For example,
        ' C:\SOFYSDAT\EMP1\BRALETRO.TXT gives Paht "EMP1\" and Nomb "C:\SOFYSDAT\".
        For i = Len(Fichero) To 1 Step -1
            If Mid(Fichero, i, 1) = "\" Then bar = bar + 1
            If bar = 1 Then Paht = Mid(Fichero, i, 1) & Paht
            If bar >= 2 Then Nomb = Mid(Fichero, i, 1) & Nomb
        Next
        Application.DoEvents()
        Empresa_Ok(Paht, Nomb)
    End Sub

    Private Sub Cambia_Password()
        ' CAMPASUSU is the number of days a password lasts, and FULPASUSU is its last change. With
        ' no user row, or zero or fewer days, the password never expires.
        Dim strSql As String = "SELECT CAMPASUSU, FULPASUSU FROM USU WHERE CODUSU = '" & Replace(Glo_Usu, "'", "''") & "'"
        Dim DTS As DataSet
        DTS = Sel(strSql, "", "", False, False, "", "", False)
        If DTS.Tables(0).Rows.Count = 0 Then Exit Sub
        If Valor(DTS.Tables(0).Rows(0)("CAMPASUSU")) <= 0 Then Exit Sub

        Dim Caduca As Boolean = False
        If IsDate(DTS.Tables(0).Rows(0)("FULPASUSU")) Then
            ' With 90 days allowed, a change 100 days ago has expired, and one exactly 90 days ago
            ' has not. A FULPASUSU that is not a date always counts as expired.
            If DateDiff(DateInterval.Day, CDate(DTS.Tables(0).Rows(0)("FULPASUSU")), Date.Today) > DTS.Tables(0).Rows(0)("CAMPASUSU") Then Caduca = True
        Else
            Caduca = True
        End If
        If Not Caduca Then Exit Sub

        MsgBox("AVISO: Su password actual ha caducado. Debe usar un password nuevo diferente al actual.", MsgBoxStyle.Critical)
        Dim pass1 As String
        Dim pass2 As String
        Do
            pass1 = InputBox("Nuevo password usuario " & Glo_Usu, "Password para " & Glo_Usu, "")
            ' The loop ends only on a valid, confirmed password. An empty answer, as from Cancel,
            ' is too short, so the loop asks again.
            If Len(pass1) > 8 Then
                MsgBox("Password demasiado largo. Máximo 8 carácteres")
                Continue Do
            End If

            If Len(pass1) < 4 Then
                MsgBox("Password demasiado corto. Mínimo 4 carácteres")
                Continue Do
            End If

            ' A row matching both the user and the new password means it equals the current one.
            Dim DTSPas As DataSet = Sel_Parametros("SELECT CODUSU FROM USU WHERE CODUSU = @P0 AND PASUSU = @P1", Glo_Usu, pass1)
            If DTSPas.Tables(0).Rows.Count > 0 Then
                MsgBox("El password nuevo debe ser diferente al actual")
                Continue Do
            End If

            pass2 = InputBox("Repita password usuario " & Glo_Usu, "Repita password para " & Glo_Usu, "")
            If pass1 = pass2 Then Exit Do
            MsgBox("Passwords no coinciden. Repita la operación")
        Loop Until False

        ' Quotes are doubled inside the literals. Setting FULPASUSU to today restarts the expiry
        ' count.
        strSql = "UPDATE USU SET PASUSU = '" & Replace(pass1, "'", "''") & "', FULPASUSU = '" & mk_fec(Date.Today) & "' WHERE CODUSU = '" & Replace(Glo_Usu, "'", "''") & "' AND PASUSU <> '" & Replace(pass1, "'", "''") & "'"
        Sql(strSql, "", False, True)
        MsgBox("Password cambiado. Utilice el nuevo password para acceder la próxima vez")

    End Sub

End Class
