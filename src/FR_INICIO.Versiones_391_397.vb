' Upgrades the database one step at a time, with each routine moving the stored version number up
' by one, from 391 to 397. Every routine runs the same sequence: it derives the next version from
' the shared MiVersion field, writes an X-prefixed marker into VERSION, logs and shows progress on
' the Abriendo label, runs its schema or data changes, and then stores the new number in both
' MiVersion and VERSION. Each routine reads the MiVersion value left by the previous one, so they
' must run in ascending order. Later steps alter DMED, which Version_392_393 creates.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_396_397()
        Dim NVer As String
        Dim Vn As Integer
        Dim SQL As String

        ' Takes characters 3 to 5 of MiVersion as the step number and adds one. For example,
        ' "07396" gives Val("396") = 396 and Vn = 397.
        Vn = Val(Mid$(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads the number to three digits, so "07396" becomes
        ' "07397". A step above 999 would produce four digits and change the string's length.
        NVer = Mid$(MiVersion, 1, 2) & Format(Vn, "000")

        ' Version de Datos
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & "X" & MiVersion & "'"
        Call Datos.Sql(SQL, "", False, True)
        ' Logs the step along with the catalogue/user text that Datos returns, so the upgrade can
        ' be traced per database.
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ")" & " " & "Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and the wait cursor before the long-running SQL
        ' blocks the UI thread.
        System.Windows.Forms.Application.DoEvents()

        ' *****************************************************
        ' Nueva versión de Datos ******************************
        ' *****************************************************
        If Iniciando7 Then On Error Resume Next

        ' Forma de pago defecto clientes alternativos

        Call Datos.Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('DEFFP1CLI','XTODOS','','Valor defecto para Forma pago alternativa (FP1CLI)')", "", False, True)

        If Empresa("CELDA") Or Empresa("PROFESA") Or Empresa("CCH0") Or Par("PORTA") = "S" Then
            ' For the listed companies or when PORTA is "S", the default just inserted is
            ' overwritten with '1'.
            Call Datos.Sql("UPDATE PAR SET VALPAR = '1' WHERE CODPAR = 'DEFFP1CLI'", "", False, True)
        End If


        ' ponemos a blanco la memorización del campo facturación
        ' No tenia sentido ****
        If Par("PORTA") = "S" Then
            ' These calls run only when PORTA is "S". Each passes "PON" with an empty value for a
            ' form or list key and, where given, a field name.
            Modifica_CfgPre("XTODOS", "FRM.M-CPC.CFOFRM", "", "", "", "", "PON", "")
            Modifica_CfgPre("XTODOS", "LIS.M-CRC.DRC.ULTLIS", "DT2DRC", "", "", "", "PON", "")
            Modifica_CfgPre("XTODOS", "LIS.M-CPC.DPC.ULTLIS", "DT2DPC", "", "", "", "PON", "")
            Modifica_CfgPre("XTODOS", "LIS.M-CAC.DAC.ULTLIS", "DT2DAC", "", "", "", "PON", "")
            Modifica_CfgPre("XTODOS", "LIS.M-CFC.DFC.ULTLIS", "DT2DFC", "", "", "", "PON", "")
        End If


        ' Subtablas médicas
        If SqlServer Then
            ' On SQL Server the new column is NOT NULL with DEFAULT '', which fills existing DMED
            ' rows. The other dialect adds a nullable column with no default.
            SQL = "ALTER TABLE DMED ADD SU1DMED CHAR(4) NOT NULL DEFAULT ''"
            Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
        Else
            SQL = "ALTER TABLE DMED ADD SU1DMED CHAR(4)"
            Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
        End If

        ' SUDMED and SU1MED share the same shape: a four-character code that becomes the key and a
        ' 50-character name.
        SQL = "CREATE TABLE SUDMED ( CODSUDMED CHAR(4) NOT NULL , " & _
            " NOMSUDMED CHAR(50) )  "
        Call Datos.Sql(Arregla_Sql(SQL), "", False, True)

        If SqlServer Then
            ' Keys are made differently per engine: a clustered primary key constraint on SQL
            ' Server, a unique index otherwise. Neither key statement goes through Arregla_Sql.
            SQL = "ALTER TABLE [SUDMED] WITH NOCHECK ADD CONSTRAINT " & _
                "[I_SUDMED]" & " PRIMARY KEY CLUSTERED " & "([CODSUDMED])" & _
                " ON [PRIMARY]"
            Call Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX " & _
                "[I_SUDMED]" & " ON [SUDMED]" & "([CODSUDMED])"
            Call Datos.Sql(SQL, "", False, True)
        End If

        SQL = "CREATE TABLE SU1MED ( CODSU1MED CHAR(4) NOT NULL , " & _
            " NOMSU1MED CHAR(50) )  "
        Call Datos.Sql(Arregla_Sql(SQL), "", False, True)

        If SqlServer Then
            SQL = "ALTER TABLE [SU1MED] WITH NOCHECK ADD CONSTRAINT " & _
                "[I_SU1MED]" & " PRIMARY KEY CLUSTERED " & "([CODSU1MED])" & _
                " ON [PRIMARY]"
            Call Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX " & _
                "[I_SU1MED]" & " ON [SU1MED]" & "([CODSU1MED])"
            Call Datos.Sql(SQL, "", False, True)
        End If

        ' MiVersion is updated first so that the next step routine derives its own target from
        ' 397. The VERSION update then replaces the X-marked value.
        MiVersion = NVer
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & NVer & "'"
        Call Datos.Sql(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_395_396()
        Dim NVer As String
        Dim Vn As Integer
        Dim SQL As String

        Vn = Val(Mid$(MiVersion, 3, 3)) + 1
        NVer = Mid$(MiVersion, 1, 2) & Format(Vn, "000")

        ' Version de Datos
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & "X" & MiVersion & "'"
        Call Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ")" & " " & "Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' *****************************************************
        ' Nueva versión de Datos ******************************
        ' *****************************************************
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' Adds a numeric column to DMED. On SQL Server, NOT NULL DEFAULT 0 gives existing rows
            ' 0, while the other branch leaves them without a value.
            SQL = "ALTER TABLE DMED ADD PREDMED DECIMAL NOT NULL DEFAULT 0"
            Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
        Else
            SQL = "ALTER TABLE DMED ADD PREDMED DECIMAL"
            Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
        End If


        ' The closing sequence matches every step: advance MiVersion, store it, and report
        ' completion on the label.
        MiVersion = NVer
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & NVer & "'"
        Call Datos.Sql(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub



    Public Sub Version_394_395()
        Dim NVer As String
        Dim Vn As Integer
        Dim SQL As String

        Vn = Val(Mid$(MiVersion, 3, 3)) + 1
        NVer = Mid$(MiVersion, 1, 2) & Format(Vn, "000")

        ' Version de Datos
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & "X" & MiVersion & "'"
        Call Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ")" & " " & "Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' *****************************************************
        ' Nueva versión de Datos ******************************
        ' *****************************************************
        If Iniciando7 Then On Error Resume Next

        ' Amplia descripcion centro gestion a 50 car.
        SQL = "ALTER TABLE CCO ALTER COLUMN DESCCO VARCHAR(50)"
        Call Datos.Sql(Arregla_Sql(SQL), "", False, True)

        MiVersion = NVer
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & NVer & "'"
        Call Datos.Sql(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_393_394()
        Dim NVer As String
        Dim Vn As Integer
        Dim SQL As String

        Vn = Val(Mid$(MiVersion, 3, 3)) + 1
        NVer = Mid$(MiVersion, 1, 2) & Format(Vn, "000")

        ' Version de Datos
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & "X" & MiVersion & "'"
        Call Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ")" & " " & "Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' *****************************************************
        ' Nueva versión de Datos ******************************
        ' *****************************************************
        If Iniciando7 Then On Error Resume Next

        ' Puede ser convertibles
        If SqlServer Then
            Dim bOk As Boolean = True
            If Haz_Susti_Tablas Then
                If Se_Sustituye_Tabla("ART") Then bOk = False
            End If
            If bOk Then
                ' Null unit values are set to 1 first, because altering a column to NOT NULL fails
                ' while any row still holds NULL.
                SQL = "UPDATE ART SET UNCART = ISNULL(UNCART,1), UNPART = ISNULL(UNPART,1), UNMART = ISNULL(UNMART,1)"
                Call Datos.Sql(SQL, "", False, True)
                ' The three columns are altered one by one. Under Resume Next, a failure on one
                ' does not stop the others.
                SQL = "ALTER TABLE ART ALTER COLUMN UNCART DECIMAL NOT NULL"
                Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
                SQL = "ALTER TABLE ART ALTER COLUMN UNPART DECIMAL NOT NULL"
                Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
                SQL = "ALTER TABLE ART ALTER COLUMN UNMART DECIMAL NOT NULL"
                Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
            End If
        End If


        MiVersion = NVer
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & NVer & "'"
        Call Datos.Sql(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_392_393()
        Dim NVer As String
        Dim Vn As Integer
        Dim SQL As String

        Vn = Val(Mid$(MiVersion, 3, 3)) + 1
        NVer = Mid$(MiVersion, 1, 2) & Format(Vn, "000")

        ' Version de Datos
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & "X" & MiVersion & "'"
        Call Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ")" & " " & "Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' *****************************************************
        ' Nueva versión de Datos ******************************
        ' *****************************************************
        If Iniciando7 Then On Error Resume Next

        ' Gestión de cobros
        ' Tabla centros de gestión
        SQL = "ALTER TABLE CCO ADD CLICCO INTEGER"
        Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
        SQL = "ALTER TABLE CCO ADD ESTCCO CHAR(1)"
        Call Datos.Sql(Arregla_Sql(SQL), "", False, True)

        ' Maestro de gestion de cobros
        SQL = "CREATE TABLE CMED ( NUMCMED INTEGER NOT NULL , " & _
            " CCOCMED CHAR(4) NOT NULL ,  FECCMED DATE NOT NULL ,  ESTCMED CHAR(1) NOT NULL ,  " & _
            "VA0CMED CHAR(3) ,  VA1CMED CHAR(1) ,  VA2CMED INTEGER ,  OBSCMED MEMO )  "
        Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
        If SqlServer Then
            SQL = "ALTER TABLE [CMED] WITH NOCHECK ADD CONSTRAINT " & _
                "[I_CMED]" & " PRIMARY KEY CLUSTERED " & "([NUMCMED])" & _
                " ON [PRIMARY]"
            Call Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX " & _
                "[I_CMED]" & " ON [CMED]" & "([NUMCMED])"
            Call Datos.Sql(SQL, "", False, True)
        End If

        ' Detalle de gestión de cobros
        SQL = "CREATE TABLE DMED ( NUMDMED INTEGER NOT NULL , " & _
            " LINDMED INTEGER NOT NULL ,  OPEDMED INTEGER NOT NULL , " & _
            " FASDMED CHAR(4) NOT NULL ,  SUBDMED CHAR(4) NOT NULL , " & _
            " ARTDMED VARCHAR(15) NOT NULL , " & _
            " DIXDMED DECIMAL NOT NULL ,  DIYDMED DECIMAL NOT NULL , " & _
            " DIZDMED DECIMAL NOT NULL ,  PORDMED DECIMAL NOT NULL , " & _
            " CANDMED DECIMAL NOT NULL )  "
        Call Datos.Sql(Arregla_Sql(SQL), "", False, True)
        If SqlServer Then
            ' The composite key (NUMDMED, LINDMED) allows many lines per document number and
            ' rejects a repeated line number within one document.
            SQL = "ALTER TABLE [DMED] WITH NOCHECK ADD CONSTRAINT " & _
                "[I_DMED]" & " PRIMARY KEY CLUSTERED " & "([NUMDMED],[LINDMED])" & _
                " ON [PRIMARY]"
            Call Datos.Sql(SQL, "", False, True)
        Else
            SQL = "CREATE UNIQUE INDEX " & _
                "[I_DMED]" & " ON [DMED]" & "([NUMDMED],[LINDMED])"
            Call Datos.Sql(SQL, "", False, True)
        End If


        MiVersion = NVer
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & NVer & "'"
        Call Datos.Sql(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub Version_391_392()
        Dim NVer As String
        Dim Vn As Integer
        Dim SQL As String
        Dim sw0 As DataSet

        Vn = Val(Mid$(MiVersion, 3, 3)) + 1
        NVer = Mid$(MiVersion, 1, 2) & Format(Vn, "000")

        ' Version de Datos
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & "X" & MiVersion & "'"
        Call Datos.Sql(SQL, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ")" & " " & "Actualizando versión " & MiVersion & " a " & NVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' *****************************************************
        ' Nueva versión de Datos ******************************
        ' *****************************************************
        If Iniciando7 Then On Error Resume Next

        ' Dar de baja modulos de recepcion para que no interfieran
        SQL = "SELECT * FROM CFGTRA WHERE CODCFGTRA = 'TIE-CEN-CPC' AND EN3CFGTRA LIKE '%ENVIADO%' "
        sw0 = Datos.Sel(SQL, "", "", False, False, "", "", False)
        ' When several rows match, only the first is rewritten. With no match the step changes
        ' nothing but still advances the version.
        If sw0.Tables(0).Rows.Count > 0 Then
            'nuevo filtro
            sw0.Tables(0).Rows(0)("EN3CFGTRA") = "'SELECT !P-ERDATOSCPC FROM CPC WHERE NRECPC <> 'XENVIADO'"
            ' Writes the edited row back to CFGTRA through Datos.Graba, passing "S" as the third
            ' argument.
            Call Datos.Graba("CFGTRA", sw0.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
        End If

        ' Even this data-only step stores the new version, so the next routine starts from 392.
        MiVersion = NVer
        SQL = "UPDATE VERSION SET " & "VER" & " = '" & NVer & "'"
        Call Datos.Sql(SQL, "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
