' Adds seven database upgrade steps to the form, each moving the schema forward by one version.
' Every step reads the current version from MiVersion, writes the old version back to VERSION with
' an 'X' prefix, logs the step through Depura and shows progress in Abriendo. It then runs its
' ALTER, CREATE or DROP statements through Sql, most of them passed through Arregla_Sql first, and
' finally stores the new version in both MiVersion and VERSION. The SqlServer flag chooses between
' SQL Server-specific statements (defaults, constraints, clustered keys) and simpler ones for the
' other engine. Because each step computes its target from MiVersion rather than from its own
' name, the steps must run in ascending order, starting from the matching version.
Imports System.Drawing.Text
Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports Meltavia.Claves
Imports Meltavia.Comun
Imports System.Net.Mail
Imports System.ServiceProcess
Imports Meltavia.Comun_Publico
Imports Meltavia.Datos
Imports CrystalDecisions.CrystalReports.Engine
Imports WinSCP
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds client and supplier block flags to ART and seeds both flags from the existing BLQART
    ''' value.
    ''' </summary>
    Sub Version_676_677()
        Dim NVer As String
        Dim Version As Integer

        ' Characters 3 to 5 of MiVersion are the numeric part, and the first two are kept as a
        ' prefix. For example, "xx676" gives 676 + 1 = 677 and NVer "xx677". A numeric part of
        ' "999" becomes "1000", which makes NVer one character longer. A numeric part that Val
        ' cannot read counts as 0, giving "001".
        Version = CInt(Val(Mid$(MiVersion, 3, 3)) + 1)
        NVer = Mid$(MiVersion, 1, 2) & Format$(Version, "000")
        ' Marks VERSION with 'X' plus the old version before any change. If the step stops before
        ' the final UPDATE, VERSION keeps this marked value.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer &
                       ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are skipped only when Iniciando7 is set. Otherwise a failing statement leaves the
        ' sub, and MiVersion and the 'X' mark stay unchanged.
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CO1 ADD CAMCO1 DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PA1 ADD CAMPA1 DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD BLQCLIART CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD BLQPROART CHAR(1)"), "", False, True)
        ' Must run after both columns are added. Existing articles then keep their old block state
        ' for both clients and suppliers.
        Sql("UPDATE ART SET BLQCLIART = BLQART, BLQPROART = BLQART", "", False, True)
        ' MiVersion is updated before the next step runs, because that step derives its own target
        ' version from this value.
        MiVersion = NVer
        Sql("UPDATE VERSION SET VER = '" & NVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the TACVEI flag column to VEI.
    ''' </summary>
    Sub Version_675_676()
        Dim NVer As String
        Dim Version As Integer

        Version = CInt(Val(Mid$(MiVersion, 3, 3)) + 1)
        NVer = Mid$(MiVersion, 1, 2) & Format$(Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer &
                       ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Only SQL Server gets NOT NULL DEFAULT 'N'. On the other engine the column is nullable
        ' with no default, so existing rows hold null there.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE VEI ADD TACVEI CHAR(1) NOT NULL DEFAULT 'N'"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE VEI ADD TACVEI CHAR(1)"), "", False, True)
        End If
        MiVersion = NVer
        Sql("UPDATE VERSION SET VER = '" & NVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Replaces the single DTTWDPE column of WDPE with three decimal columns, DT1WDPE to DT3WDPE.
    ''' </summary>
    Sub Version_674_675()
        Dim NVer As String
        Dim Version As Integer

        Version = CInt(Val(Mid$(MiVersion, 3, 3)) + 1)
        NVer = Mid$(MiVersion, 1, 2) & Format$(Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer &
                       ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server, the default bound to DTTWDPE is unbound before the column is dropped on
        ' the next line.
        If SqlServer Then Sql("EXEC sp_unbindefault 'WDPE.DTTWDPE'", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE WDPE DROP COLUMN DTTWDPE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE WDPE ADD DT1WDPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE WDPE ADD DT2WDPE DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE WDPE ADD DT3WDPE DECIMAL"), "", False, True)
        If SqlServer Then
            ' Binds the DEF_CERO default object to each new column, on SQL Server only. On the
            ' other engine the new columns get no default.
            Sql("exec SP_BINDEFAULT DEF_CERO,'WDPE.DT1WDPE'", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_CERO,'WDPE.DT2WDPE'", "", False, True)
            Sql("exec SP_BINDEFAULT DEF_CERO,'WDPE.DT3WDPE'", "", False, True)
        End If
        MiVersion = NVer
        Sql("UPDATE VERSION SET VER = '" & NVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Removes CODTARCLA from CLA and drops the TARCLI and TAR tables, then adds OF3CLA and OF4CLA
    ''' to CLA.
    ''' </summary>
    Sub Version_673_674()
        Dim NVer As String
        Dim Version As Integer
        Dim Q As DataSet

        Version = CInt(Val(Mid$(MiVersion, 3, 3)) + 1)
        NVer = Mid$(MiVersion, 1, 2) & Format$(Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer &
                       ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' SQL Server will not drop a column that still has a default constraint. The
            ' constraint name is looked up among CLA's child objects by matching CODTARCLA, and
            ' the first match is dropped before the column.
            Q = Sel("SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('CLA') AND NAME LIKE '%CODTARCLA%'", "", "", False, False, "", "", False)
            If Q.Tables(0).Rows.Count > 0 Then Sql("ALTER TABLE CLA DROP CONSTRAINT " & Q.Tables(0).Rows(0)(0), "", False, True)
        End If
        Sql(Arregla_Sql("ALTER TABLE CLA DROP COLUMN CODTARCLA"), "", False, True)
        ' Drops the tables that the 670→671 and 671→672 steps created, together with any rows they
        ' hold.
        Sql("DROP TABLE TARCLI", "", False, True)
        Sql("DROP TABLE TAR", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLA ADD OF3CLA CHAR(15)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLA ADD OF4CLA DECIMAL"), "", False, True)
        MiVersion = NVer
        Sql("UPDATE VERSION SET VER = '" & NVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds columns to CLI, PRO, DES, DF1 and CFP.
    ''' </summary>
    Sub Version_672_673()
        Dim NVer As String
        Dim Version As Integer

        Version = CInt(Val(Mid$(MiVersion, 3, 3)) + 1)
        NVer = Mid$(MiVersion, 1, 2) & Format$(Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer &
                       ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CLI ADD HORCLI VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD HORPRO VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DES ADD DESPORDES DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD DF2DF1 CHAR(15)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD DESCOSDF1 DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD DESPORDF1 DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF1 ADD VARDF1 CHAR(1)"), "", False, True)
        ' On SQL Server, IMPDF1 gets a default of 'S'. On the other engine it gets no default.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE DF1 ADD IMPDF1 CHAR(1) DEFAULT 'S'"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE DF1 ADD IMPDF1 CHAR(1)"), "", False, True)
        End If
        Sql(Arregla_Sql("ALTER TABLE CFP ADD DOCCFACFP CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFP ADD TIPCFACFP CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFP ADD NUMCFACFP INTEGER"), "", False, True)
        MiVersion = NVer
        Sql("UPDATE VERSION SET VER = '" & NVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Rebuilds TARCLI with an INTEGER TARTARCLI and changes CLA.CODTARCLA from CHAR(1) to INTEGER.
    ''' </summary>
    Sub Version_671_672()
        Dim NVer As String
        Dim Version As Integer
        Dim Q As DataSet

        Version = CInt(Val(Mid$(MiVersion, 3, 3)) + 1)
        NVer = Mid$(MiVersion, 1, 2) & Format$(Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer &
                       ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '672
        Dim Sql1 As String
        ' TARCLI is dropped and created again, not altered, so any rows written under the previous
        ' step's layout are lost.
        Sql("DROP TABLE TARCLI", "", False, True)
        Sql1 = "CREATE TABLE TARCLI(CLITARCLI INTEGER NOT NULL,TARTARCLI INTEGER NOT NULL," &
               "ORDTARCLI INTEGER NOT NULL,OBSTARCLI MEMO NOT NULL)"
        If Not SqlServer Then
            Sql1 = Replace(Sql1, "DEFAULT (0)", "")
        End If
        Sql(Arregla_Sql(Sql1), "", False, True)
        If SqlServer Then
            ' SQL Server gets a clustered primary key on (CLITARCLI, TARTARCLI). The other engine
            ' gets a unique index with the same name and columns, so the pair stays unique either
            ' way.
            Sql("ALTER TABLE [TARCLI] WITH NOCHECK ADD CONSTRAINT [I_TARCLI] PRIMARY KEY CLUSTERED " &
                "([CLITARCLI],[TARTARCLI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_TARCLI] ON [TARCLI]([CLITARCLI],[TARTARCLI])", "", False, True)
        End If
        If SqlServer Then
            ' Same constraint lookup as in the 673→674 step, so the column drop below can succeed
            ' on SQL Server.
            Q = Sel("SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('CLA') AND NAME LIKE '%CODTARCLA%'", "", "", False, False, "", "", False)
            If Q.Tables(0).Rows.Count > 0 Then Sql("ALTER TABLE CLA DROP CONSTRAINT " & Q.Tables(0).Rows(0)(0), "", False, True)
        End If
        ' Changes the type by dropping and re-adding the column, so existing CODTARCLA values are
        ' discarded. On SQL Server, rows get 0; on the other engine they are left without a value.
        Sql(Arregla_Sql("ALTER TABLE CLA DROP COLUMN CODTARCLA"), "", False, True)
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CODTARCLA INTEGER NOT NULL DEFAULT 0"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CODTARCLA INTEGER"), "", False, True)
        End If
        MiVersion = NVer
        Sql("UPDATE VERSION SET VER = '" & NVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens two serial-number columns, creates the TAR and TARCLI tables with their keys, and
    ''' adds CODTARCLA to CLA plus two columns to DMO.
    ''' </summary>
    Sub Version_670_671()
        Dim NVer As String
        Dim Version As Integer
        Version = CInt(Val(Mid$(MiVersion, 3, 3)) + 1)
        NVer = Mid$(MiVersion, 1, 2) & Format$(Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NVer & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NVer &
                       ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        '671
        Sql("ALTER TABLE CLN ALTER COLUMN SRECLN VARCHAR(30)", "", False, True)
        Sql("ALTER TABLE PRM ALTER COLUMN SREPRM VARCHAR(30)", "", False, True)
        Dim Sql1 As String
        ' TAR is keyed by CODTAR alone. FEITAR and FEFTAR are required dates.
        Sql1 = "CREATE TABLE TAR(CODTAR INTEGER NOT NULL,DESTAR VARCHAR(35),FEITAR DATE NOT NULL," &
               "FEFTAR DATE NOT NULL)"
        If Not SqlServer Then
            Sql1 = Replace(Sql1, "DEFAULT (0)", "")
        End If
        Sql(Arregla_Sql(Sql1), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [TAR] WITH NOCHECK ADD CONSTRAINT [I_TAR] PRIMARY KEY CLUSTERED " &
                "([CODTAR]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_TAR] ON [TAR]([CODTAR])", "", False, True)
        End If
        ' In this first layout TARTARCLI is CHAR(15). The 671→672 step replaces it with an INTEGER
        ' column.
        Sql1 = "CREATE TABLE TARCLI(CLITARCLI INTEGER NOT NULL,TARTARCLI CHAR(15) NOT NULL," &
               "ORDTARCLI INT NOT NULL,OBSTARCLI MEMO NOT NULL)"
        If Not SqlServer Then
            Sql1 = Replace(Sql1, "DEFAULT (0)", "")
        End If
        Sql(Arregla_Sql(Sql1), "", False, True)
        ' As with TAR, SQL Server gets a clustered primary key and the other engine a unique index
        ' on the same pair of columns.
        If SqlServer Then
            Sql("ALTER TABLE [TARCLI] WITH NOCHECK ADD CONSTRAINT [I_TARCLI] PRIMARY KEY " & "CLUSTERED ([CLITARCLI],[TARTARCLI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_TARCLI] ON [TARCLI]([CLITARCLI],[TARTARCLI])", "", False, True)
        End If
        If SqlServer Then
            ' On SQL Server, existing CLA rows get an empty string in CODTARCLA. On the other
            ' engine the column is nullable with no default.
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CODTARCLA CHAR(1) NOT NULL DEFAULT ''"), "", False, True)
        Else
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CODTARCLA CHAR(1)"), "", False, True)
        End If
        ' Adds the CAJDMO and UNICAJDMO integer columns to DMO.
        Sql(Arregla_Sql("ALTER TABLE DMO ADD CAJDMO INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DMO ADD UNICAJDMO INTEGER"), "", False, True)
        MiVersion = NVer
        Sql("UPDATE VERSION SET VER = '" & NVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NVer & " actualizada"
        Application.DoEvents()
    End Sub
End Class
