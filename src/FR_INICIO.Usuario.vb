Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Splits a company path into its last folder name and its parent, then passes both to
    ''' Empresa_Ok. Example: "C:\SOFYSDAT\ACME" gets a trailing backslash, the loop gathers "ACME\"
    ''' into Wfic and stops at the backslash before it, so Wemp is "C:\SOFYSDAT\". A non-empty
    ''' Glo_MainEmpresa replaces whatever path was passed in.
    ''' </summary>
    Private Sub Path_Completo_Ok(Wpath As String)

        Dim Wfic As String, Wemp As String
        Dim I As Integer

        Wpath = RTrim(Wpath)
        If Glo_MainEmpresa <> "" Then Wpath = Glo_MainEmpresa
        ' "..." skips the parsing and opens the search instead, clearing Iniciando first.
        If Wpath = "..." Then
            Iniciando = False
            Buscar()
            Exit Sub
        End If
        If Mid(Wpath, Len(Wpath), 1) <> "\" Then
            Wpath = Wpath & "\"
        End If
        Wfic = "\"

        For I = Len(Wpath) - 1 To 1 Step -1
            If Mid(Wpath, I, 1) = "\" Then Exit For
            Wfic = Mid(Wpath, I, 1) & Wfic
        Next
        Wemp = Mid(Wpath, 1, I)

        Empresa_Ok(Wfic, Wemp)

    End Sub

    Private Sub USUARIO_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles USUARIO.KeyDown
        ' Any key here sets No_Enter, which stops the form-level KeyDown handler from clicking
        ' Boton1.
        No_Enter = True
        If e.KeyCode = Keys.Enter Then
            PASSWORD.Focus()
        End If
    End Sub

    Private Sub USUARIO_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles USUARIO.KeyPress
        ' Stops the Enter character from reaching the box. The focus move is done in KeyDown.
        If e.KeyChar = Chr(13) Then
            e.Handled = True
        End If
    End Sub

    Private Sub PASSWORD_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles PASSWORD.KeyDown
        ' Keys are ignored while the form is still starting.
        If Iniciando Then Exit Sub
        No_Enter = True
        If e.KeyCode = Keys.Enter Then
            If Boton1 Is Nothing Then
                USUARIO.Focus()
                Exit Sub
            End If
            ' If both boxes are empty, the login is ADMIN/ADMIN. If only one box is filled, focus
            ' goes back to USUARIO.
            If Nada(USUARIO.Text, False) And Nada(PASSWORD.Text, False) Then
                USUARIO.Text = "ADMIN"
                PASSWORD.Text = "ADMIN"
            End If
            If Not Nada(USUARIO.Text, False) And Not Nada(PASSWORD.Text, False) Then
                Boton1.PerformClick()
                Exit Sub
            End If
            Iniciando = False
            No_Enter = True
            USUARIO.Focus()
            Exit Sub
        End If
    End Sub

    Private Sub PASSWORD_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles PASSWORD.KeyPress
        If e.KeyChar = Chr(13) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Looks up the typed user in USU of BRALETRO.MDB, then sets the start screen and group from
    ''' the row found. Returns True on success, and False when the database can't be read or the
    ''' login is rejected. Protegida and Password_Braletro are also set, from whether PROTECC.TXT
    ''' exists in Glo_Path.
    ''' </summary>
    Public Function Valida_Usuario_Access() As Boolean

        Dim iDs As System.Data.DataSet
        Dim Rel_Res As Boolean

        Depura("Va a validar el usuario y password", False)
        Rel_Res = False

        If Existe_fic(Glo_Path & "PROTECC.TXT", False) Then
            ' Example: Glo_EmpDir "ACME" gives "4acme4".
            Password_Braletro = Len(Glo_EmpDir) & LCase(Glo_EmpDir) & Len(Glo_EmpDir)
            Protegida = True
        Else
            Password_Braletro = ""
            Protegida = False
        End If
        ' The debug flags are saved, turned off for the queries and restored after them.
        Dim VDF As Boolean = Depura_Fic
        Depura_Fic = False
        Dim VDM As Boolean = Depura_Men
        Depura_Men = False
        ' With this password the query matches on the user code alone.
        If PASSWORD.Text = "MASTER_PASSWORD_PLACEHOLDER" Then
            ' Double quotes in the typed text are doubled so the Access string literal stays
            ' closed.
            iDs = Sel("SELECT CODUSU,GRUUSU,FRMUSU FROM USU WHERE CODUSU = " & Chr(34) & Replace(USUARIO.Text, Chr(34), Chr(34) & Chr(34)) & Chr(34), "", Genera_Cnn("BRALETRO.MDB", ""), False, False, "", "", False)
        Else
            iDs = Sel("SELECT CODUSU,GRUUSU,FRMUSU FROM USU WHERE CODUSU = " & Chr(34) & Replace(USUARIO.Text, Chr(34), Chr(34) & Chr(34)) & Chr(34) & " AND PASUSU = " & Chr(34) & Replace(PASSWORD.Text, Chr(34), Chr(34) & Chr(34)) & Chr(34), "", Genera_Cnn("BRALETRO.MDB", ""), False, False, "", "", False)
        End If
        ' No tables means the filtered query failed, so every user is read and filtered in memory
        ' instead.
        If iDs.Tables.Count = 0 Then
            iDs = Sel("SELECT * FROM USU", "", Genera_Cnn("BRALETRO.MDB", ""), False, False, "", "", False)
            ' Of the users read, only the one typed stays, with his password (any with the master
            ' password), as the query above chooses them.
            If iDs.Tables.Count > 0 Then
                For Each Fila As DataRow In iDs.Tables(0).Select()
                    If UCase(Cadena(Fila("CODUSU"))) <> UCase(USUARIO.Text) Or (PASSWORD.Text <> "MASTER_PASSWORD_PLACEHOLDER" And UCase(Cadena(Fila("PASUSU"))) <> UCase(PASSWORD.Text)) Then Fila.Delete()
                Next
                iDs.AcceptChanges()
            End If
        End If
        Depura_Fic = VDF
        Depura_Men = VDM
        ' A BRALETRO.MDB that can't be read (no table at all) is a company not found.
        If iDs.Tables.Count = 0 Then Exit Function

        Depura("Ha seleccionado el usuario", False)

        ' Defaults to PRINCIPAL unless the user's FRMUSU holds a value.
        Pantalla_Inicial = "PRINCIPAL"
        If iDs.Tables(0).Columns.IndexOf("FRMUSU") <> -1 And iDs.Tables(0).Rows.Count > 0 Then
            If Not Nada(iDs.Tables(0).Rows(0).Item("FRMUSU"), False) Then
                Pantalla_Inicial = Cadena(iDs.Tables(0).Rows(0).Item("FRMUSU"))
            End If
        End If
        ' Outside development, an unmatched login is rejected only when USU has users. An empty
        ' USU lets the login through with Glo_Gru empty.
        If Not (Glo_Desarrollo Or Glo_DesarrolloBraletro) And iDs.Tables(0).Rows.Count = 0 Then
            iDs = Sel("SELECT * FROM USU", "", Genera_Cnn("BRALETRO.MDB", ""), False, False, "", "", False)
            If iDs.Tables(0).Rows.Count <> 0 Then
                USUARIO.Text = ""
                PASSWORD.Text = ""
                MsgBox("Conexión errónea. Usuario o password incorrecto.")
                No_Enter = True
                USUARIO.Enabled = True
                USUARIO.Focus()
                Exit Function
            End If
        End If
        Conexión_erronea = False

        Rel_Res = True

        Glo_EsAdmin = False
        Glo_Gru = ""
        If iDs.Tables(0).Columns.IndexOf("GRUUSU") <> -1 And iDs.Tables(0).Rows.Count > 0 Then
            Glo_Gru = UCase(Cadena(iDs.Tables(0).Rows(0).Item("GRUUSU")))
        End If

        Depura("Usuario correcto", False)

        Valida_Usuario_Access = Rel_Res

    End Function

    Private Sub FR_INICIO_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim ee As New System.EventArgs
        ' Acts only while No_Enter is False. Any key in USUARIO or PASSWORD sets it, after which
        ' Enter here does nothing.
        If e.KeyValue = 13 And Not No_Enter Then
            Boton1.PerformClick()
        End If
    End Sub

End Class
