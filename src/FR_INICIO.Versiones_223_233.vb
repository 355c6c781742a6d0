' Database upgrade steps that each raise the stored schema version by one, covering version 223 up
' to 233. Every method derives its target version from the shared MiVersion, writes an X-prefixed
' marker into VERSION.VER, shows progress in Abriendo, and runs its ALTER, UPDATE or INSERT
' statements through Sql. It then stores the new number in both MiVersion and VERSION. Because
' each target is computed from the current MiVersion, the methods must run oldest first.
' Version_225_226 also renames the counter row and parameter text that Version_224_225 creates.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    '20260710 - 233 Base 22
    Sub Version_232_233()
        ' Every method repeats this preamble. It takes the three characters after the
        ' two-character prefix of MiVersion, adds one, and pads the result back to three digits.
        ' For a MiVersion of 22232, Mid gives "232", Val_Version becomes 233, and Nueva_Version is
        ' "22233". If those characters are not numeric, Val yields 0 and the result ends in "001".
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        ' The current version is stored with an X prefix before any schema change. If the method
        ' stops before the final update, VERSION holds this marker instead of either plain version
        ' number.
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label text and wait cursor repaint before the statements below run.
        Application.DoEvents()
        ' Resume-next is switched on only when Iniciando7 is true. A failing statement, such as
        ' adding a column that already exists, is then skipped, and the method still reaches the
        ' final version update. When Iniciando7 is false, an error raised out of a call ends the
        ' method before VERSION is updated.
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "PRO ADD BCEPRO VARCHAR(40)"), "", False, True)

        ' MiVersion must change before the next upgrade method runs, because that method computes
        ' its own target from it.
        MiVersion = Nueva_Version
        ' Writing the plain new number replaces the X marker written at the start, which signals
        ' that this step finished.
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    '20260305 - 232 Base 22
    Sub Version_231_232()
        ' Adds the integer columns A01DDCTC through A20DDCTC to DDCTC. Each column has its own
        ' statement, so under resume-next one column that already exists does not block the
        ' others.
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A01DDCTC INT"), "", False, True)
        ' The remaining nineteen statements follow the same pattern, differing only in the
        ' two-digit suffix.
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A02DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A03DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A04DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A05DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A06DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A07DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A08DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A09DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A10DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A11DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A12DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A13DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A14DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A15DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A16DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A17DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A18DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A19DDCTC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "DDCTC ADD A20DDCTC INT"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    '20251211 - 231 Base 22
    Sub Version_230_231()
        ' Adds three one-character columns, IVA1CFP to IVA3CFP, to CFP.
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD IVA1CFP CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD IVA2CFP CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD IVA3CFP CHAR(1)"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    '20251112 - 230 Base 22
    Sub Version_229_230()
        ' Adds the twelve-character BDEPRO column to PRO. A later step adds BCEPRO to the same
        ' table.
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "PRO ADD BDEPRO VARCHAR(12)"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    '20251016 - 229 Base 22
    Sub Version_228_229()
        ' Adds three account columns and three decimal columns to CFP, plus the one-character
        ' TIPICLI column to CLI.
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD CUE1CFP VARCHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD CUE2CFP VARCHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD CUE3CFP VARCHAR(10)"), "", False, True)
        ' The BAI columns are declared DECIMAL with no precision or scale, so the database's
        ' default for DECIMAL applies.
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD BAI1CFP DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD BAI2CFP DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "CFP ADD BAI3CFP DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "CLI ADD TIPICLI CHAR(1)"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    '20250828 - 227 Base 22
    Sub Version_227_228()
        ' Changes only the type of existing columns, CAJDPL and CAJDPK, to DECIMAL. No columns are
        ' added.
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "DPL ALTER COLUMN CAJDPL DECIMAL"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE " & "DPK ALTER COLUMN CAJDPK DECIMAL"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    '20250603 - 226 Base 22
    Sub Version_226_227()
        ' Adds one fifteen-character column, CEDBCO, to BCO.
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "BCO ADD CEDBCO VARCHAR(15)"), "", False, True)


        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    '20250527 - 225 Base 22
    Sub Version_225_226()
        ' Renames the export invoice counter that Version_224_225 created and updates the matching
        ' parameter description.
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server

        Sql("UPDATE " & "ACU" & " SET " & "DESACU = 'SERIE-CFC-E' WHERE DESACU = 'SERIE-CFC-EXPORT' AND " & "NOT EXISTS ( SELECT * FROM ACU WHERE DESACU = 'SERIE-CFC-E' )", "", False, True)
        ' Only the description text of the EXPCONT parameter changes. Its stored value is left as
        ' it is.
        Sql("UPDATE " & "PAR" & " SET " & "NOMPAR = 'Utiliza contador SERIE-CFC-E para facturas exportación (S/N)' WHERE CODPAR = 'EXPCONT'", "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens several text columns in FAUETI and ETI and adds date columns to both tables. It then
    ''' creates an ACU counter row for export invoices and an EXPCONT parameter that defaults to
    ''' 'N'.
    ''' </summary>
    Sub Version_224_225()
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server
        Sql(Arregla_Sql("ALTER TABLE " & "FAUETI ALTER COLUMN PROFAUETI VARCHAR(25)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "FAUETI ALTER COLUMN DESFAUETI VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "FAUETI ALTER COLUMN EMAFAUETI VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "ETI ALTER COLUMN DESETI VARCHAR(50)"), "", False, True)

        ' CPOFAUETI becomes a fixed eight-character column. The next two statements add the DATE
        ' columns FECETI and FECFAUETI.
        Sql(Arregla_Sql("ALTER TABLE " & "FAUETI ALTER COLUMN CPOFAUETI CHAR(8)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "ETI ADD FECETI DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE " & "FAUETI ADD FECFAUETI DATE"), "", False, True)

        ' Searches DRNACU values from 900 to 1000 for the first one no ACU row uses, with one
        ' SELECT per value. For example, if 900 and 901 are taken but 902 is free, it inserts
        ' NUMACU 0 with DRNACU 902 and leaves the loop. If all 101 values are taken, no counter
        ' row is inserted.
        For campo As Int16 = 900 To 1000
            Dim RSx As System.Data.DataSet
            RSx = Sel("SELECT * FROM ACU WHERE DRNACU = " & campo, "", "", False, False, "", "", False)
            ' Sel returns a DataSet, and only its first table is checked. Zero rows means this
            ' DRNACU value is free.
            If RSx.Tables(0).Rows.Count = 0 Then
                ' Exit For ensures at most one counter row is created, on the lowest free value.
                Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'SERIE-CFC-EXPORT'," & campo & ")", "", False, True)
                Exit For
            End If
        Next

        ' The parameter is stored for user XTODOS with value 'N'. Version_225_226 later rewrites
        ' its NOMPAR to refer to SERIE-CFC-E.
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('EXPCONT','XTODOS','N','Utiliza contador SERIE-CFC-EXPORT para facturas exportación (S/N)')", "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the NOECRE flag to CRE and fills it, inserts the DEV4315 parameter with a default of
    ''' 'S', and widens JUSCA1 in CA1.
    ''' </summary>
    Sub Version_223_224()
        Dim Nueva_Version As String
        Dim Val_Version As Integer
        Val_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Val_Version, "000")
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        'SQL_Server

        Sql(Arregla_Sql("ALTER TABLE " & "CRE ADD NOECRE CHAR(1)"), "", False, True)
        ' This must follow the ALTER, because the column has to exist before it can be filled. It
        ' sets NOECRE to 'N' on every existing CRE row, including any value already there.
        Sql("UPDATE " & "CRE" & " SET " & "NOECRE = 'N'", "", False, True)
        ' The parameter is stored for user XTODOS with value 'S'.
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('DEV4315','XTODOS','S','Devoluciones de efectos a la 4315 (S/N)')", "", False, True)

        ' The new type of JUSCA1 is VARCHAR(20).
        Sql(Arregla_Sql("ALTER TABLE " & "CA1 ALTER COLUMN JUSCA1 VARCHAR(20)"), "", False, True)


        MiVersion = Nueva_Version
        Sql("UPDATE " & "VERSION" & " SET " & "VER" & " = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub


End Class
