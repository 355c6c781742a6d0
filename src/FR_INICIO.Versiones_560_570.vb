' Brings the database schema up one version at a time, from 560 to 570, with each public method
' performing exactly one step. Every step follows the same sequence: derive the next version
' string from the shared MiVersion field, write an X-marked copy of the current version to the
' VERSION table, log and show progress on the Abriendo label, run its DDL and data statements
' through Datos.Sql (most of them after Arregla_Sql), then store the new version in both MiVersion
' and VERSION. Because each step reads MiVersion and leaves it advanced by one, calling the
' methods in ascending order chains them. Many statements branch on SqlServer to use
' provider-specific syntax for defaults, keys and views.
Imports System.Security.Cryptography
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Net.Mail

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Step 569 to 570: adds two ART columns, a global ASIAMO parameter row and the INMM table,
    ''' then may run Comprueba_Amortizacion.
    ''' </summary>
    Public Sub Version_569_570()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        ' Mid takes three characters from position 3 as the numeric part and keeps the first two
        ' characters as a prefix. For a stored value such as 05569 this gives 569, plus one is
        ' 570, so NuevaV is 05570. Past 999, Format yields four digits, so 05999 would become
        ' 051000.
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        ' Until the final UPDATE, VERSION holds the old version prefixed with X. A step that stops
        ' partway therefore leaves a value that matches neither the old nor the new version
        ' string.
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label text and cursor before the statements below
        ' block the thread.
        Application.DoEvents()
        ' Once executed, On Error Resume Next stays in effect for the rest of the procedure.
        ' During Iniciando7, a failing statement (for example a column that already exists) is
        ' skipped and the version still advances. Otherwise an error leaves the method with
        ' VERSION still X-marked.
        If Iniciando7 Then
            On Error Resume Next
        End If
        instru = "ALTER TABLE ART ADD CCOART CHAR(6), FASART CHAR(5)"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)
        ' Inserts the ASIAMO parameter for user XTODOS with N as its initial value, answering the
        ' S/N question in its description.
        instru = "INSERT INTO PAR ( USUPAR,CODPAR, NOMPAR, VALPAR ) VALUES ( 'XTODOS','ASIAMO','Asiento de amortización resumido por cuentas (S/N)','N')"
        Datos.Sql(instru)
        ' INMM holds rows keyed by code and year, each with twelve monthly decimal columns, all
        ' NOT NULL.
        instru = "CREATE TABLE INMM ( CODINMM VARCHAR(10) NOT NULL ,  ANOINMM INTEGER NOT NULL ,  M01INMM DECIMAL NOT NULL , M02INMM DECIMAL NOT NULL , M03INMM DECIMAL NOT NULL , M04INMM DECIMAL NOT NULL , M05INMM DECIMAL NOT NULL , M06INMM DECIMAL NOT NULL , M07INMM DECIMAL NOT NULL , M08INMM DECIMAL NOT NULL , M09INMM DECIMAL NOT NULL , M10INMM DECIMAL NOT NULL , M11INMM DECIMAL NOT NULL , M12INMM DECIMAL NOT NULL  )"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)
        ' The key on CODINMM plus ANOINMM is a clustered primary key on SQL Server and a unique
        ' index elsewhere. Both reject a second row for the same code and year.
        If SqlServer Then
            instru = "ALTER TABLE [INMM] WITH NOCHECK ADD CONSTRAINT [I_INMM] PRIMARY KEY CLUSTERED ([CODINMM],[ANOINMM]) ON [PRIMARY]"
            Datos.Sql(instru)
        Else
            instru = "CREATE UNIQUE INDEX [I_INMM] ON [INMM]([CODINMM],[ANOINMM])"
            Datos.Sql(instru)
        End If
        ' Comprueba_Amortizacion(1) runs unless parameter CONTAMO is M, and only after INMM and
        ' the ASIAMO row have been created.
        If Par("CONTAMO") <> "M" Then Comprueba_Amortizacion(1)
        ' MiVersion is set before the database write, so the next chained step reads the new value
        ' even if the final UPDATE fails under Resume Next.
        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 568 to 569: adds four decimal columns to CLN in one ALTER statement. They have no
    ''' defaults, so existing rows get NULL.
    ''' </summary>
    Public Sub Version_568_569()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        instru = "ALTER TABLE CLN ADD UPRECLN DECIMAL, UDT1CLN DECIMAL, UDT2CLN DECIMAL, UDT3CLN DECIMAL"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)
        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 567 to 568: adds FAVCLN to CLN and WEBPASCLI to CLI, and creates WEBN with a unique key
    ''' on CODWEBN.
    ''' </summary>
    Public Sub Version_567_568()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' On SQL Server, NOT NULL DEFAULT 'N' fills existing CLN rows with N. The other branch
        ' adds a nullable column without a default, so existing rows hold NULL there.
        If SqlServer Then
            instru = "ALTER TABLE CLN ADD FAVCLN CHAR(1) NOT NULL DEFAULT 'N'"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        Else
            instru = "ALTER TABLE CLN ADD FAVCLN CHAR(1)"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        End If
        instru = "ALTER TABLE CLI ADD WEBPASCLI CHAR(10)"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)
        ' TXTWEBN is the only nullable column in WEBN. The MEMO type is passed through Arregla_Sql
        ' like the other statements.
        instru = "CREATE TABLE WEBN ( CODWEBN INTEGER NOT NULL ,  USUWEBN CHAR(10) NOT NULL, FECWEBN DATE NOT NULL, HORWEBN DECIMAL NOT NULL, ACTWEBN CHAR(1) NOT NULL, TXTWEBN MEMO  )"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)
        ' As with INMM, the key is a clustered primary key on SQL Server and a unique index
        ' elsewhere, so CODWEBN values cannot repeat.
        If SqlServer Then
            instru = "ALTER TABLE [WEBN] WITH NOCHECK ADD CONSTRAINT [I_WEBN] PRIMARY KEY CLUSTERED ([CODWEBN]) ON [PRIMARY]"
            Datos.Sql(instru)
        Else
            instru = "CREATE UNIQUE INDEX [I_WEBN] ON [WEBN]([CODWEBN])"
            Datos.Sql(instru)
        End If

        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 566 to 567: adds CUECOMART and CUEVENART to ART as separate statements, so under Resume
    ''' Next one can fail without blocking the other.
    ''' </summary>
    Public Sub Version_566_567()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        instru = "ALTER TABLE ART ADD CUECOMART CHAR(10)"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)

        instru = "ALTER TABLE ART ADD CUEVENART CHAR(10)"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)


        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 565 to 566: adds CALART, REDCALART and MINCALART to ART.
    ''' </summary>
    Public Sub Version_565_566()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Only the SQL Server branch gives defaults ('' and 0), and these apply to rows inserted
        ' later. Because the columns are nullable and no WITH VALUES is given, existing rows keep
        ' NULL on both providers.
        If SqlServer Then
            instru = "ALTER TABLE ART ADD CALART CHAR(2) DEFAULT ''"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
            instru = "ALTER TABLE ART ADD REDCALART DECIMAL DEFAULT 0"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
            instru = "ALTER TABLE ART ADD MINCALART DECIMAL DEFAULT 0"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        Else
            instru = "ALTER TABLE ART ADD CALART CHAR(2)"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
            instru = "ALTER TABLE ART ADD REDCALART DECIMAL"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
            instru = "ALTER TABLE ART ADD MINCALART DECIMAL"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        End If

        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 564 to 565: does real work only on SQL Server; other providers just advance the
    ''' version.
    ''' </summary>
    Public Sub Version_564_565()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        If SqlServer Then
            instru = "VI_SALDO_COSTE"
            ' The view is dropped if SYSOBJECTS lists it with type V, so rerunning the step
            ' recreates it instead of failing on CREATE.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & instru & "' AND TYPE = 'V') DROP VIEW " & instru)
            ' For DAS lines whose CUEDAS starts with 6 or 7, TOTALCOSTE per TIPDAS and ASIDAS adds
            ' D amounts and subtracts H amounts. For example, D 100 and H 30 in one entry give 70.
            ' Lines with any other COADAS yield NULL from the CASE, which SUM ignores.
            Datos.Sql("CREATE VIEW " & instru & " AS SELECT TIPDAS, ASIDAS, SUM(CASE COADAS WHEN 'D' THEN IMPDAS WHEN 'H' THEN -IMPDAS END) AS TOTALCOSTE  FROM DAS WHERE SUBSTRING(CUEDAS,1,1) IN ('6','7') GROUP BY TIPDAS, ASIDAS ")

        End If
        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 563 to 564: adds HOYCAS to both CAS and FAUCAS.
    ''' </summary>
    Public Sub Version_563_564()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' GETDATE() as the default is used only on SQL Server. Other providers get a nullable DATE
        ' with no default.
        If SqlServer Then
            instru = "ALTER TABLE CAS ADD HOYCAS DATE DEFAULT GETDATE()"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
            instru = "ALTER TABLE FAUCAS ADD HOYCAS DATE DEFAULT GETDATE()"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        Else
            instru = "ALTER TABLE CAS ADD HOYCAS DATE"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
            instru = "ALTER TABLE FAUCAS ADD HOYCAS DATE"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        End If
        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 562 to 563: adds e-mail flag columns to CLI and CLA.
    ''' </summary>
    Public Sub Version_562_563()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' EALBCLI and EFACCLI are added without a default on either provider, so existing CLI rows
        ' hold NULL.
        instru = "ALTER TABLE CLI ADD EALBCLI CHAR(1)"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)

        instru = "ALTER TABLE CLI ADD EFACCLI CHAR(1)"
        instru = Arregla_Sql(instru)
        Datos.Sql(instru)

        ' SQL Server uses NOT NULL DEFAULT 'N' to fill existing CLA rows. The other branch adds
        ' nullable columns and then sets every existing row to N, so both paths end with N in all
        ' current rows.
        If SqlServer Then
            instru = "ALTER TABLE CLA ADD ENV1CLA CHAR(1) NOT NULL DEFAULT 'N'"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            instru = "ALTER TABLE CLA ADD ENV2CLA CHAR(1) NOT NULL DEFAULT 'N'"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        Else
            instru = "ALTER TABLE CLA ADD ENV1CLA CHAR(1)"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            instru = "ALTER TABLE CLA ADD ENV2CLA CHAR(1)"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            instru = "UPDATE CLA SET ENV1CLA = 'N', ENV2CLA = 'N'"
            Datos.Sql(instru)
        End If

        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 561 to 562: an ORTO-only cleanup of DAC plus a conditional PRO column.
    ''' </summary>
    Public Sub Version_561_562()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Only for the ORTO company: turns O_IMP3DAC into a NOT NULL column bound to the DEF_CERO
        ' default.
        If Empresa("ORTO") Then
            ' The trigger is disabled around the bulk UPDATE so TR_DAC_UPD does not fire for the
            ' changed rows, and it is enabled again before the column change.
            instru = "ALTER TABLE DAC DISABLE TRIGGER TR_DAC_UPD"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            instru = "UPDATE DAC SET O_IMP3DAC = 0 WHERE O_IMP3DAC IS NULL"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            instru = "UPDATE DAC SET O_IMP3DAC = 0 WHERE O_IMP3DAC IS NULL"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            instru = "ALTER TABLE DAC ENABLE TRIGGER TR_DAC_UPD"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            ' ALTER COLUMN to NOT NULL would fail if any NULL remained, which is why the NULLs are
            ' replaced with 0 first.
            instru = "ALTER TABLE DAC ALTER COLUMN O_IMP3DAC DECIMAL NOT NULL"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

            ' SP_BINDEFAULT attaches the existing DEF_CERO default object to the column, so later
            ' inserts that omit O_IMP3DAC receive its value.
            instru = "exec SP_BINDEFAULT DEF_CERO,'DAC.O_IMP3DAC'"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)
        End If

        ' PABPRO is added only when Se_Sustituye_Tabla("PRO") returns false.
        If Not Se_Sustituye_Tabla("PRO") Then
            instru = "ALTER TABLE PRO ADD PABPRO DECIMAL"
            instru = Arregla_Sql(instru)
            Datos.Sql(instru)

        End If

        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 560 to 561: reserves one ACU row at the first free DRNACU value.
    ''' </summary>
    Public Sub Version_560_561()
        Dim MiNuevaVB As Integer, NuevaV As String
        Dim instru As String
        MiNuevaVB = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaV = Mid(MiVersion, 1, 2) & Format(MiNuevaVB, "000")
        instru = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(instru)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaV & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaV & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Dim dsm As DataSet, i As Integer
        ' Scans DRNACU values from 1901 upward and inserts a single row at the first one with no
        ' ACU row, using NUMACU 8800000. Exit For stops after that insert. For example, if 1901
        ' and 1902 are taken, the row gets 1903. If every value up to 9999 is taken, nothing is
        ' inserted. Each candidate value costs one SELECT.
        For i = 1901 To 9999
            dsm = Datos.Sel("SELECT * FROM ACU WHERE DRNACU = " & i)
            If dsm.Tables(0).Rows.Count = 0 Then
                Datos.Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (8800000,'SERIE-CFP-#'," & i & ")")
                Exit For
            End If
        Next
        MiVersion = NuevaV
        instru = "UPDATE VERSION SET VER = '" & NuevaV & "'"
        Datos.Sql(instru)
        Abriendo.Text = "Nueva versión " & NuevaV & " actualizada"
        Application.DoEvents()
    End Sub
End Class
