' Upgrades the database schema one version at a time, from 317 up to 325, with one Sub per step.
' Each Sub works out the next version from the shared MiVersion and writes an X-prefixed marker
' into the VERSION table. It logs through Depura, shows progress on the Abriendo label, then runs
' its CREATE TABLE and ALTER TABLE statements through Datos.Sql. Where SQL Server and the other
' engine need different syntax, the SqlServer flag picks the statement. Each step ends by setting
' MiVersion and the VERSION row to the new value, so calling the Subs in ascending order chains
' them, each starting from the version the previous one stored.
Imports System.Management
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Windows.Forms
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports Newtonsoft.Json.Linq


Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form


#Region "ACTUALIZACIONES VERSIÓN"
#Disable Warning BC60010 ' La accesibilidad del miembro es más visible que el tipo por el que está expuesto.
    ''' <summary>
    ''' Step 324 to 325: adds the RECENV column to ENV and creates the DPCM table, keyed by
    ''' document, type, CDC and line. The Sub never checks that MiVersion really is 324; the target
    ''' comes only from MiVersion, so calling it out of order still adds one to whatever version is
    ''' current.
    ''' </summary>
    Sub Version_324_325()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        ' Mid is 1-based, so characters 3 to 5 are the numeric part and characters 1 to 2 are the
        ' prefix. For example "AB324" gives Val("324") = 324, plus one is 325, and VerNueva
        ' becomes "AB325". A non-numeric part makes Val return 0, giving "AB001".
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        ' The "000" format pads to three digits, so 5 becomes "005". A value of 1000 would print
        ' as four digits and make the version string one character longer.
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        ' The VERSION row now holds X followed by the old version, and only the final update
        ' replaces it. If the step stops partway, the database is left with that marker instead of
        ' a plain version number.
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and cursor before the slow DDL statements block
        ' the UI thread.
        Application.DoEvents()
        ' Errors are skipped only while Iniciando7 is true. In that case a statement that fails,
        ' such as adding a column that already exists, is ignored and the step still records the
        ' new version. Otherwise the first failure ends the Sub before the version is updated. The
        ' earlier lines run before this handler is set, so it does not cover them.
        If Iniciando7 Then On Error Resume Next

        sSql = "ALTER TABLE ENV ADD RECENV CHAR(1)"
        ' Generic DDL goes through Arregla_Sql, while the bracketed engine-specific key and index
        ' statements below are sent to Datos.Sql as written.
        Datos.Sql(Arregla_Sql(sSql), "", False, True)

        ' RECLAMACIONES DPCM
        sSql = "CREATE TABLE DPCM ( DOCDPCM CHAR(3) NOT NULL ,  TIPDPCM CHAR(1) NOT NULL ,  CDCDPCM INTEGER NOT NULL ,  LINDPCM INTEGER NOT NULL ,  LINPEDDPCM INTEGER NOT NULL ,  CANPEDDPCM DECIMAL,  USUDPCM CHAR(10) NOT NULL ,  FECDPCM DATETIME,  HORDPCM DECIMAL )  "
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        ' On SQL Server the key columns become a clustered primary key added WITH NOCHECK; on the
        ' other engine a unique index with the same name and columns is used. Either way,
        ' duplicate key combinations are rejected once the statement succeeds.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [DPCM] WITH NOCHECK ADD CONSTRAINT [I_DPCM]" & " PRIMARY KEY CLUSTERED ([DOCDPCM],[TIPDPCM],[CDCDPCM],[LINDPCM]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_DPCM] ON [DPCM]([DOCDPCM],[TIPDPCM],[CDCDPCM],[LINDPCM])", "", False, True)
        End If

        'Actualizar versión
        MiVersion = VerNueva
        ' This replaces the X-prefixed marker with the new version, so the next step reads a plain
        ' version from MiVersion.
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 323 to 324: creates M06, keyed by PROM06, ANOM06 and ARTM06. It has twelve UC and
    ''' twelve IC decimal columns, numbered 01 to 12.
    ''' </summary>
    Sub Version_323_324()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'M06
        sSql = "CREATE TABLE M06 ( PROM06 INTEGER NOT NULL ,  ANOM06 INTEGER NOT NULL ,  ARTM06 CHAR(15) NOT NULL ,  UC01M06 DECIMAL,  UC02M06 DECIMAL,  UC03M06 DECIMAL,  UC04M06 DECIMAL,  UC05M06 DECIMAL,  UC06M06 DECIMAL,  UC07M06 DECIMAL,  UC08M06 DECIMAL,  UC09M06 DECIMAL,  UC10M06 DECIMAL,  UC11M06 DECIMAL,  UC12M06 DECIMAL,  IC01M06 DECIMAL,  IC02M06 DECIMAL,  IC03M06 DECIMAL,  IC04M06 DECIMAL,  IC05M06 DECIMAL,  IC06M06 DECIMAL,  IC07M06 DECIMAL,  IC08M06 DECIMAL,  IC09M06 DECIMAL,  IC10M06 DECIMAL,  IC11M06 DECIMAL,  IC12M06 DECIMAL )  "
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        ' The same three key columns are used on both engines, so a given PROM06, ANOM06 and
        ' ARTM06 combination can appear only once.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [M06] WITH NOCHECK ADD CONSTRAINT [I_M06]" & " PRIMARY KEY CLUSTERED ([PROM06],[ANOM06],[ARTM06]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_M06] ON [M06]([PROM06],[ANOM06],[ARTM06])", "", False, True)
        End If


        'Actualizar versión
        MiVersion = VerNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 322 to 323: adds RDEVBCO to BCO and fills it for every existing row.
    ''' </summary>
    Sub Version_322_323()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'Bancos
        sSql = "ALTER TABLE BCO ADD RDEVBCO CHAR(1)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        ' Every row is first set to 'S'. The next statement then overrides it with 'N' for codes
        ' C, TAR, VAL and COM, so the two updates must run in this order. Rerunning the step
        ' overwrites any value edited since.
        Datos.Sql("UPDATE BCO SET RDEVBCO = 'S'", "", False, True)
        Datos.Sql("UPDATE BCO SET RDEVBCO = 'N' WHERE CODBCO = 'C' OR CODBCO = 'TAR' OR CODBCO = 'VAL' OR CODBCO = 'COM' ", "", False, True)

        'Actualizar versión
        MiVersion = VerNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 321 to 322: creates the HCLI and HPRO tables, each keyed by owner and line number, and
    ''' adds the ISN and IMA columns to CAP and CFP.
    ''' </summary>
    Sub Version_321_322()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'Historial
        sSql = "CREATE TABLE HCLI ( CLIHCLI INTEGER NOT NULL ,  LINHCLI INTEGER NOT NULL ,  FECHCLI DATETIME NOT NULL ,  HORHCLI DECIMAL,  USUHCLI CHAR(10) NOT NULL,  ARTHCLI CHAR(15) NOT NULL,  CLVHCLI CHAR(2) NOT NULL,  OBSHCLI MEMO )  "
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        If SqlServer Then
            Datos.Sql("ALTER TABLE [HCLI] WITH NOCHECK ADD CONSTRAINT [I_HCLI]" & " PRIMARY KEY CLUSTERED ([CLIHCLI],[LINHCLI]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_HCLI] ON [HCLI]([CLIHCLI],[LINHCLI])", "", False, True)
        End If
        'Historial
        sSql = "CREATE TABLE HPRO ( PROHPRO INTEGER NOT NULL ,  LINHPRO INTEGER NOT NULL ,  FECHPRO DATETIME NOT NULL ,  HORHPRO DECIMAL,  USUHPRO CHAR(10) NOT NULL,  ARTHPRO CHAR(15) NOT NULL,  CLVHPRO CHAR(2) NOT NULL,  OBSHPRO MEMO )  "
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        If SqlServer Then
            Datos.Sql("ALTER TABLE [HPRO] WITH NOCHECK ADD CONSTRAINT [I_HPRO]" & " PRIMARY KEY CLUSTERED ([PROHPRO],[LINHPRO]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_HPRO] ON [HPRO]([PROHPRO],[LINHPRO])", "", False, True)
        End If


        'Imagen IVA cajeros
        sSql = "ALTER TABLE CAP ADD ISNCAP CHAR(1)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        ' The image column needs an engine-specific type: IMAGE on SQL Server, OLEOBJECT
        ' otherwise. That is why this ALTER is split while the CHAR column above is not.
        If SqlServer Then
            sSql = "ALTER TABLE CAP ADD IMACAP IMAGE"
            Datos.Sql(Arregla_Sql(sSql), "", False, True)
        Else
            sSql = "ALTER TABLE CAP ADD IMACAP OLEOBJECT"
            Datos.Sql(Arregla_Sql(sSql), "", False, True)
        End If
        sSql = "ALTER TABLE CFP ADD ISNCFP CHAR(1)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        If SqlServer Then
            sSql = "ALTER TABLE CFP ADD IMACFP IMAGE"
            Datos.Sql(Arregla_Sql(sSql), "", False, True)
        Else
            sSql = "ALTER TABLE CFP ADD IMACFP OLEOBJECT"
            Datos.Sql(Arregla_Sql(sSql), "", False, True)
        End If

        'Actualizar versión
        MiVersion = VerNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 320 to 321: only adds columns to existing tables, with no new tables or keys, so no
    ''' SqlServer branch is needed.
    ''' </summary>
    Sub Version_320_321()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'Hacer los cambios en la BBDD
        sSql = "ALTER TABLE CAS ADD ASIORDCAS INT"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        ' FAUCAS gets the same column names as CAS, ASIORDCAS and NUMORDCAS, so the two tables
        ' keep matching layouts for these fields.
        sSql = "ALTER TABLE FAUCAS ADD ASIORDCAS INT"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CAS ADD NUMORDCAS INT"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE FAUCAS ADD NUMORDCAS INT"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE AFC ADD OBSAFC MEMO"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE AFP ADD OBSAFP MEMO"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE OPE ADD IN6OPE DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE OPE ADD CN6OPE CHAR(10)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CLI ADD FCRCCLI VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CLI ADD FCPCCLI VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CLI ADD FCACCLI VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CLI ADD FCFCCLI VARCHAR(10)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        'Notas de pedido de clientes
        sSql = "ALTER TABLE CPC ADD IMSONCPC CHAR(1)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)  'Esta variable indica si hay alguna imagen indexada.
        ' IMFECCPC and IMUSUCPC sit beside the IMSONCPC flag on CPC.
        sSql = "ALTER TABLE CPC ADD IMFECCPC DATETIME"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CPC ADD IMUSUCPC CHAR(10)"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)

        'Actualizar versión
        MiVersion = VerNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 319 to 320: creates M05, which has the same shape as M06 in the 323 to 324 step. It is
    ''' keyed by CLIM05 instead of PROM06, with twelve UV and twelve IV decimal columns.
    ''' </summary>
    Sub Version_319_320()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'Crear las tablas necesarias
        'M05
        sSql = "CREATE TABLE M05 ( CLIM05 INTEGER NOT NULL ,  ANOM05 INTEGER NOT NULL ,  ARTM05 CHAR(15) NOT NULL ,  UV01M05 DECIMAL,  UV02M05 DECIMAL,  UV03M05 DECIMAL,  UV04M05 DECIMAL,  UV05M05 DECIMAL,  UV06M05 DECIMAL,  UV07M05 DECIMAL,  UV08M05 DECIMAL,  UV09M05 DECIMAL,  UV10M05 DECIMAL,  UV11M05 DECIMAL,  UV12M05 DECIMAL,  IV01M05 DECIMAL,  IV02M05 DECIMAL,  IV03M05 DECIMAL,  IV04M05 DECIMAL,  IV05M05 DECIMAL,  IV06M05 DECIMAL,  IV07M05 DECIMAL,  IV08M05 DECIMAL,  IV09M05 DECIMAL,  IV10M05 DECIMAL,  IV11M05 DECIMAL,  IV12M05 DECIMAL )  "
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        ' M05 uses the same key and index pattern as the other new tables, choosing between a
        ' clustered primary key and a unique index named I_M05.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [M05] WITH NOCHECK ADD CONSTRAINT [I_M05]" & " PRIMARY KEY CLUSTERED ([CLIM05],[ANOM05],[ARTM05]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_M05] ON [M05]([CLIM05],[ANOM05],[ARTM05])", "", False, True)
        End If

        'Actualizar versión
        MiVersion = VerNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 318 to 319: adds a PAB decimal column to CRP, CPP, CAP and CFP, following each table's
    ''' suffix naming.
    ''' </summary>
    Sub Version_318_319()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'Crear los campos
        sSql = "ALTER TABLE CRP ADD PABCRP DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CPP ADD PABCPP DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CAP ADD PABCAP DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CFP ADD PABCFP DECIMAL"
        ' If CFP is missing on a run where errors are skipped, the step still completes and
        ' records version 319 without this column.
        Datos.Sql(Arregla_Sql(sSql), "", False, True)

        'Actualizar versión
        MiVersion = VerNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 317 to 318: adds the same PAB decimal column to CRC, CPC, CAC and CFC, the C-suffixed
    ''' counterparts of the tables handled in the 318 to 319 step.
    ''' </summary>
    Sub Version_317_318()
        Dim Patron As String
        Dim Num As Integer, VerNueva, NumString As String
        Dim i As Integer
        Dim sSql As String
        Num = Val(Mid(MiVersion, 3, 3)) + 1
        i = Num
        NumString = Format(i, "000")
        Patron = Mid(MiVersion, 1, 2)
        VerNueva = Patron + NumString
        'Inicializar
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        'Crear los campos
        sSql = "ALTER TABLE CRC ADD PABCRC DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CPC ADD PABCPC DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CAC ADD PABCAC DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)
        sSql = "ALTER TABLE CFC ADD PABCFC DECIMAL"
        Datos.Sql(Arregla_Sql(sSql), "", False, True)


        'Actualizar versión
        MiVersion = VerNueva
        ' After this line the stored version is 318, which is the value the 318 to 319 step
        ' derives its own target from.
        Datos.Sql("UPDATE VERSION SET VER = '" & VerNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VerNueva & " actualizada"
        Application.DoEvents()
    End Sub

#Enable Warning BC60010 ' La accesibilidad del miembro es más visible que el tipo por el que está expuesto.


#End Region

End Class
