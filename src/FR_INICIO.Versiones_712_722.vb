' Database schema upgrade steps on the start-up form, each public sub moving the stored schema
' version forward by exactly one number. Every step follows the same path: it derives the target
' version from the shared MiVersion field, marks the VERSION row with an X prefix, logs through
' Depura and shows progress on the Abriendo label. It then runs its DDL through Sql, often via
' Arregla_Sql, branching on SqlServer where the two engines need different statements, and finally
' stores the new version in both MiVersion and the VERSION table. Steps must run in ascending
' order, since each reads the version left by the previous one and later steps reshape tables
' created earlier: ARAHIS is created, then extended, then dropped and rebuilt. Statement errors
' are ignored only while Iniciando7 is true.
Imports Microsoft.Kiota.Abstractions
Imports Microsoft.PointOfService

Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Net.Mail
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports Microsoft.Reporting
Imports Microsoft.Reporting.WinForms
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form
    Public Sub Version_721_722()
        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        ' The three characters from position 3 are read as a number and incremented, while the
        ' first two characters are kept as they are. For example, "07721" gives 722 and the new
        ' version "07722". Format "000" keeps leading zeros, so "07009" becomes "07010".
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        ' The X prefix marks the upgrade as in progress. It is replaced only by the final UPDATE
        ' at the end of this sub. If an error escapes while Iniciando7 is false, the row keeps the
        ' X and MiVersion keeps the old value.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        ' The catalog name is shown together with both versions. DoEvents then lets the label and
        ' the wait cursor repaint before the blocking DDL starts.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' This is a single-line If, so On Error Resume Next takes effect only when Iniciando7 is
        ' true. Otherwise the first failing statement raises out of the sub, and neither the
        ' version nor the final label is updated.
        If Iniciando7 Then On Error Resume Next

        Dim Sql1 As String
        ' ETIEAN is created without a key. Uniqueness of CODETIEAN is added by the engine-specific
        ' statement below.
        Sql1 = "CREATE TABLE ETIEAN (" &
           " CODETIEAN INTEGER NOT NULL , " &
           " USUETIEAN CHAR(10) NOT NULL , " &
           " CODART VARCHAR(30) , " &
           " EANART VARCHAR(30) , " &
           " DESART VARCHAR(65) , " &
           " DESAR1 VARCHAR(65) , " &
           " DESAR2 VARCHAR(65) , " &
           " PV1ART DECIMAL , " &
           " PV2ART DECIMAL , " &
           " PV3ART DECIMAL , " &
           " PV4ART DECIMAL , " &
           " PROART INTEGER , " &
           " TALART CHAR(2) , " &
           " NOMTAL CHAR(3) , " &
           " ABRTAL CHAR(10) , " &
           " NOMFA1 VARCHAR(35) , " &
           " NOMFA2 VARCHAR(35) , " &
           " NOMFA3 VARCHAR(35) , " &
           " NOMFA4 VARCHAR(35) , " &
           " NOMFA5 VARCHAR(35) , " &
           " NOMFA6 VARCHAR(35) , " &
           " NOMCLR VARCHAR(15) , " &
           " CO1ART VARCHAR(30) , " &
           " CANART INTEGER , " &
           " FECHA DATETIME , " &
           " IMPART CHAR(1) , " &
           " DOC CHAR(3) , " &
           " TIP CHAR(1) , " &
           " NUM INTEGER , " &
           " LIN INTEGER , " &
           " PRE DECIMAL , " &
           " CLIETI INTEGER , " &
           " DESETI VARCHAR(50) , " &
           " DIRETI VARCHAR(50) , " &
           " POBETI VARCHAR(35) , " &
           " CPOETI VARCHAR(8) , " &
           " PROETI VARCHAR(25) , " &
           " PAIETI VARCHAR(50) , " &
           " MERETI VARCHAR(35) , " &
           " PORETI CHAR(1) , " &
           " NBUETI INTEGER , " &
           " FMEETI VARCHAR(35) , " &
           " DIEETI INTEGER , " &
           " BULTO INTEGER , " &
           " TXT VARCHAR(65) , " &
           " SRE VARCHAR(50) , " &
           " NRE VARCHAR(50) , " &
           " LOT VARCHAR(20) , " &
           " NOMPRO VARCHAR(50) , " &
           " ALO VARCHAR(50) , " &
           " TE1 VARCHAR(50) , " &
           " FAMART INTEGER , " &
           " NOMFAM VARCHAR(50) , " &
           " LT1ART VARCHAR(10) , " &
           " SRECLN VARCHAR(20) , " &
           " DES130ETX VARCHAR(30) , " &
           " DES235ETX VARCHAR(35) , " &
           " CANLOTETX DECIMAL , " &
           " PESETX DECIMAL , " &
           " CAD DATETIME )"
        Sql(Arregla_Sql(Sql1))

        ' SQL Server gets a clustered primary key constraint, and other engines get a unique index
        ' with the same name on the same column. Either way, duplicate CODETIEAN values are
        ' rejected.
        If SqlServer Then
            Sql("ALTER TABLE [ETIEAN] WITH NOCHECK ADD CONSTRAINT [I_ETIEAN] PRIMARY KEY CLUSTERED ([CODETIEAN]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_ETIEAN] ON [ETIEAN]([CODETIEAN])")
        End If

        ' MiVersion is updated before the table so that the next step in the chain derives its own
        ' target from the new value.
        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        ' The final label omits the catalog name and reports only the version reached.
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step that redefines FAUETI.CLIFAUETI as an INTEGER column and, on SQL Server only, fills
    ''' empty DMO totals.
    ''' </summary>
    Public Sub Version_720_721()
        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Sql1 As String
        ' The column is dropped and added again rather than altered, so it ends up INTEGER
        ' whatever its previous type was. Every existing row is left with NULL in it.
        Sql1 = "ALTER TABLE FAUETI DROP COLUMN CLIFAUETI"
        Sql(Arregla_Sql(Sql1))

        Sql1 = "ALTER TABLE FAUETI ADD CLIFAUETI INTEGER"
        Sql(Arregla_Sql(Sql1))

        ' The DMO total fill uses ISNULL and trigger syntax that are issued only on SQL Server, so
        ' other engines skip it.
        If SqlServer Then
            Rellena_Totales_DMO()
        End If

        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Fills TOTDMO from quantity times unit cost with TR_DMO_UPD switched off, so the bulk update
    ''' does not fire that trigger on every row.
    ''' </summary>
    Private Sub Rellena_Totales_DMO()
        Sql("ALTER TABLE DMO DISABLE TRIGGER TR_DMO_UPD")
        Try
            ' Only rows whose total is NULL or 0 are touched, which keeps totals that already have
            ' a value. For example, CANDMO 3 and UPCDMO 2.5 give TOTDMO 7.5.
            Sql("UPDATE DMO SET TOTDMO = CANDMO * UPCDMO WHERE ISNULL(TOTDMO,0) = 0")
        Finally
            ' Finally re-enables the trigger even if the UPDATE throws. The DISABLE statement sits
            ' outside the Try, so a failure there skips this block.
            Sql("ALTER TABLE DMO ENABLE TRIGGER TR_DMO_UPD")
        End Try
    End Sub

    Public Sub Version_719_720()
        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' On SQL Server the old I_CES constraint is dropped before CLICES is added, and CLICES is
        ' declared NOT NULL DEFAULT 0 so existing rows receive 0. The unique index is then rebuilt
        ' on ARTCES plus CLICES, which allows one row per article for each CLICES value.
        If SqlServer Then
            Sql("ALTER TABLE CES DROP CONSTRAINT I_CES")
            Sql("ALTER TABLE CES ADD CLICES INTEGER NOT NULL DEFAULT 0")
            Sql("CREATE UNIQUE INDEX [I_CES] ON [CES]([ARTCES],[CLICES])")
        Else
            ' Other engines only gain a nullable CLICES column. Their existing I_CES index is left
            ' unchanged.
            Sql("ALTER TABLE CES ADD CLICES INTEGER")
        End If

        MiVersion = MiNuevaVersion
        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    Public Sub Version_718_719()

        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' ARAHIS from the two previous steps is dropped and recreated, so any history rows stored
        ' in it are discarded.
        Sql(Arregla_Sql("DROP TABLE ARAHIS"))

        Dim SqlArg1 As String
        ' The rebuilt table puts date and hour first and includes the UPCAARAHIS and PMCAARAHIS
        ' columns from the previous step, now as NOT NULL.
        SqlArg1 = "CREATE TABLE ARAHIS(" &
           "FECARAHIS DATE NOT NULL," &
           "HORARAHIS DECIMAL NOT NULL," &
           "ARTARAHIS VARCHAR(15) NOT NULL," &
           "ALMARAHIS INTEGER NOT NULL," &
           "LOTARAHIS VARCHAR(20) NOT NULL," &
           "ENTARAHIS DECIMAL NOT NULL," &
           "SALARAHIS DECIMAL NOT NULL," &
           "INIARAHIS DECIMAL NOT NULL," &
           "PESARAHIS DECIMAL NOT NULL," &
           "PEIARAHIS DECIMAL NOT NULL," &
           "UPCARAHIS DECIMAL NOT NULL," &
           "UPCAARAHIS DECIMAL NOT NULL," &
           "PMCAARAHIS DECIMAL NOT NULL," &
           "OBSARAHIS VARCHAR(40))"
        If SqlServer = False Then SqlArg1 = Replace(SqlArg1, "DEFAULT (0)", "")
        Sql(Arregla_Sql(SqlArg1))

        If SqlServer Then
            ' Adding FECARAHIS and HORARAHIS to the key allows several history rows for the same
            ' article, warehouse and lot, as long as their date or hour differs.
            Sql("ALTER TABLE [ARAHIS] WITH NOCHECK ADD CONSTRAINT [I_ARAHIS] PRIMARY KEY CLUSTERED ([FECARAHIS],[HORARAHIS],[ARTARAHIS],[ALMARAHIS],[LOTARAHIS]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_ARAHIS] ON [ARAHIS]([FECARAHIS],[HORARAHIS],[ARTARAHIS],[ALMARAHIS],[LOTARAHIS])")
        End If

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds four nullable columns to the ARAHIS table created by Version_716_717. The following
    ''' step then replaces the whole table.
    ''' </summary>
    Public Sub Version_717_718()

        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE ARAHIS ADD FECARAHIS DATE"))
        Sql(Arregla_Sql("ALTER TABLE ARAHIS ADD HORARAHIS DECIMAL"))

        Sql(Arregla_Sql("ALTER TABLE ARAHIS ADD UPCAARAHIS DECIMAL"))
        Sql(Arregla_Sql("ALTER TABLE ARAHIS ADD PMCAARAHIS DECIMAL"))

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the first form of ARAHIS, keyed by article, warehouse and lot only.
    ''' </summary>
    Public Sub Version_716_717()

        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim SqlArg1 As String
        SqlArg1 = "CREATE TABLE ARAHIS(" &
           "ARTARAHIS VARCHAR(15) NOT NULL," &
           "ALMARAHIS INTEGER NOT NULL," &
           "LOTARAHIS VARCHAR(20) NOT NULL," &
           "ENTARAHIS DECIMAL NOT NULL," &
           "SALARAHIS DECIMAL NOT NULL," &
           "INIARAHIS DECIMAL NOT NULL," &
           "PESARAHIS DECIMAL NOT NULL," &
           "PEIARAHIS DECIMAL NOT NULL," &
           "UPCARAHIS DECIMAL NOT NULL," &
           "OBSARAHIS VARCHAR(40))"
        If SqlServer = False Then SqlArg1 = Replace(SqlArg1, "DEFAULT (0)", "")
        Sql(Arregla_Sql(SqlArg1))

        If SqlServer Then
            ' With this key each article, warehouse and lot combination can appear only once.
            ' Version_718_719 widens the key.
            Sql("ALTER TABLE [ARAHIS] WITH NOCHECK ADD CONSTRAINT [I_ARAHIS] PRIMARY KEY CLUSTERED ([ARTARAHIS],[ALMARAHIS],[LOTARAHIS]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_ARAHIS] ON [ARAHIS]([ARTARAHIS],[ALMARAHIS],[LOTARAHIS])")
        End If

        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Changes NOM.GAS01NOM and NOM.GAS11NOM to CHAR(10), first removing any SQL Server constraints
    ''' bound to them.
    ''' </summary>
    Public Sub Version_715_716()

        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        Dim DS As DataSet

        If SqlServer Then
            ' SQL Server refuses ALTER COLUMN while a constraint such as a default depends on the
            ' column. Constraint names containing the column name are therefore looked up in
            ' SYSOBJECTS, and only the first match for each column is dropped.
            DS = Sel("SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('NOM') AND NAME LIKE '%GAS01NOM%'")
            If DS.Tables(0).Rows.Count > 0 Then
                Sql("ALTER TABLE NOM DROP CONSTRAINT " & DS.Tables(0).Rows(0).Item(0))
            End If
            DS = Sel("SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('NOM') AND NAME LIKE '%GAS11NOM%'")
            If DS.Tables(0).Rows.Count > 0 Then
                Sql("ALTER TABLE NOM DROP CONSTRAINT " & DS.Tables(0).Rows(0).Item(0))
            End If

        End If
        ' The same two statements run on every engine; on SQL Server they run after the constraint
        ' cleanup above.
        Sql(Arregla_Sql("ALTER TABLE NOM ALTER COLUMN GAS01NOM CHAR(10)"))
        Sql(Arregla_Sql("ALTER TABLE NOM ALTER COLUMN GAS11NOM CHAR(10)"))


        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds the nullable CLIETX and DIEETX integer columns to ETX.
    ''' </summary>
    Public Sub Version_714_715()

        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE ETX ADD CLIETX INTEGER"))
        Sql(Arregla_Sql("ALTER TABLE ETX ADD DIEETX INTEGER"))


        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds IVADT2ART and IVADP2ART to ART, next to the IVADTART and IVADPART pair added by
    ''' Version_712_713.
    ''' </summary>
    Public Sub Version_713_714()

        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE ART ADD IVADT2ART CHAR(1)"))
        Sql(Arregla_Sql("ALTER TABLE ART ADD IVADP2ART DECIMAL"))


        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds IVADTART and IVADPART to ART as nullable columns, so existing articles start with NULL
    ''' in both.
    ''' </summary>
    Public Sub Version_712_713()

        Dim MiNuevaVersion As String
        Dim MiVer_Aux As Integer
        MiVer_Aux = Val(Mid(MiVersion, 3, 3)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(MiVer_Aux, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE ART ADD IVADTART CHAR(1)"))
        Sql(Arregla_Sql("ALTER TABLE ART ADD IVADPART DECIMAL"))


        MiVersion = MiNuevaVersion

        Sql("UPDATE VERSION SET VER = '" & MiNuevaVersion & "'")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
