' Upgrades the database schema one version step at a time, with one Version_X_Y routine per step
' from 257 to 268. Every routine derives its target version from the shared MiVersion and writes
' an X-prefixed marker of the old version to VERSION before it changes anything. It then applies
' its DDL or data changes through Sql (often wrapped by Arregla_Sql), branching on SqlServer where
' the engines need different syntax. Finally it stores the new version in both MiVersion and
' VERSION. Because each step reads MiVersion and then advances it, the routines must run in
' ascending order, each exactly once per step.
Imports System.Data.SqlClient
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding.Windows.Render

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds a one-character flag column and a binary column to CFA; the binary column's type is
    ''' IMAGE on SQL Server and OLEOBJECT on the other engine.
    ''' </summary>
    Sub Version_267_268()
        Dim Nueva_Version As String
        ' Characters 3 to 5 of MiVersion are the step number and the first two characters are kept
        ' as a prefix. For example, "AB267" gives 267 + 1 = 268 and becomes "AB268", and "AB099"
        ' becomes "AB100" because Format pads to three digits.
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        ' The old version is written with an X prefix before any change, so if the routine stops
        ' partway, VERSION holds the marked value rather than a finished version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the progress label and the wait cursor before the long
        ' SQL work blocks the thread.
        Application.DoEvents()
        ' Only when Iniciando7 is set are statement errors skipped, letting later steps run even
        ' if a column already exists. Otherwise the first failing statement raises, and VERSION
        ' keeps the X marker.
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE CFA ADD ISNCFA CHAR(1)"), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE CFA ADD IMACFA IMAGE"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE CFA ADD IMACFA OLEOBJECT"), "", False, True)
        End If

        ' MiVersion is advanced before VERSION is written, so the next routine in the chain
        ' computes its target from the new value.
        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds NRCAGC to AGC and widens AGC's unique key from four to five columns, so the existing
    ''' rows all carry 1 in the new key column.
    ''' </summary>
    Sub Version_266_267()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        'Copiar los datos en los registros nuevos con 01
        Sql(Arregla_Sql("ALTER TABLE AGC ADD NRCAGC INT"), "", False, True)
        ' The column must be filled before it is made NOT NULL; altering a column that still holds
        ' nulls would fail. The literal 01 is just the integer 1.
        Sql(Arregla_Sql("UPDATE AGC SET NRCAGC = 01"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGC ALTER COLUMN NRCAGC INT NOT NULL"), "", False, True)
        ' The old key has to be dropped before it can be recreated under the same name I_AGC. SQL
        ' Server rebuilds it as a clustered primary key constraint, while the other engine uses a
        ' unique index.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE AGC DROP CONSTRAINT I_AGC"), "", False, True)
            Sql("ALTER TABLE [AGC] WITH NOCHECK ADD CONSTRAINT [I_AGC] PRIMARY KEY CLUSTERED ([AGEAGC],[DOCAGC],[TIPAGC],[NUMAGC],[NRCAGC]) ON [PRIMARY]", "", False, True)
        Else
            Sql(Arregla_Sql("DROP INDEX [I_AGC] ON [AGC]"), "", False, True)
            Sql("CREATE UNIQUE INDEX [I_AGC] ON [AGC]([AGEAGC],[DOCAGC],[TIPAGC],[NUMAGC],[NRCAGC])", "", False, True)
        End If

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Contains no schema change; it only moves the stored version from 265 to 266 so that the
    ''' chain of steps stays continuous.
    ''' </summary>
    Sub Version_265_266()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Removes 26 legacy columns from ARL, one statement per column. Under Iniciando7, a column
    ''' that is already missing does not stop the remaining drops.
    ''' </summary>
    Sub Version_264_265()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql("ALTER TABLE ARL DROP COLUMN A01ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN A02ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN A03ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN A04ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN CATARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN DCLARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN F01ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN F02ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN F03ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN F04ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN FEEARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN FENARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN G01ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN G02ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN G03ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN G04ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN MUEARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN PRIARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN T01ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN T02ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN T03ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN T04ARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN TCAARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN TPRARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN TENARL", "", False, True)
        Sql("ALTER TABLE ARL DROP COLUMN TRAARL", "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Only on SQL Server, a blocking notice is shown before the version is marked. The upgrade
    ''' does not begin until the user dismisses it.
    ''' </summary>
    Sub Version_263_264()
        If SqlServer Then
            MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" & vbCr & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")
        End If
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Adds CAJHUE to HUE and inserts the SERVIDOR parameter row into PAR for user XTODOS. The
        ' insert has no existence check.
        Sql(Arregla_Sql("ALTER TABLE HUE ADD CAJHUE TINYINT"), "", False, True)
        Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('SERVIDOR','XTODOS','SERVIDOR','Servidor Sql para envío-recepción de datos')", "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds description and unit columns to AEA, plus a block flag and a group code to INM. It also
    ''' creates the GRUINM lookup table keyed on CODGRUINM.
    ''' </summary>
    Sub Version_262_263()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE AEA ADD DESAEA CHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AEA ADD MEDAEA CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE INM ADD BLQINM CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE INM ADD GRUINM CHAR(3)"), "", False, True)
        ' Every existing INM row gets the block flag 'N', because the new column starts out null.
        Sql("UPDATE INM SET BLQINM = 'N'", "", False, True)
        Sql(Arregla_Sql("CREATE TABLE GRUINM ( CODGRUINM CHAR(3) NOT NULL,  NOMGRUINM CHAR(30) )  "), "", False, True)
        ' The key on GRUINM is a clustered primary key on SQL Server and a unique index elsewhere,
        ' matching the pattern used for other keyed tables in this file.
        If SqlServer Then
            Sql("ALTER TABLE [GRUINM] WITH NOCHECK ADD CONSTRAINT [I_GRUINM] PRIMARY KEY CLUSTERED ([CODGRUINM]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_GRUINM] ON [GRUINM]([CODGRUINM])", "", False, True)
        End If

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Ensures that BCO has a row with code TAR, inserting it only when the lookup finds no rows,
    ''' so running this step again does not add a duplicate.
    ''' </summary>
    Sub Version_261_262()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim Rdo As DataSet
        Rdo = Sel("SELECT * FROM BCO WHERE CODBCO = 'TAR'", "", "", False, False, "", "", False)
        ' An empty first table from Sel means the TAR row is absent.
        If Rdo.Tables(0).Rows.Count = 0 Then
            Dim fila As DataRow = Datos.New_row("BCO")
            fila("CODBCO") = "TAR"
            fila("NOMBCO") = "TARJETA CRÉDITO TPV"
            fila("CUEBCO") = "5720000001"
            fila("EFEBCO") = "5720000001"
            fila("SUFBCO") = "000"
            ' The new row passes through Version7.QuitarNulos before it is handed to Datos.Graba
            ' for saving.
            Version7.QuitarNulos(fila, True, False, "")
            Datos.Graba("BCO", fila, "", "", False, "", "", "", "", "")
        End If

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Contains no schema change; it only advances the stored version from 260 to 261.
    ''' </summary>
    Sub Version_260_261()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the ENVSNCPP flag to CPP. On SQL Server the column gets a DEFAULT of 'N', which applies
    ''' to rows inserted later, while existing rows stay null because the default is added without
    ''' WITH VALUES. The other engine gets no default at all.
    ''' </summary>
    Sub Version_259_260()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE CPP ADD ENVSNCPP CHAR(1) DEFAULT 'N'"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE CPP ADD ENVSNCPP CHAR(1)"), "", False, True)
        End If

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Redefines OPE.DIROPE as CHAR(50) in place.
    ''' </summary>
    Sub Version_258_259()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE OPE ALTER COLUMN DIROPE CHAR(50)"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds FRMUSU and CAJUSU to USU. CAJUSU is declared as DECIMAL with no precision, so it takes
    ''' the engine's default precision and scale.
    ''' </summary>
    Sub Version_257_258()
        Dim Nueva_Version As String
        Dim NumVer% = Val(Mid$(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid$(MiVersion, 1, 2) & Format(NumVer%, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " + MiVersion + " a " + Nueva_Version + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE USU ADD FRMUSU CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE USU ADD CAJUSU DECIMAL"), "", False, True)

        MiVersion = Nueva_Version
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Nueva_Version + " actualizada"
        Application.DoEvents()
    End Sub

End Class
