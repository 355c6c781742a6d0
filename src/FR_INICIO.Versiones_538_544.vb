' Schema upgrade steps, one public sub per version increment from 538 to 544, all working on the
' shared MiVersion value, the SqlServer flag and the Abriendo status label. Each step follows the
' same path. It derives the next version from MiVersion, stamps the VERSION table with the current
' version prefixed by X, then logs and shows progress. It then runs its own DDL, and only at the
' end stores the new version in both MiVersion and the VERSION table. With SqlServer true, keys
' become clustered primary keys and some columns get defaults; otherwise a unique index over the
' same columns is created. When Iniciando7 is true, failing statements are skipped, so a step
' still reaches its final version write.
Imports WinSCP
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports System.IO.Ports
Imports System.Management
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Meltavia.Comun_Publico
Imports System.Security.AccessControl
Imports Newtonsoft.Json
Imports System.Net.Http
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only acts on SQL Server, where it recreates two scalar functions that total pending amounts
    ''' per account; on other engines this step just advances the version.
    ''' </summary>
    Public Sub Version_543_544()
        Dim nuevaVer As String
        Dim yearNum As Integer
        ' The next version depends only on MiVersion, not on the sub's name. For example, "AB543"
        ' slices to "543", Val gives 543, plus 1 is 544, and Format pads it to "AB544". A slice
        ' that is not numeric gives Val 0, which becomes "001".
        yearNum = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVer = Mid(MiVersion, 1, 2) & Format(yearNum, "000")
        ' The X prefix marks the step as started. The row keeps this marked value until the UPDATE
        ' at the end, so an error that escapes the sub leaves it marked.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVer & " " & Datos_Catalogo_Usuario())
        '' HACER ACTUALIZACIÓN
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & nuevaVer & ". Espere..."
        ' The wait cursor and DoEvents let the label repaint before the blocking DDL runs on the
        ' UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' This is a single-line If, so On Error Resume Next is active only when Iniciando7 is
        ' true, and then it covers the rest of the sub. A failing statement, such as adding a
        ' column that already exists, is then skipped. Otherwise the first error leaves the sub
        ' before the new version is written.
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            Dim Obj As String = "FN_PTE_CUE_CAR"
            ' The function is dropped first because CREATE FUNCTION fails when the name is taken.
            ' Its existence is checked in SYSOBJECTS with type FN.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Obj & "' AND TYPE = 'FN') DROP FUNCTION " & Obj, "", False, True)
            ' Returns the sum of DBO.FN_FAL over the account's CAR rows whose ESTCAR sorts below
            ' 'X'. ISNULL turns the NULL from an empty set into 0.
            Sql("CREATE FUNCTION " & Obj & "(@CUE VARCHAR(10)) RETURNS DECIMAL(16,4) AS BEGIN DECLARE @TOT DECIMAL(16,4) " &
            "SELECT @TOT = ISNULL(SUM(DBO.FN_FAL(CAR.IMPCAR,CAR.PAGCAR,CAR.SGACAR,CAR.GASCAR)),0) FROM CAR " &
            "    WHERE CUECAR = @CUE AND ESTCAR < 'X' RETURN @TOT END ")
            ' Same pattern as the CAR function, but over CPR and its columns.
            Obj = "FN_PTE_CUE_CPR"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & Obj & "' AND TYPE = 'FN') DROP FUNCTION " & Obj, "", False, True)
            Sql("CREATE FUNCTION " & Obj & "(@CUE VARCHAR(10)) RETURNS DECIMAL(16,4) AS BEGIN DECLARE @TOT DECIMAL(16,4) " &
            "SELECT @TOT = ISNULL(SUM(DBO.FN_FAL(CPR.IMPCPR,CPR.PAGCPR,CPR.SGACPR,CPR.GASCPR)),0) FROM CPR " &
            "    WHERE CUECPR = @CUE AND ESTCPR < 'X' RETURN @TOT END ")
        End If

        ' The in-memory version and the VERSION row end with the same value, without the X mark.
        MiVersion = nuevaVer
        Sql("UPDATE VERSION SET VER = '" & nuevaVer & "'")
        Abriendo.Text = "Nueva versión " & nuevaVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Ensures DCOMES has its 24 monthly columns, adding them only when they are absent.
    ''' </summary>
    Public Sub Version_542_543()
        Dim nuevaVer As String
        Dim yearNum As Integer
        yearNum = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVer = Mid(MiVersion, 1, 2) & Format(yearNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVer & " " & Datos_Catalogo_Usuario())
        '' HACER ACTUALIZACIÓN
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & nuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' DCOMES is read only to inspect its column set.
        Dim Ds As DataSet = Sel("SELECT * FROM DCOMES", "", "", False, False, "", "", False)
        ' TR01DCOMES stands in for the whole set: when it is present, none of the 24 columns are
        ' added.
        If Ds.Tables(0).Columns.IndexOf("TR01DCOMES") = -1 Then
            Dim s As Short
            ' On SQL Server, DEFAULT 0 lets the NOT NULL columns be added to a table that already
            ' has rows. The other branch declares NOT NULL without a default.
            If SqlServer Then
                ' Format(s, "00") pads the index, producing TR01DCOMES through TR12DCOMES here and
                ' TF01DCOMES through TF12DCOMES in the next loop.
                For s = 1 To 12
                    Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TR" & Format(s, "00") & "DCOMES DECIMAL NOT NULL DEFAULT 0"))
                Next
                For s = 1 To 12
                    Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TF" & Format(s, "00") & "DCOMES DECIMAL NOT NULL DEFAULT 0"))
                Next
            Else
                For s = 1 To 12
                    Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TR" & Format(s, "00") & "DCOMES DECIMAL NOT NULL"))
                Next
                For s = 1 To 12
                    Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TF" & Format(s, "00") & "DCOMES DECIMAL NOT NULL"))
                Next
            End If
        End If

        MiVersion = nuevaVer
        Sql("UPDATE VERSION SET VER = '" & nuevaVer & "'")
        Abriendo.Text = "Nueva versión " & nuevaVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds two date columns to CCO and creates DCOMES with its key and monthly columns.
    ''' </summary>
    Public Sub Version_541_542()
        Dim nuevaVer As String
        Dim yearNum As Integer
        yearNum = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVer = Mid(MiVersion, 1, 2) & Format(yearNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVer & " " & Datos_Catalogo_Usuario())
        '' HACER ACTUALIZACIÓN
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & nuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Both columns are nullable dates, so existing CCO rows need no value.
        Sql(Arregla_Sql("ALTER TABLE CCO ADD FECIRCCO DATE"))
        Sql(Arregla_Sql("ALTER TABLE CCO ADD FECFRCCO DATE"))

        ' DCOMES starts with only its three key columns; the 24 decimal columns are added by the
        ' loops below.
        Sql(Arregla_Sql("CREATE TABLE DCOMES ( CCODCOMES CHAR(5) NOT NULL, " _
            & " FASDCOMES CHAR(4) NOT NULL, " _
            & " ANODCOMES INT NOT NULL " _
            & " )  "))
        ' On SQL Server the key is a clustered primary key; elsewhere a unique index enforces the
        ' same uniqueness over CCODCOMES, FASDCOMES and ANODCOMES.
        If SqlServer Then
            Sql("ALTER TABLE [DCOMES] WITH NOCHECK ADD CONSTRAINT [I_DCOMES] PRIMARY KEY CLUSTERED ([CCODCOMES],[FASDCOMES],[ANODCOMES]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DCOMES] ON [DCOMES]([CCODCOMES],[FASDCOMES],[ANODCOMES])")
        End If
        ' Same column loops as in Version_542_543, giving TR01 to TR12 and TF01 to TF12, with
        ' DEFAULT 0 only on SQL Server.
        Dim s As Short
        If SqlServer Then
            For s = 1 To 12
                Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TR" & Format(s, "00") & "DCOMES DECIMAL NOT NULL DEFAULT 0"))
            Next
            For s = 1 To 12
                Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TF" & Format(s, "00") & "DCOMES DECIMAL NOT NULL DEFAULT 0"))
            Next
        Else
            For s = 1 To 12
                Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TR" & Format(s, "00") & "DCOMES DECIMAL NOT NULL"))
            Next
            For s = 1 To 12
                Sql(Arregla_Sql("ALTER TABLE DCOMES ADD TF" & Format(s, "00") & "DCOMES DECIMAL NOT NULL"))
            Next
        End If

        MiVersion = nuevaVer
        Sql("UPDATE VERSION SET VER = '" & nuevaVer & "'")
        Abriendo.Text = "Nueva versión " & nuevaVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds a name column to DAST and creates four tables: MAECCO, DASC, CVCCO and DVCCO.
    ''' </summary>
    Public Sub Version_540_541()
        Dim nuevaVer As String
        Dim yearNum As Integer
        yearNum = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVer = Mid(MiVersion, 1, 2) & Format(yearNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVer & " " & Datos_Catalogo_Usuario())
        '' HACER ACTUALIZACIÓN
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & nuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE DAST ADD NOMDAST VARCHAR(50)"))

        ' MAECCO is keyed by CLVMAECCO plus LINMAECCO, so one key value can hold several numbered
        ' lines.
        Sql(Arregla_Sql("CREATE TABLE MAECCO ( CLVMAECCO CHAR(10) NOT NULL, " _
            & " LINMAECCO INT NOT NULL, " _
            & " CCOMAECCO CHAR(5), " _
            & " FASMAECCO CHAR(4), " _
            & " PORMAECCO DECIMAL " _
            & ")  "))
        If SqlServer Then
            Sql("ALTER TABLE [MAECCO] WITH NOCHECK ADD CONSTRAINT [I_MAECCO] PRIMARY KEY CLUSTERED ([CLVMAECCO],[LINMAECCO]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_MAECCO] ON [MAECCO]([CLVMAECCO],[LINMAECCO])")
        End If

        ' DASC rows are unique per TIPDASC, ASIDASC and LINDASC, and every column is required.
        Sql(Arregla_Sql("CREATE TABLE DASC ( TIPDASC CHAR(1) NOT NULL , " _
            & " ASIDASC INT NOT NULL , " _
            & " LINDASC INT NOT NULL , " _
            & " CCODASC CHAR(5) NOT NULL , " _
            & " FASDASC CHAR(4) NOT NULL , " _
            & "IMPDASC DECIMAL NOT NULL " _
            & " ) "))
        If SqlServer Then
            Sql("ALTER TABLE [DASC] WITH NOCHECK ADD CONSTRAINT [I_DASC] PRIMARY KEY CLUSTERED ([TIPDASC],[ASIDASC],[LINDASC]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DASC] ON [DASC]([TIPDASC],[ASIDASC],[LINDASC])")
        End If

        ' CVCCO has a single-column key, NUMCVCCO.
        Sql(Arregla_Sql("CREATE TABLE CVCCO ( NUMCVCCO INT NOT NULL , " _
            & " FECCVCCO DATE NOT NULL , " _
            & " OBSCVCCO VARCHAR(65)  " _
            & " ) "))
        If SqlServer Then
            Sql("ALTER TABLE [CVCCO] WITH NOCHECK ADD CONSTRAINT [I_CVCCO] PRIMARY KEY CLUSTERED ([NUMCVCCO]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_CVCCO] ON [CVCCO]([NUMCVCCO])")
        End If

        ' DVCCO is keyed by NUMDVCCO plus LINDVCCO. IMPDVCCO is the only nullable column.
        Sql(Arregla_Sql("CREATE TABLE DVCCO ( NUMDVCCO INT NOT NULL , " _
            & " LINDVCCO INT NOT NULL , " _
            & " CCODVCCO CHAR(5) NOT NULL , " _
            & " FASDVCCO CHAR(4) NOT NULL , " _
            & "IMPDVCCO DECIMAL " _
            & " ) "))
        If SqlServer Then
            Sql("ALTER TABLE [DVCCO] WITH NOCHECK ADD CONSTRAINT [I_DVCCO] PRIMARY KEY CLUSTERED ([NUMDVCCO],[LINDVCCO]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DVCCO] ON [DVCCO]([NUMDVCCO],[LINDVCCO])")
        End If

        MiVersion = nuevaVer
        Sql("UPDATE VERSION SET VER = '" & nuevaVer & "'")
        Abriendo.Text = "Nueva versión " & nuevaVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds SPEART to ART and changes LOTART to VARCHAR(35).
    ''' </summary>
    Public Sub Version_539_540()
        Dim nuevaVer As String
        Dim yearNum As Integer
        yearNum = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVer = Mid(MiVersion, 1, 2) & Format(yearNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVer & " " & Datos_Catalogo_Usuario())
        '' HACER ACTUALIZACIÓN
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & nuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' Only SQL Server gets DEFAULT 'N'. Elsewhere the column is added without a default.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE ART ADD SPEART CHAR(1) DEFAULT 'N'"))
        Else
            Sql(Arregla_Sql("ALTER TABLE ART ADD SPEART CHAR(1)"))
        End If

        ' This statement runs on both engines and, like the rest, is skipped on error only when
        ' Iniciando7 is true.
        Sql(Arregla_Sql("ALTER TABLE ART ALTER COLUMN LOTART VARCHAR(35)"))

        MiVersion = nuevaVer
        Sql("UPDATE VERSION SET VER = '" & nuevaVer & "'")
        Abriendo.Text = "Nueva versión " & nuevaVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Changes CPTDHO in DHO to VARCHAR(65) for every database. The tables and DAC columns are
    ''' created only when Empresa("LIMSET") is true.
    ''' </summary>
    Public Sub Version_538_539()
        Dim nuevaVer As String
        Dim yearNum As Integer
        yearNum = Val(Mid(MiVersion, 3, 3)) + 1
        nuevaVer = Mid(MiVersion, 1, 2) & Format(yearNum, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nuevaVer & " " & Datos_Catalogo_Usuario())
        '' HACER ACTUALIZACIÓN
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & nuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE DHO ALTER COLUMN CPTDHO VARCHAR(65)"))

        ' When this condition is false, no S_ tables or DAC columns are created, yet the version
        ' still advances. A later run of this step will not create them.
        If Empresa("LIMSET") Then
            ' S_CPOL is keyed by NUMS_CPOL alone. CLIS_CPOL, CIAS_CPOL and FECS_CPOL are the other
            ' required columns.
            Sql(Arregla_Sql("CREATE TABLE S_CPOL ( NUMS_CPOL CHAR(15) NOT NULL , " _
                & " CLIS_CPOL INT NOT NULL , " _
                & " CIAS_CPOL INT NOT NULL , " _
                & " REFS_CPOL CHAR(20) , " _
                & " OBSS_CPOL VARCHAR(65) , " _
                & " FECS_CPOL DATE NOT NULL , " _
                & "AGES_CPOL VARCHAR(50) , " _
                & " TE1S_CPOL CHAR(15) , " _
                & " TE2S_CPOL CHAR(15) , " _
                & " EMAS_CPOL CHAR(50) , " _
                & " CONS_CPOL DECIMAL, " _
                & "CNTS_CPOL DECIMAL " _
                & " ) "))
            If SqlServer Then
                Sql("ALTER TABLE [S_CPOL] WITH NOCHECK ADD CONSTRAINT [I_S_CPOL] PRIMARY KEY CLUSTERED ([NUMS_CPOL]) ON [PRIMARY]")
            Else
                Sql("CREATE UNIQUE INDEX [I_S_CPOL] ON [S_CPOL]([NUMS_CPOL])")
            End If

            ' S_EXP is keyed by NUMS_EXP, and POLS_EXP is a required CHAR(15) column. DESS_EXP is
            ' declared as MEMO and passes through Arregla_Sql like the rest of the statement.
            Sql(Arregla_Sql("CREATE TABLE S_EXP ( NUMS_EXP CHAR(15) NOT NULL , " _
                & " POLS_EXP CHAR(15) NOT NULL , " _
                & " DESS_EXP MEMO , " _
                & " FECS_EXP DATE NOT NULL , " _
                & " HORS_EXP DECIMAL , " _
                & " APTS_EXP CHAR(1) , " _
                & " REFS_EXP CHAR(15) , " _
                & " TIPS_EXP CHAR(3) , " _
                & " ASIS_EXP CHAR(1) , " _
                & " EXCS_EXP CHAR(15), " _
                & "FRAS_EXP CHAR(1) , " _
                & " LIMS_EXP DECIMAL " _
                & " ) "))
            If SqlServer Then
                Sql("ALTER TABLE [S_EXP] WITH NOCHECK ADD CONSTRAINT [I_S_EXP] PRIMARY KEY CLUSTERED ([NUMS_EXP]) ON [PRIMARY]")
            Else
                Sql("CREATE UNIQUE INDEX [I_S_EXP] ON [S_EXP]([NUMS_EXP])")
            End If

            ' S_DEX is keyed by NUMS_DEX plus LINS_DEX. Only those two columns are required.
            Sql(Arregla_Sql("CREATE TABLE S_DEX ( NUMS_DEX CHAR(15) NOT NULL , " _
                & " LINS_DEX INT NOT NULL , " _
                & " CONS_DEX CHAR(1) , " _
                & " FECS_DEX DATE , " _
                & " HORS_DEX DECIMAL , " _
                & " USUS_DEX CHAR(10) , " _
                & " OBSS_DEX VARCHAR(65) " _
                & " ) "))
            If SqlServer Then
                Sql("ALTER TABLE [S_DEX] WITH NOCHECK ADD CONSTRAINT [I_S_DEX] PRIMARY KEY CLUSTERED ([NUMS_DEX],[LINS_DEX]) ON [PRIMARY]")
            Else
                Sql("CREATE UNIQUE INDEX [I_S_DEX] ON [S_DEX]([NUMS_DEX],[LINS_DEX])")
            End If

            ' Ten nullable DAC columns, all with the S_ prefix, are added one per statement. Under
            ' On Error Resume Next, a column that already exists fails alone without stopping the
            ' others.
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_OPEDAC INT"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_HINDAC DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_HFIDAC DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_AOPDAC CHAR(1)"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_ROCDAC CHAR(1)"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_LUGDAC VARCHAR(50)"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_LDAC CHAR(1)"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_CDAC CHAR(1)"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_FPRDAC DATE"))
            Sql(Arregla_Sql("ALTER TABLE DAC ADD S_FREDAC DATE"))
        End If

        ' Reached after every DDL statement has run or, under On Error Resume Next, been skipped.
        MiVersion = nuevaVer
        Sql("UPDATE VERSION SET VER = '" & nuevaVer & "'")
        Abriendo.Text = "Nueva versión " & nuevaVer & " actualizada"
        Application.DoEvents()

    End Sub

End Class
