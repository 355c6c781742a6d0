' Handles the login form's "create connection" action and an on-screen keypad for typing the user
' and password. CreaConn_Click asks for a company folder and validates it. It then proposes a
' pipe-separated connection line, writes it to SOFYSSQL.TXT in a newly created folder and
' registers the folder in CONFIG.TXT. The keypad handlers share Ultimo_Texto, set by the GotFocus
' handlers of USUARIO and PASSWORD, to choose which box receives digits, letter cycling, deletions
' and cursor moves. Busca_Car supplies the next or previous character in an A–Z then 0–9 cycle.
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Data.Common
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Security.Cryptography


Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Private Sub CreaConn_Click(sender As Object, e As EventArgs) Handles CreaConn.Click
        ' Servidor_Virtual is set only after the access key is accepted, and it decides which
        ' default connection line is proposed.
        Dim NomServidor, Nombre_Ficheros, Contenido_Ficheros As String, Servidor_Virtual As Boolean = False


        NomServidor = InputBox("Nueva conexión a servidor SQL :" & Environment.MachineName, "CREAR CONEXIÓN", AppDrive & "\SOFYSDAT\DEMO")
        ' Upper-casing here lets the later InStr checks for VIRTUAL and C0000000 match however the
        ' user typed them.
        NomServidor = UCase(NomServidor)
        If InStr(NomServidor, "CALVALIA") > 0 Then
            ' Any name containing CALVALIA is mapped to the C0000000 folder, which gets the client
            ' connection, the CONFIGCLI line and the TARIFA CALVALIA entry below.
            NomServidor = "C:\SOFYSDAT\C0000000"
        End If
        If InStr(NomServidor, "VIRTUAL") > 0 Then
            If InputBox("CLAVE DE ACCESO AL SERVIDOR VIRTUAL", "CLAVE ACCESO SERVIDOR VIRTUAL") <> "<VIRTUAL_SERVER_KEY>" Then
                MsgBox("Clave errónea")
                Exit Sub
            End If
            Servidor_Virtual = True
            ' The longer forms are removed first so the separator goes too, e.g.
            ' "C:\SOFYSDAT\VIRTUAL-ACME" becomes "C:\SOFYSDAT\ACME" rather than
            ' "C:\SOFYSDAT\-ACME".
            NomServidor = Replace(NomServidor, "VIRTUAL ", "")
            NomServidor = Replace(NomServidor, "VIRTUAL-", "")
            NomServidor = Replace(NomServidor, "VIRTUAL", "")
        End If
        ' Each of these checks aborts before anything is written: an empty name, a failed
        ' Arj_Compatible, an existing folder, or a last path segment shorter than 4 characters.
        If Nada(NomServidor, False) Then Exit Sub
        If Not (Arj_Compatible(NomServidor)) Then
            Exit Sub
        End If
        If Existe_dir(NomServidor, False) Then
            MsgBox("AVISO: EMPRESA YA EXISTENTE. CARPETA " & NomServidor)
            Exit Sub
        End If
        If Len(Nombre_Fichero(NomServidor)) <= 3 Then
            MsgBox("La empresa tiene que tener al menos 4 carácteres")
            Exit Sub
        End If
        ' Glo_Unidad keeps the drive and colon when the path starts like "D:\", giving "D:".
        ' Otherwise it is left empty.
        If Mid(NomServidor, 2, 2) = ":\" Then
            Glo_Unidad = UCase(Mid(NomServidor, 1, 2))
        Else
            Glo_Unidad = ""
        End If

        Nombre_Ficheros = Nombre_Fichero(NomServidor)
        If InStr("SQLEXPRESS", UCase(Nombre_Ficheros)) > 0 Then
            MsgBox("Nombre " & Nombre_Ficheros & " incorrecto")
            Exit Sub
        End If
        ' The line's fields are engine, server, catalog, user and password. The catalog is the
        ' folder's last segment, e.g. "C:\SOFYSDAT\ACME" gives catalog ACME. The folder and name
        ' checks below can replace the whole line.
        If Servidor_Virtual Then
            Contenido_Ficheros = "SQLSERVER|virtualserver.example\sqlexpress,1433|" & Nombre_Ficheros & "|sa|" & Mod_Catalogo_Usuario_Password(Nombre_Ficheros, "<SA_PASSWORD>")
        Else
            Contenido_Ficheros = "SQLSERVER|SERVIDOR|" & Nombre_Ficheros & "|sa|password"
        End If
        If InStr(NomServidor, "C0000000") > 0 Then
            Contenido_Ficheros = "SQLSERVER|clientserver.example,1433|C0000000|userC0000000|##<ENCODED_PASSWORD>"
        End If
        If Nombre_Ficheros = "DEMO113" Then
            Contenido_Ficheros = "SQLSERVER|virtualserver.example\sqlexpress,1433|DEMO113|userdemo113|##<ENCODED_PASSWORD>"
        End If


        ' The user may edit the proposal. Blanking it offers a second default, and blanking that
        ' one cancels while no folder exists yet.
        Contenido_Ficheros = InputBox("Datos conexión:", "Conexión SqlServer", Contenido_Ficheros)
        If Contenido_Ficheros = "" Then
            Contenido_Ficheros = "SQLSERVER|virtualserver.example\sqlexpress2017,1460|DEMOS|userdemos|##<ENCODED_PASSWORD>"
            Contenido_Ficheros = InputBox("Datos conexión:", "Conexión SqlServer", Contenido_Ficheros)
            If Contenido_Ficheros = "" Then Exit Sub
        End If

        ' The folder is only created after every prompt has been answered, so any earlier cancel
        ' leaves the disk untouched.
        MkDir(NomServidor)

        If Not (Existe_dir(NomServidor, False)) Then
            MsgBox("AVISO: NO SE PUDO CREAR LA CARPETA " & NomServidor)
            Exit Sub
        End If

        ' Output mode overwrites the file. File number 1 is closed before CONFIG.TXT reuses it.
        FileOpen(1, NomServidor & "\SOFYSSQL.TXT", OpenMode.Output)

        PrintLine(1, Contenido_Ficheros)
        If InStr(NomServidor, "C0000000") > 0 Then
            PrintLine(1, "CONFIGCLI")
        End If
        FileClose(1)

        ' The folder is registered only when Config returns nothing for the upper-cased path, so
        ' running this again does not add a second entry. Each entry is appended after a blank
        ' line as "label|path".
        If Nada(Config(UCase(NomServidor)), False) Then
            FileOpen(1, WsofysPath & "\CONFIG.TXT", OpenMode.Append)
            If InStr(NomServidor, "C0000000") > 0 Then
                PrintLine(1, "")
                PrintLine(1, "TARIFA CALVALIA|" & NomServidor)
            Else
                PrintLine(1, "")
                PrintLine(1, Nombre_Fichero(NomServidor) & "|" & NomServidor)
            End If
            FileClose(1)
        End If

        MsgBox("Conexión creada. Cierre esta ventana y vuelva a entrar a la aplicación." & vbCr & vbCr)


    End Sub

    Private Sub USUARIO_GotFocus(sender As Object, e As EventArgs) Handles USUARIO.GotFocus
        ' Ultimo_Texto records which box last had focus, and every keypad handler below acts on
        ' that box.
        Ultimo_Texto = "USUARIO"
        USUARIO.SelectAll()
    End Sub

    Private Sub PASSWORD_GotFocus(sender As Object, e As EventArgs) Handles PASSWORD.GotFocus
        Ultimo_Texto = "PASSWORD"
        PASSWORD.SelectAll()
    End Sub


    ''' <summary>
    ''' Appends the sender's name with "DIG" removed, e.g. a button named DIG7 appends "7".
    ''' </summary>
    Private Sub DIGITOS_Click(sender As Object, e As EventArgs)

        If Ultimo_Texto = "USUARIO" Then
            USUARIO.Text = USUARIO.Text & Replace(sender.name, "DIG", "")
        End If
        If Ultimo_Texto = "PASSWORD" Then
            PASSWORD.Text = PASSWORD.Text & Replace(sender.name, "DIG", "")
        End If

    End Sub

    Private Sub BORDIG_Click(sender As Object, e As EventArgs) Handles BORDIG.Click


        If Ultimo_Texto = "USUARIO" Then
            USUARIO.Text = ""
        End If
        If Ultimo_Texto = "PASSWORD" Then
            PASSWORD.Text = ""
        End If

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' A parameter value of "N" blocks access before the key is even asked for.
        If Par("BRALETRO-ACT") = "N" Then
            MsgBox("No dispone de mantenimiento para actualizarse esta versión. Utilice una versión anterior")
            Exit Sub
        End If
        If InputBox("CLAVE DE ACCESO A CONFIGCLI", "CLAVE") = "<CONFIGCLI_ACCESS_KEY>" Then
            Usa_CONFIGCLI_ServidorVirtual()
            USUARIO.Focus()
        End If


    End Sub

    Private Sub VerPassword_CheckedChanged(sender As Object, e As EventArgs) Handles VerPassword.CheckedChanged
        If sender.checked Then
            PASSWORD.PasswordChar = ""
        Else
            PASSWORD.PasswordChar = "*"
        End If

    End Sub

    Private Sub AZArriba_Click(sender As Object, e As EventArgs) Handles AZArriba.Click


        Dim PosText As Integer, Texto As String, Tex As TextBox
        If Ultimo_Texto = "PASSWORD" Then
            Tex = PASSWORD
        Else
            Tex = USUARIO
        End If
        ' A caret at 0 is treated as the end, so the last character is changed. Because Mid is
        ' 1-based, PosText picks the character just before the caret.
        PosText = Tex.SelectionStart
        If PosText = 0 Then PosText = Len(Tex.Text)

        Texto = Tex.Text
        If Texto = "" Then
            Texto = "A"
            PosText = 1
        Else
            ' Example: "AB" with the caret at 2 gives "A" & Busca_Car("B", 1), so "AC", and the
            ' caret stays at 2.
            Texto = Mid(Texto, 1, PosText - 1) & Busca_Car(Mid(Texto, PosText, 1), 1) & Mid(Texto, PosText + 1)
        End If
        Tex.Text = Texto
        Tex.SelectionStart = PosText

    End Sub


    Private Sub AZAbajo_Click(sender As Object, e As EventArgs) Handles AZAbajo.Click
        Dim PosText As Integer, Texto As String, Tex As TextBox
        If Ultimo_Texto = "PASSWORD" Then
            Tex = PASSWORD
        Else
            Tex = USUARIO
        End If
        PosText = Tex.SelectionStart
        ' Same rule as AZArriba, stepping backwards, e.g. "AB" with the caret at 2 becomes "AA".
        ' An empty box starts at "Z".
        If PosText = 0 Then PosText = Len(Tex.Text)

        Texto = Tex.Text
        If Texto = "" Then
            Texto = "Z"
            PosText = 1
        Else
            Texto = Mid(Texto, 1, PosText - 1) & Busca_Car(Mid(Texto, PosText, 1), -1) & Mid(Texto, PosText + 1)
        End If
        Tex.Text = Texto
        Tex.SelectionStart = PosText



    End Sub

    Private Sub AZBorra_Click(sender As Object, e As EventArgs) Handles AZBorra.Click
        Dim PosText As Integer, Texto As String, Tex As TextBox
        If Ultimo_Texto = "PASSWORD" Then
            Tex = PASSWORD
        Else
            Tex = USUARIO
        End If
        PosText = Tex.SelectionStart
        If PosText = 0 Then PosText = Len(Tex.Text)

        Texto = Tex.Text
        If Texto = "" Then
        Else
            ' Removes the character before the caret, e.g. "ABC" with the caret at 3 becomes "AB".
            Texto = Mid(Texto, 1, PosText - 1) & Mid(Texto, PosText + 1)
        End If
        Tex.Text = Texto
        Tex.SelectionStart = PosText


    End Sub

    Private Sub AZDerecha_Click(sender As Object, e As EventArgs) Handles AZDerecha.Click
        Dim Tex As TextBox
        If Ultimo_Texto = "PASSWORD" Then
            Tex = PASSWORD
        Else
            Tex = USUARIO
        End If

        If Tex.Text <> "" Then
            ' Repeats the last character, e.g. "AB" becomes "ABB". The caret then moves to the
            ' end, so the up and down buttons act on the new copy.
            Tex.Text = Tex.Text & Mid(Tex.Text, Len(Tex.Text), 1)
        Else
            Tex.Text = Tex.Text & "A"
        End If
        Tex.SelectionStart = Len(Tex.Text)
    End Sub

    Private Sub AZIzquierda_Click(sender As Object, e As EventArgs) Handles AZIzquierda.Click


        Dim Tex As TextBox
        If Ultimo_Texto = "PASSWORD" Then
            Tex = PASSWORD
        Else
            Tex = USUARIO
        End If
        ' Stops at 0. At that position the other buttons treat the caret as being at the end of
        ' the text.
        If Tex.SelectionStart > 0 Then
            Tex.SelectionStart = Tex.SelectionStart - 1
        End If

    End Sub

    Private Function Busca_Car(Car As String, Direcc As Integer) As String
        Dim Caracter As String
        Caracter = UCase(Car)
        ' The four wraps join A–Z and 0–9 into one ring: "Z" up gives "0", "9" up gives "A", "A"
        ' down gives "9" and "0" down gives "Z". Any other character steps by its character code,
        ' e.g. "C" down gives "B", and the result is upper-cased.
        If Caracter = "Z" And Direcc = 1 Then
            Caracter = "0"
        ElseIf Caracter = "A" And Direcc = -1 Then
            Caracter = "9"
        ElseIf Caracter = "9" And Direcc = 1 Then
            Caracter = "A"
        ElseIf Caracter = "0" And Direcc = -1 Then
            Caracter = "Z"
        Else
            Caracter = UCase(Chr(Asc(Car) + Direcc))
        End If
        Return Caracter

    End Function


End Class
