Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient

' Module Comun_Publico: logging (the debug log, the report file, the user control log CTR and the
' program's log CTS), e-mail, sounds and help.
Partial Module Comun_Publico

    ''' <summary>The debug log: with Depura_Fic (or Siempre) the line goes to DEPURA.TXT in the
    ''' program folder, with Depura_Men it is shown.</summary>
    Public Sub Depura(ByVal Mensaje As String, Optional ByVal Siempre As Boolean = False)
        If Depura_Fic Or Siempre Then
            Try
                File.AppendAllText(WsofysPath & "\DEPURA.TXT", Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & " " & Glo_Usu & " " & Mensaje & vbCrLf)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End If
        If Depura_Men Then MsgBox(Mensaje, MsgBoxStyle.Information, "Depuración")
    End Sub

    ''' <summary>Writes a line to the report INFORME.TXT of the program folder, which the caller then
    ''' shows; Nuevo starts the report again, Con_Hora puts the time before the line.</summary>
    Public Sub Informe(ByVal Texto As String, ByVal Nuevo As Boolean, ByVal Con_Hora As Boolean)
        Dim Linea As String = If(Con_Hora, Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "  ", "") & Texto & vbCrLf
        Try
            If Nuevo Then
                File.WriteAllText(WsofysPath & "\INFORME.TXT", Linea)
            Else
                File.AppendAllText(WsofysPath & "\INFORME.TXT", Linea)
            End If
        Catch ex As IOException
            Depura("Informe: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>The user control log (Par CTR=S sets Control): a row of table CTR with the user,
    ''' the time and the text of what the user did.</summary>
    Public Sub Controla(ByVal Texto As String)
        If Not Control Or Not SqlServer Then Exit Sub
        Try
            Ejecuta("INSERT INTO CTR (CODCTR, USUCTR, HORCTR, TXTCTR) SELECT ISNULL(MAX(CODCTR), 0) + 1, @P0, @P1, @P2 FROM CTR",
                    Left(Glo_Usu, 8), Format(Date.Now, "dd/MM/yyyy HH:mm:ss"), Left(Texto, 250))
        Catch ex As Exception
            Depura("Controla: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>The program's own log: a row of table CTS with its kind (ACCCTS: TIEMPOS, ERROR
    ''' BALANZA, RECALC-EXIS ...), the user, the time and the text; the reminders at login read it.</summary>
    Public Sub Controla_Braletro(ByVal Texto As String, Optional ByVal Tipo As String = "")
        If Not SqlServer Then Exit Sub
        Try
            Ejecuta("INSERT INTO CTS (CODCTS, ACCCTS, USUCTS, HORCTS, TXTCTS) SELECT ISNULL(MAX(CODCTS), 0) + 1, @P0, @P1, @P2, @P3 FROM CTS",
                    Left(Tipo, 15), Left(Glo_Usu, 8), Format(Date.Now, "dd/MM/yyyy HH:mm:ss"), Left(Texto, 250))
        Catch ex As Exception
            Depura("Controla_Braletro: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>Sends an e-mail through the SMTP server Servidor ("host" or "host:port"). #NL# in
    ''' the body is a line break; Adjuntos lists files separated by ";"; Html "S" sends the body as
    ''' HTML; Nombre is the sender's display name; Usuario and Password log into the server when
    ''' given. Returns whether the server took it.</summary>
    Public Function Enviar_Email(ByVal Para As String, ByVal Asunto As String, ByVal Cuerpo As String, ByVal De As String, ByVal Servidor As String,
                                 ByVal Adjuntos As String, ByVal Html As String, ByVal Nombre As String, ByVal Usuario As String, ByVal Password As String) As Boolean
        Try
            Using Mensaje As New MailMessage()
                Mensaje.From = New MailAddress(De, Nombre)
                For Each Destino As String In Split(Replace(Para, ",", ";"), ";")
                    If Trim(Destino) <> "" Then Mensaje.To.Add(Trim(Destino))
                Next
                Mensaje.Subject = Asunto
                Mensaje.IsBodyHtml = UCase(Html) = "S"
                Mensaje.Body = Replace(Cuerpo, "#NL#", If(Mensaje.IsBodyHtml, "<br>", vbCrLf))
                For Each Fichero As String In Split(Adjuntos, ";")
                    If Trim(Fichero) <> "" Then Mensaje.Attachments.Add(New Attachment(Trim(Fichero)))
                Next
                Dim Puerto As Integer = 25
                Dim P As Integer = InStr(Servidor, ":")
                If P > 0 Then
                    Puerto = CInt(Valor(Mid(Servidor, P + 1)))
                    Servidor = Left(Servidor, P - 1)
                End If
                Using Cliente As New SmtpClient(Servidor, Puerto)
                    If Usuario <> "" Then Cliente.Credentials = New Net.NetworkCredential(Usuario, Password)
                    Cliente.Send(Mensaje)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Depura("Enviar_Email a " & Para & ": " & ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>Plays the sound file Fichero of the program folder, or beeps when it is missing.</summary>
    Public Sub MiBeep(ByVal Frecuencia As Integer, ByVal Duracion As Integer, ByVal Fichero As String)
        Try
            If Fichero <> "" AndAlso File.Exists(WsofysPath & "\" & Fichero) Then
                Using Sonido As New Media.SoundPlayer(WsofysPath & "\" & Fichero)
                    Sonido.Play()
                End Using
            Else
                Beep()
            End If
        Catch ex As Exception
            Beep()
        End Try
    End Sub

    ''' <summary>Opens the help that a screen's help button names: a web address, or a file of the
    ''' downloaded help (ZACT7\AYUDA-7).</summary>
    Public Sub Ayuda(ByVal Accion As String)
        Dim Destino As String = Trim(Quita_Parentesis(Accion))
        If Destino = "" Then Exit Sub
        If Not LCase(Destino).StartsWith("http") Then
            Destino = Glo_PathSinEmp & "ZACT7\AYUDA-7\" & Destino
            If Not File.Exists(Destino) Then
                MsgBox("No existe la ayuda " & Destino)
                Exit Sub
            End If
        End If
        Try
            Process.Start(Destino)
        Catch ex As Exception
            MsgBox("No se pudo abrir la ayuda " & Destino)
        End Try
    End Sub

End Module
