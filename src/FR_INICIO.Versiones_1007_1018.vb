' Runs database schema upgrade steps, each moving the stored version forward by one level. Every
' step follows the same sequence: it derives the next version string from MiVersion, writes the
' current version to the VERSION table with an 'X' prefix, runs its own ALTER or CREATE statements
' through Sql, then assigns the new value to MiVersion and writes it back without the prefix. The
' target is computed from the shared MiVersion field, not from the method name, so a step called
' out of order simply advances whatever level MiVersion holds. Each step therefore has to be
' called in ascending order, and each leaves MiVersion ready for the next one. Statement errors
' are skipped only while iniciando7 is True; otherwise the first failure leaves the step with
' VERSION still holding the 'X' value.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form


#Region " VERSIONS "

    ''' <summary>
    ''' Adds ten columns to CFA: nine are VARCHAR(20), and CERTIFCFA is TEXT.
    ''' </summary>
    Sub Version_1017_1018()

        Dim Nueva_Ver As String
        Dim Cadena As String

        ' Mid(MiVersion, 3, 4) takes the four characters after the two-character prefix, and Val
        ' turns them into a number before one is added. For example, "AB0009" gives 9 + 1 = 10,
        ' and Format with "0000" pads it back to "0010", so Nueva_Ver becomes "AB0010". If those
        ' characters are not numeric, Val yields 0 and the new level is "0001". From level 9999
        ' the result has five digits, so the string grows by one character.
        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        ' The 'X' marker is written before any schema change, so until the final UPDATE runs the
        ' stored value differs from every plain version string. If the step stops partway, VERSION
        ' keeps this marked value.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form process pending messages, so the new label text and the wait
        ' cursor are painted before the schema statements start.
        System.Windows.Forms.Application.DoEvents()

        ' When iniciando7 is True, every statement after this point that fails is skipped,
        ' including the final version update; a typical case is adding a column that already
        ' exists. When it is False, the first error leaves the procedure before MiVersion or
        ' VERSION are changed.
        If iniciando7 Then On Error Resume Next


        Cadena = "ALTER TABLE CFA ADD REGTRACFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD PARMATCFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD MAPCFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD CERTIFCFA TEXT"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD ACTADOCFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD CERTDOCFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD OLECFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD LINOLECFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD PALMCFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CFA ADD ESTECFA VARCHAR(20)"
        Sql(Arregla_Sql(Cadena))


        ' MiVersion is assigned before the final UPDATE so that the next step in the chain
        ' computes its target from this new level.
        MiVersion = Nueva_Ver
        ' Writing the version without the 'X' is what marks the step as finished.
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()


    End Sub


    ''' <summary>
    ''' Adds three VARCHAR(10) columns to ART, but only on SQL Server and only when
    ''' Se_Sustituye_Tabla("ART") returns False. In every other case the step just advances the
    ''' version.
    ''' </summary>
    Sub Version_1016_1017()

        Dim Nueva_Ver As String
        Dim Cadena As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        If SqlServer Then
            If Not Se_Sustituye_Tabla("ART") Then
                Cadena = "ALTER TABLE ART ADD IMAETI1ART VARCHAR(10)"
                Sql(Arregla_Sql(Cadena))
                Cadena = "ALTER TABLE ART ADD IMAETI2ART VARCHAR(10)"
                Sql(Arregla_Sql(Cadena))
                Cadena = "ALTER TABLE ART ADD IMAETI3ART VARCHAR(10)"
                Sql(Arregla_Sql(Cadena))
            End If

        End If

        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()


    End Sub


    ''' <summary>
    ''' Adds five columns to AGV: three single-character columns and two MEMO columns.
    ''' </summary>
    Sub Version_1015_1016()

        Dim Nueva_Ver As String
        Dim Cadena As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        Cadena = "ALTER TABLE AGV ADD TARAGV CHAR(1)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE AGV ADD CONSAGV CHAR(1)"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE AGV ADD TXT1AGV MEMO"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE AGV ADD TXT2AGV MEMO"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE AGV ADD COMERAGV CHAR(1)"
        Sql(Arregla_Sql(Cadena))


        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()


    End Sub


    ''' <summary>
    ''' Adds three MEMO columns to CAC, named FIRMA1CAC to FIRMA3CAC.
    ''' </summary>
    Sub Version_1014_1015()

        Dim Nueva_Ver As String
        Dim Cadena As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        Cadena = "ALTER TABLE CAC ADD FIRMA1CAC MEMO"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CAC ADD FIRMA2CAC MEMO"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE CAC ADD FIRMA3CAC MEMO"
        Sql(Arregla_Sql(Cadena))


        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()


    End Sub


    ''' <summary>
    ''' Rebuilds TAR from scratch instead of altering it. The DROP discards the table together with
    ''' any rows it held. The new table then sets ESTTAR to 'P' for rows that give no value, and
    ''' allows up to 1000 characters in ACCTAR.
    ''' </summary>
    Sub Version_1013_1014()

        Dim Nueva_Ver As String
        Dim Cadena As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        ' If TAR does not exist the DROP fails. With iniciando7 True that error is skipped and the
        ' CREATE still runs; with it False the step stops here.
        Sql(Arregla_Sql("DROP TABLE TAR"))
        Cadena = "CREATE TABLE TAR ( CODTAR VARCHAR(30) NOT NULL,  FECTAR DATE NOT NULL,  HORTAR DECIMAL NOT NULL,  USUTAR CHAR(10) NOT NULL,  ESTTAR CHAR(1) NOT NULL DEFAULT 'P',  ACCTAR VARCHAR(1000) )  "
        Sql(Arregla_Sql(Cadena))

        ' CODTAR is made unique in both branches, and both use the name I_TAR. On SQL Server it
        ' becomes a clustered primary key added WITH NOCHECK; otherwise a unique index is created
        ' instead.
        If SqlServer Then
            Sql("ALTER TABLE [TAR] WITH NOCHECK ADD CONSTRAINT [I_TAR] PRIMARY KEY CLUSTERED ([CODTAR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_TAR] ON [TAR]([CODTAR])")
        End If
        ' A separate, non-unique index on ESTTAR is created on both database kinds.
        Sql("CREATE INDEX [I_TAR_EST] ON [TAR]([ESTTAR])")


        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()


    End Sub


    ''' <summary>
    ''' Adds columns to HCLI and HPRO, changes the type of existing columns in TVP and CFA, and adds
    ''' the DIASTX columns to ARA and PRO.
    ''' </summary>
    Sub Version_1012_1013()

        Dim Nueva_Ver As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE HCLI ADD EMPHCLI CHAR(10)"))
        Sql(Arregla_Sql("ALTER TABLE HCLI ADD COSHCLI DECIMAL"))

        Sql(Arregla_Sql("ALTER TABLE HPRO ADD EMPHPRO CHAR(10)"))
        Sql(Arregla_Sql("ALTER TABLE HPRO ADD COSHPRO DECIMAL"))

        ' ALTER COLUMN redefines columns that are already there rather than adding new ones, so
        ' these statements depend on TVP and CFA already having those columns.
        Sql(Arregla_Sql("ALTER TABLE TVP ALTER COLUMN LT1TVP VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TVP ALTER COLUMN LT2TVP VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TVP ALTER COLUMN LT3TVP VARCHAR(20)"))

        Sql(Arregla_Sql("ALTER TABLE CFA ALTER COLUMN CERTCFA VARCHAR(30)"))

        ' The check is made for each table separately. ARA and PRO each receive their DIASTX
        ' column only when Se_Sustituye_Tabla returns False for that table name.
        If Not Se_Sustituye_Tabla("ARA") Then
            Sql(Arregla_Sql("ALTER TABLE ARA ADD DIASTXARA DECIMAL"))
        End If

        If Not Se_Sustituye_Tabla("PRO") Then
            Sql(Arregla_Sql("ALTER TABLE PRO ADD DIASTXPRO DECIMAL"))
        End If

        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds three NOT NULL columns to TVP and one VARCHAR(10) column to DIP.
    ''' </summary>
    Sub Version_1011_1012()

        Dim Nueva_Ver As String
        Dim Cadena As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        ' Each NOT NULL column carries a DEFAULT, so rows already in TVP receive '' or 0. Without
        ' a default, a NOT NULL column could not be added to a table that has rows.
        Cadena = "ALTER TABLE TVP ADD DOCORITVP CHAR(3) NOT NULL DEFAULT ''"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE TVP ADD TIPORITVP CHAR(1) NOT NULL DEFAULT ''"
        Sql(Arregla_Sql(Cadena))
        Cadena = "ALTER TABLE TVP ADD NUMORITVP INT NOT NULL DEFAULT 0"
        Sql(Arregla_Sql(Cadena))

        Sql(Arregla_Sql("ALTER TABLE DIP ADD CENTDIP VARCHAR(10)"))

        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds two INTEGER columns to DPC. These statements are passed to Sql directly, without going
    ''' through Arregla_Sql.
    ''' </summary>
    Sub Version_1010_1011()

        Dim Nueva_Ver As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        Sql("ALTER TABLE DPC ADD NCAJDPC INTEGER")
        Sql("ALTER TABLE DPC ADD NPALDPC INTEGER")

        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Changes DAC only when that table's current columns show it is in a particular shape.
    ''' Otherwise the step only advances the version.
    ''' </summary>
    Sub Version_1009_1010()

        Dim Nueva_Ver As String
        Dim Cadena As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        Dim DsTb As DataSet

        ' WHERE 1=0 returns no rows, but the DataSet still carries the table's column list, so the
        ' schema can be inspected without reading any data.
        DsTb = Sel("SELECT * FROM DAC WHERE 1=0")
        ' IndexOf returns -1 for a missing column. A_ENV2DAC is therefore added, and
        ' Version8.Views() called, only when DAC already has A_TARADAC.
        If DsTb.Tables(0).Columns.IndexOf("A_TARADAC") <> -1 Then
            Cadena = "ALTER TABLE DAC ADD A_ENV2DAC VARCHAR(5)"
            Sql(Arregla_Sql(Cadena))
            Version8.Views()
        End If

        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds OPETLV to TLV as a NOT NULL integer. Its default of 0 fills existing rows, and the
    ''' statement goes directly to Sql.
    ''' </summary>
    Sub Version_1008_1009()

        Dim Nueva_Ver As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If iniciando7 Then On Error Resume Next

        Sql("ALTER TABLE TLV ADD OPETLV INTEGER NOT NULL DEFAULT 0")

        MiVersion = Nueva_Ver
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Widens TAR.ACCTAR to VARCHAR(1000), the same width the column gets when TAR is rebuilt in
    ''' Version_1013_1014.
    ''' </summary>
    Sub Version_1007_1008()

        Dim Nueva_Ver As String

        Dim Nivel_NV As Integer = Val(Mid(MiVersion, 3, 4)) + 1  '20141011
        Nueva_Ver = Mid(MiVersion, 1, 2) & Format(Nivel_NV, "0000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")  '20141011
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Ver & " " & Datos_Catalogo_Usuario)  '20141011
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Ver & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' The single statement below modifies an existing column, so it fails when TAR or ACCTAR
        ' is absent. Only with iniciando7 True is that failure skipped so that the version still
        ' advances.
        If iniciando7 Then On Error Resume Next

        '20200916 Se amplía longitud de autorizacion del documento

        Sql("ALTER TABLE TAR ALTER COLUMN ACCTAR VARCHAR(1000)")


        MiVersion = Nueva_Ver  '20141011
        Sql("UPDATE VERSION SET VER = '" & Nueva_Ver & "'")  '20141011

        Abriendo.Text = "Nueva versión " & Nueva_Ver & " actualizada"  '20141011
        System.Windows.Forms.Application.DoEvents()

    End Sub

#End Region

End Class
