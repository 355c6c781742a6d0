' Steps the database schema forward one version per call, from the 1018 level to 1025. Each
' Version_ sub follows the same pattern. It derives the next version code from MiVersion and
' stores an X-prefixed copy of the current code in VERSION.VER. It then runs its own schema
' statements, and finally writes the new code to both MiVersion and VER. Each sub reads MiVersion
' as left by the previous one, so they must run one at a time in ascending order. Progress is
' shown in the Abriendo label, with Application.DoEvents letting the form repaint between steps.
Imports System.Windows.Forms
Imports System.Drawing.Image
Imports System.Management
Imports Microsoft.VisualBasic.FileIO

Imports System.Environment
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.DataRowCollection
Imports System.Data
Imports System.IO.Ports
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.ServiceProcess
Imports System.IO.StreamReader
Imports System.Net.WebRequestMethods
Imports WinSCP
Imports Crystal_Meltavia
Imports Meltavia.FR_INICIO

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ' PARTE 30

    Public Sub Version_1024_1025()
        Dim Ver_Nue As String
        Dim Pos As Integer

        ' Characters 3 to 6 of MiVersion are read as the number and the first two are kept as a
        ' prefix; for "011024", Mid$ gives "1024", Pos becomes 1025 and Ver_Nue is "011025". A
        ' version string shorter than three characters makes Val see an empty string and return 0,
        ' giving the prefix plus "0001".
        Pos = Val(Mid$(MiVersion, 3, 4)) + 1
        Ver_Nue = Mid$(MiVersion, 1, 2) & Format(Pos, "0000")

        ' Before any schema change, VER holds "X" plus the old code, so a run that stops partway
        ' leaves that marker instead of the new version.
        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nue & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nue & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Only while Iniciando7 is true is each failing statement skipped so the rest still run;
        ' otherwise any error raised leaves the sub with VER still carrying the X marker.
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' ART is altered only when Se_Sustituye_Tabla reports False for it; this widening to 150
        ' characters repeats the one made in the 1023 to 1024 step.
        If Not Se_Sustituye_Tabla("ART") Then
            sql("ALTER TABLE ART ALTER COLUMN DETIART VARCHAR(150)", "", False, True)
        End If

        ' MiVersion must be updated here, because the next Version_ sub derives its own target
        ' from it.
        MiVersion = Ver_Nue
        sql("UPDATE VERSION SET VER = '" & Ver_Nue & "'", "")

        Abriendo.Text = "Nueva versión " & Ver_Nue & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds five 65-character text columns to ETIEAN and widens five ART text columns to 150
    ''' characters.
    ''' </summary>
    Public Sub Version_1023_1024()
        Dim sqlejec, Ver_Nue As String
        Dim Pos As Integer

        Pos = Val(Mid$(MiVersion, 3, 4)) + 1
        Ver_Nue = Mid$(MiVersion, 1, 2) & Format(Pos, "0000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nue & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nue & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' These statements go through Arregla_Sql before execution, while the ART alterations
        ' below are sent to sql unchanged with two extra arguments.
        sqlejec = Arregla_Sql("ALTER TABLE ETIEAN ADD DETICART VARCHAR(65)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ETIEAN ADD DETIICART VARCHAR(65)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ETIEAN ADD DETIFCART VARCHAR(65)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ETIEAN ADD DETIACART VARCHAR(65)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ETIEAN ADD DETIOCART VARCHAR(65)")
        sql(sqlejec, "")


        ' All five ART columns are widened together, and only under the same Se_Sustituye_Tabla
        ' check used for the single column in the next step.
        If Not Se_Sustituye_Tabla("ART") Then
            sql("ALTER TABLE ART ALTER COLUMN DETIART VARCHAR(150)", "", False, True)
            sql("ALTER TABLE ART ALTER COLUMN DETIIART VARCHAR(150)", "", False, True)
            sql("ALTER TABLE ART ALTER COLUMN DETIFART VARCHAR(150)", "", False, True)
            sql("ALTER TABLE ART ALTER COLUMN DETITART VARCHAR(150)", "", False, True)
            sql("ALTER TABLE ART ALTER COLUMN DETIOART VARCHAR(150)", "", False, True)
        End If

        MiVersion = Ver_Nue
        sql("UPDATE VERSION SET VER = '" & Ver_Nue & "'", "")

        Abriendo.Text = "Nueva versión " & Ver_Nue & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates and seeds the UBI table, adds ART fields on SQL Server, widens ART and ARA location
    ''' columns, and adds an integer UBI column to CRC, CPC, CAC and CFC.
    ''' </summary>
    Public Sub Version_1022_1023()
        Dim sqlejec, Ver_Nue As String
        Dim Pos As Integer

        Pos = Val(Mid$(MiVersion, 3, 4)) + 1
        Ver_Nue = Mid$(MiVersion, 1, 2) & Format(Pos, "0000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nue & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nue & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        sqlejec = Arregla_Sql("ALTER TABLE AGV ADD RESVISAGV CHAR(1)")
        sql(sqlejec, "")

        ' UBI has two NOT NULL columns, so every inserted row needs both a code and a description.
        sqlejec = Arregla_Sql("CREATE TABLE UBI ( CODUBI INTEGER NOT NULL , " & _
                                                " DESUBI VARCHAR(65) NOT NULL )")
        sql(sqlejec, "")

        ' On SQL Server, CODUBI becomes a clustered primary key, while other engines get a unique
        ' index under the same name I_UBI; both reject duplicate codes.
        If SqlServer Then
            sql("ALTER TABLE [UBI] WITH NOCHECK ADD CONSTRAINT [I_UBI] PRIMARY KEY  CLUSTERED ([CODUBI]) ON [PRIMARY]", "")
        Else
            sql("CREATE UNIQUE INDEX [I_UBI] ON [UBI]([CODUBI])", "")
        End If

        ' Seeds codes 1 through 100, all with the same description. With the key or index above, a
        ' second run would hit duplicate-key errors on these inserts.
        For I As Integer = 1 To 100
            sql("INSERT INTO UBI(CODUBI,DESUBI) VALUES (" & I & ",'PREPARACIÓN PEDIDOS')", "")
        Next

        ' ARANART and ORDPREART are added only when both SqlServer is true and ART is not being
        ' replaced; other engines skip them entirely.
        If SqlServer Then
            If Not Se_Sustituye_Tabla("ART") Then
                sqlejec = Arregla_Sql("ALTER TABLE ART ADD ARANART VARCHAR(20)")
                sql(sqlejec, "")
                sqlejec = Arregla_Sql("ALTER TABLE ART ADD ORDPREART CHAR(1)")
                sql(sqlejec, "")
            End If
        End If

        ' Unlike the ART additions above, these widenings to 20 characters run on every engine and
        ' without the Se_Sustituye_Tabla check.
        sqlejec = Arregla_Sql("ALTER TABLE ART ALTER COLUMN LOCART VARCHAR(20)")
        sql(sqlejec, "")
        sqlejec = Arregla_Sql("ALTER TABLE ARA ALTER COLUMN LOCARA VARCHAR(20)")
        sql(sqlejec, "")

        ' Each header table gets a nullable integer column, so existing rows start with no UBI
        ' value.
        sqlejec = Arregla_Sql("ALTER TABLE CRC ADD UBICRC INTEGER")
        sql(sqlejec, "")
        sqlejec = Arregla_Sql("ALTER TABLE CPC ADD UBICPC INTEGER")
        sql(sqlejec, "")
        sqlejec = Arregla_Sql("ALTER TABLE CAC ADD UBICAC INTEGER")
        sql(sqlejec, "")
        sqlejec = Arregla_Sql("ALTER TABLE CFC ADD UBICFC INTEGER")
        sql(sqlejec, "")

        MiVersion = Ver_Nue
        sql("UPDATE VERSION SET VER = '" & Ver_Nue & "'", "")

        Abriendo.Text = "Nueva versión " & Ver_Nue & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds a single integer column, CODALMENV, to ENV.
    ''' </summary>
    Public Sub Version_1021_1022()
        Dim sqlejec, Ver_Nue As String
        Dim Pos As Integer

        Pos = Val(Mid$(MiVersion, 3, 4)) + 1
        Ver_Nue = Mid$(MiVersion, 1, 2) & Format(Pos, "0000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nue & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nue & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' The column is nullable, so existing ENV rows are left with no value.
        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD CODALMENV INTEGER")
        sql(sqlejec, "")

        MiVersion = Ver_Nue
        sql("UPDATE VERSION SET VER = '" & Ver_Nue & "'", "")

        Abriendo.Text = "Nueva versión " & Ver_Nue & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds one single-character column to CPC and seven to ENV, named PRILENV through PRIDENV.
    ''' </summary>
    Public Sub Version_1020_1021()
        Dim sqlejec, Ver_Nue As String
        Dim Pos As Integer

        Pos = Val(Mid$(MiVersion, 3, 4)) + 1
        Ver_Nue = Mid$(MiVersion, 1, 2) & Format(Pos, "0000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nue & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nue & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' All eight columns are nullable CHAR(1), so existing rows get no value until written.
        sqlejec = Arregla_Sql("ALTER TABLE CPC ADD PRIENVCPC CHAR(1)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD PRILENV CHAR(1)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD PRIMENV CHAR(1)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD PRIXENV CHAR(1)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD PRIJENV CHAR(1)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD PRIVENV CHAR(1)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD PRISENV CHAR(1)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE ENV ADD PRIDENV CHAR(1)")
        sql(sqlejec, "")

        MiVersion = Ver_Nue
        sql("UPDATE VERSION SET VER = '" & Ver_Nue & "'", "")

        Abriendo.Text = "Nueva versión " & Ver_Nue & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds quantity and weight columns to both HCLI and HPRO.
    ''' </summary>
    Public Sub Version_1019_1020()
        Dim sqlejec, Ver_Nue As String
        Dim Pos As Integer

        Pos = Val(Mid$(MiVersion, 3, 4)) + 1
        Ver_Nue = Mid$(MiVersion, 1, 2) & Format(Pos, "0000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nue & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nue & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' DECIMAL is given with no precision or scale, so each engine applies its own default; on
        ' SQL Server that is (18,0).
        sqlejec = Arregla_Sql("ALTER TABLE HCLI ADD CANHCLI DECIMAL")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE HPRO ADD CANHPRO DECIMAL")
        sql(sqlejec, "")


        sqlejec = Arregla_Sql("ALTER TABLE HCLI ADD PESHCLI DECIMAL")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE HPRO ADD PESHPRO DECIMAL")
        sql(sqlejec, "")

        MiVersion = Ver_Nue
        sql("UPDATE VERSION SET VER = '" & Ver_Nue & "'", "")

        Abriendo.Text = "Nueva versión " & Ver_Nue & " actualizada"
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Adds fifteen defaulted code columns to CORTC, three to DORTT, five text columns to CFA, and
    ''' a lot column to each of HCLI and HPRO.
    ''' </summary>
    Public Sub Version_1018_1019()
        Dim sqlejec, Ver_Nue As String
        Dim Pos As Integer

        Pos = Val(Mid$(MiVersion, 3, 4)) + 1
        Ver_Nue = Mid$(MiVersion, 1, 2) & Format(Pos, "0000")

        sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nue & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nue & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' On SQL Server, a NOT NULL column can be added to a table that already has rows only with
        ' a DEFAULT, which here fills those rows. Each of the three PR groups gets T1 to T5 set to
        ' '001' to '005'.
        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T1PR1CORTC CHAR(3) NOT NULL DEFAULT '001'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T2PR1CORTC CHAR(3) NOT NULL DEFAULT '002'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T3PR1CORTC CHAR(3) NOT NULL DEFAULT '003'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T4PR1CORTC CHAR(3) NOT NULL DEFAULT '004'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T5PR1CORTC CHAR(3) NOT NULL DEFAULT '005'")
        sql(sqlejec, "")


        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T1PR2CORTC CHAR(3) NOT NULL DEFAULT '001'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T2PR2CORTC CHAR(3) NOT NULL DEFAULT '002'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T3PR2CORTC CHAR(3) NOT NULL DEFAULT '003'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T4PR2CORTC CHAR(3) NOT NULL DEFAULT '004'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T5PR2CORTC CHAR(3) NOT NULL DEFAULT '005'")
        sql(sqlejec, "")


        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T1PR3CORTC CHAR(3) NOT NULL DEFAULT '001'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T2PR3CORTC CHAR(3) NOT NULL DEFAULT '002'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T3PR3CORTC CHAR(3) NOT NULL DEFAULT '003'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T4PR3CORTC CHAR(3) NOT NULL DEFAULT '004'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CORTC ADD T5PR3CORTC CHAR(3) NOT NULL DEFAULT '005'")
        sql(sqlejec, "")


        ' Existing DORTT rows take 'P' as their state, an empty PRENDORTT, and '000' in TRADORTT.
        sqlejec = Arregla_Sql("ALTER TABLE DORTT ADD ESTDORTT CHAR(1) NOT NULL DEFAULT 'P'")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE DORTT ADD PRENDORTT VARCHAR(20) NOT NULL DEFAULT ''")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE DORTT ADD TRADORTT CHAR(3) NOT NULL DEFAULT '000'")
        sql(sqlejec, "")


        ' The CFA additions are nullable text columns of differing widths, so existing rows keep
        ' no value in them.
        sqlejec = Arregla_Sql("ALTER TABLE CFA ADD SALDESCFA VARCHAR(10)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CFA ADD SAEMATCFA VARCHAR(15)")
        sql(sqlejec, "")

        sqlejec = Arregla_Sql("ALTER TABLE CFA ADD SAEDESCFA VARCHAR(15)")
        sql(sqlejec, "")


        sqlejec = Arregla_Sql("ALTER TABLE CFA ADD DVRGANCFA VARCHAR(6)")
        sql(sqlejec, "")
        sqlejec = Arregla_Sql("ALTER TABLE CFA ADD CDOGANCFA VARCHAR(6)")
        sql(sqlejec, "")


        ' HCLI and HPRO each get a 20-character lot column, adding to the quantity and weight
        ' columns from the 1019 to 1020 step.
        sqlejec = Arregla_Sql("ALTER TABLE HCLI ADD LOTHCLI VARCHAR(20)")
        sql(sqlejec, "")
        sqlejec = Arregla_Sql("ALTER TABLE HPRO ADD LOTHPRO VARCHAR(20)")
        sql(sqlejec, "")

        ' Writing the plain new code over the X marker is the last database step, so VER shows the
        ' new version only if execution reaches this line.
        MiVersion = Ver_Nue
        sql("UPDATE VERSION SET VER = '" & Ver_Nue & "'", "")

        Abriendo.Text = "Nueva versión " & Ver_Nue & " actualizada"
        Application.DoEvents()

    End Sub


End Class
