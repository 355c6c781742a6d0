' Migrates the database schema one version step at a time: each method adds or drops columns,
' creates tables or seeds rows, then records the new version. Every step works out the next
' version code from MiVersion and writes an X-prefixed copy of the current code into VERSION
' before it changes anything. It then logs through Depura, shows progress in Abriendo and runs
' each statement through Arregla_Sql and Sql. Finally it sets MiVersion and writes the new code.
' Each step reads the MiVersion that the previous one left, so the steps must run in ascending
' order.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math
Imports System.ServiceProcess
Imports System.Net.Mail

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Step from 608 to 609: adds columns to several tables, adds columns to ART and PRO only when
    ''' Se_Sustituye_Tabla returns False for them, and creates and seeds GEX and creates DGEX.
    ''' </summary>
    Sub Version_608_609()

        Dim Cmd As String
        Dim Prox As Integer

        ' Takes characters 3 to 5 of MiVersion as a number and adds one. For a code whose
        ' characters 3 to 5 are "608", Prox is 609 and Cmd is the first two characters followed by
        ' "609". If those characters are not numeric, Val gives 0 and Cmd ends in "001". Format
        ' "000" pads to three digits, so 7 becomes "007".
        Prox = Val(Mid(MiVersion, 3, 3)) + 1
        Cmd = Mid(MiVersion, 1, 2) & Format(Prox, "000")

        ' VERSION holds the X-marked old code until the final update below succeeds. A run that
        ' stops partway therefore leaves the marker rather than the old or new code.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Cmd & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Cmd & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and cursor before the blocking statements start.
        Application.DoEvents()

        ' When Iniciando7 is set, an error in any later statement is skipped, for example adding a
        ' column that already exists, and the step still reaches the version update. When it is
        ' not set, an exception leaves the method before MiVersion and VERSION change.
        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String
        Dim REG As Boolean

        Sentencia = "ALTER TABLE CPK ADD DESCPK VARCHAR(65)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        ' On SQL Server the new columns are NOT NULL with defaults, so existing rows get 1, 0 or
        ' the given start and end dates. The other branch adds nullable columns with no default.
        If SqlServer Then
            Sentencia = "ALTER TABLE DPK ADD UNIDPK DECIMAL NOT NULL DEFAULT 1"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE DPL ADD UNIDPL DECIMAL NOT NULL DEFAULT 1"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE DES ADD HCANDES DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Sentencia), "", False, True)

            Sentencia = "ALTER TABLE CLA ADD FEICLA DATE NOT NULL DEFAULT '01/01/1900'"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE CLA ADD FEFCLA DATE NOT NULL DEFAULT '20501231'"
            Sql(Arregla_Sql(Sentencia), "", False, True)

            Sentencia = "ALTER TABLE PRA ADD FEIPRA DATE NOT NULL DEFAULT '01/01/1900'"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE PRA ADD FEFPRA DATE NOT NULL DEFAULT '20501231'"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        Else
            Sentencia = "ALTER TABLE DPK ADD UNIDPK DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE DPL ADD UNIDPL DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE DES ADD HCANDES DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)

            Sentencia = "ALTER TABLE CLA ADD FEICLA DATE"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE CLA ADD FEFCLA DATE"
            Sql(Arregla_Sql(Sentencia), "", False, True)

            Sentencia = "ALTER TABLE PRA ADD FEIPRA DATE"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE PRA ADD FEFPRA DATE"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        End If
        Sentencia = "ALTER TABLE CLI ADD CADPATCLI CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' REG starts True and becomes False when Se_Sustituye_Tabla("ART") returns True, in which
        ' case every ART change in this block is skipped.
        REG = True
        If Se_Sustituye_Tabla("ART") Then REG = False
        If REG Then
            Sentencia = "ALTER TABLE ART ADD GEXART CHAR(1)"
            Sql(Arregla_Sql(Sentencia), "", False, True)

            Sentencia = "ALTER TABLE ART ADD LOTPROART VARCHAR(35)"
            Sql(Arregla_Sql(Sentencia), "", False, True)

            ' Copies LOTART into the new LOTPROART so existing rows start with the same value. It
            ' has to follow the ALTER because the column must exist first.
            Sql("UPDATE ART SET LOTPROART = LOTART", "", False, True)
        End If

        REG = True
        ' Same gate as ART, applied to the three PRO columns.
        If Se_Sustituye_Tabla("PRO") Then REG = False
        If REG Then
            Sentencia = "ALTER TABLE PRO ADD NDISTMPRO DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE PRO ADD DISSTMPRO DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE PRO ADD DIASTMPRO DECIMAL"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        End If

        Sentencia = "ALTER TABLE DAC ADD PREMEDAC DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        Sentencia = "ALTER TABLE DFC ADD PREMEDFC DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        Sentencia = "ALTER TABLE DAP ADD PREMEDAP DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        Sentencia = "ALTER TABLE DFP ADD PREMEDFP DECIMAL"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        ' Both branches below make CODGEX unique, through a clustered primary key on SQL Server or
        ' a unique index elsewhere. If the step runs again, inserting an existing code fails, and
        ' with Iniciando7 set that failure is skipped.
        Sentencia = "CREATE TABLE GEX ( CODGEX CHAR(2) NOT NULL ,  DESGEX CHAR(35) NOT NULL )"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [GEX] WITH NOCHECK ADD CONSTRAINT [I_GEX] PRIMARY KEY CLUSTERED ([CODGEX]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_GEX] ON [GEX]([CODGEX])", "", False, True)
        End If
        ' Seeds fifteen rows with two-digit codes 01 to 15. Codes are CHAR(2) and descriptions
        ' CHAR(35), so each value must fit those widths.
        Sql("INSERT INTO GEX VALUES ('01','ADUANA')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('02','ARANCELES')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('03','OTROS IMPUESTOS')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('04','TRANSPORTE')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('05','LOGISTICA')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('06','FOB')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('07','FLETE')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('08','SEGURO')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('09','DERECHOS DE IMPORTACION')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('10','TASAS')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('11','HONORARIOS DESPACHANTE')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('12','ESTIBAJE')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('13','GINCHE')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('14','ACARREO')", "", False, True)
        Sql("INSERT INTO GEX VALUES ('15','ALMACENAJE')", "", False, True)

        ' DGEX rows are unique per DOCDGEX, TIPDGEX, NUMDGEX and LINDGEX, with one line number per
        ' document. CODDGEX has the same CHAR(2) width as CODGEX.
        Sentencia = "CREATE TABLE DGEX ( DOCDGEX CHAR(3) NOT NULL ,  TIPDGEX CHAR(1) NOT NULL ,  NUMDGEX INTEGER NOT NULL ,  LINDGEX INTEGER NOT NULL ,  CODDGEX CHAR(2) NOT NULL ,  DESDGEX VARCHAR(65) ,  FECDGEX DATE NOT NULL ,  IMPDGEX DECIMAL NOT NULL )"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [DGEX] WITH NOCHECK ADD CONSTRAINT [I_DGEX] PRIMARY KEY CLUSTERED ([DOCDGEX],[TIPDGEX],[NUMDGEX],[LINDGEX]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_DGEX] ON [DGEX]([DOCDGEX],[TIPDGEX],[NUMDGEX],[LINDGEX])", "", False, True)
        End If

        ' MiVersion is updated before VERSION is written, so a step called next computes its own
        ' code from Cmd.
        MiVersion = Cmd

        ' Replaces the X-marked value with the new code; reaching this line is what marks the step
        ' complete.
        Sql("UPDATE VERSION SET VER = '" & Cmd & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Cmd & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Step from 607 to 608: adds three nullable columns to IMA, then records the version in the
    ''' same way as the other steps.
    ''' </summary>
    Sub Version_607_608()

        Dim Cmd As String
        Dim Prox As Integer

        Prox = Val(Mid(MiVersion, 3, 3)) + 1
        Cmd = Mid(MiVersion, 1, 2) & Format(Prox, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Cmd & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Cmd & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String

        ' The three columns DOCIMA, TIPIMA and NUMIMA are added without defaults, so existing IMA
        ' rows hold nulls in them.
        Sentencia = "ALTER TABLE IMA ADD DOCIMA CHAR(3)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE IMA ADD TIPIMA CHAR(1)"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE IMA ADD NUMIMA INTEGER"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        MiVersion = Cmd

        Sql("UPDATE VERSION SET VER = '" & Cmd & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Cmd & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Step from 606 to 607: adds FECIMA to IMA only when it is missing, then records the version.
    ''' </summary>
    Sub Version_606_607()

        Dim Cmd As String
        Dim Prox As Integer

        Prox = Val(Mid(MiVersion, 3, 3)) + 1
        Cmd = Mid(MiVersion, 1, 2) & Format(Prox, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Cmd & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Cmd & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String
        Dim DATSET As DataSet

        ' Selects IMA only to read its column list. IndexOf returns -1 when FECIMA is absent, so
        ' the ALTER runs at most once and a rerun does not depend on Iniciando7 to pass this
        ' point.
        DATSET = Sel("SELECT * FROM IMA", "", "", False, False, "", "", False)
        If DATSET.Tables(0).Columns.IndexOf("FECIMA") = -1 Then
            Sentencia = "ALTER TABLE IMA ADD FECIMA DATE"
            Sql(Arregla_Sql(Sentencia), "", False, True)
        End If

        MiVersion = Cmd

        Sql("UPDATE VERSION SET VER = '" & Cmd & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Cmd & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Step from 605 to 606: changes the schema only on SQL Server, while every engine still gets
    ''' the version update.
    ''' </summary>
    Sub Version_605_606()

        Dim Cmd As String
        Dim Prox As Integer

        Prox = Val(Mid(MiVersion, 3, 3)) + 1
        Cmd = Mid(MiVersion, 1, 2) & Format(Prox, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Cmd & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Cmd & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' On other engines no statement runs here, and the step only advances the version.
        If SqlServer Then Sql(Arregla_Sql("ALTER TABLE WCPE ADD FMEWCPE VARCHAR(35)"), "", False, True)

        MiVersion = Cmd

        Sql("UPDATE VERSION SET VER = '" & Cmd & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Cmd & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Step from 604 to 605: adds hour columns to CEN and CRR and lot and second-quantity columns
    ''' to DRR.
    ''' </summary>
    Sub Version_604_605()

        Dim Cmd As String
        Dim Prox As Integer

        Prox = Val(Mid(MiVersion, 3, 3)) + 1
        Cmd = Mid(MiVersion, 1, 2) & Format(Prox, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Cmd & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Cmd & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE CEN ADD HORCEN DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRR ADD HORCRR DECIMAL"), "", False, True)
        ' On SQL Server LOTDRR defaults to an empty string and CA2DRR to 0 for existing rows; on
        ' other engines both start null.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE DRR ADD LOTDRR VARCHAR(20) NOT NULL DEFAULT ''"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DRR ADD CA2DRR DECIMAL NOT NULL DEFAULT 0"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE DRR ADD LOTDRR VARCHAR(20)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DRR ADD CA2DRR DECIMAL"), "", False, True)
        End If

        MiVersion = Cmd

        Sql("UPDATE VERSION SET VER = '" & Cmd & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Cmd & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Step from 603 to 604: adds LOTDEN and CA2DEN to DEN with the same engine split used for DRR
    ''' in the next step.
    ''' </summary>
    Sub Version_603_604()

        Dim Cmd As String
        Dim Prox As Integer

        Prox = Val(Mid(MiVersion, 3, 3)) + 1
        Cmd = Mid(MiVersion, 1, 2) & Format(Prox, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Cmd & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Cmd & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' On SQL Server existing DEN rows get an empty lot and a zero quantity; on other engines
        ' both columns start null.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE DEN ADD LOTDEN VARCHAR(20) NOT NULL DEFAULT ''"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DEN ADD CA2DEN DECIMAL NOT NULL DEFAULT 0"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE DEN ADD LOTDEN VARCHAR(20)"), "", False, True)
            Sql(Arregla_Sql("ALTER TABLE DEN ADD CA2DEN DECIMAL"), "", False, True)
        End If

        MiVersion = Cmd

        Sql("UPDATE VERSION SET VER = '" & Cmd & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Cmd & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Step from 602 to 603: removes CETCAC from CPC and adds CETCFC to CFC.
    ''' </summary>
    Sub Version_602_603()
        Dim Cmd As String
        Dim Prox As Integer

        Prox = Val(Mid(MiVersion, 3, 3)) + 1
        Cmd = Mid(MiVersion, 1, 2) & Format(Prox, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Cmd & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Cmd & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Sentencia As String

        ' Dropping the column discards whatever CPC held in CETCAC; nothing here copies it
        ' elsewhere first.
        Sentencia = "ALTER TABLE CPC DROP COLUMN CETCAC"
        Sql(Arregla_Sql(Sentencia), "", False, True)
        ' CETCFC is a nullable VARCHAR(10), so existing CFC rows start with null.
        Sentencia = "ALTER TABLE CFC ADD CETCFC VARCHAR(10)"
        Sql(Arregla_Sql(Sentencia), "", False, True)

        MiVersion = Cmd

        Sql("UPDATE VERSION SET VER = '" & Cmd & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & Cmd & " actualizada"
        Application.DoEvents()
    End Sub

End Class
