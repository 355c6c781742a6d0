' Five database upgrade steps, each moving the stored schema version forward by exactly one. Each
' step computes the next version from MiVersion, writes an "X"-prefixed copy of the current
' version to the VERSION table, runs its own ALTER/CREATE/UPDATE statements through Datos.Sql, and
' then stores the new version in MiVersion and in VERSION. Because each step derives its target
' from MiVersion, the steps must run in ascending order, 154→155 first. The order also matters
' because 156→157 reads the FAM grouping columns that 158→159 drops. The Abriendo label shows
' progress, and DoEvents lets it repaint during the work.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.PointOfService
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Net.Http
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the tariff tables (TAR, DTAR) and the package tables (CPK, DPK), then removes the old
    ''' grouping columns from FAM.
    ''' </summary>
    Public Sub Version_158_159()
        Dim NuevaVer$
        ' Characters 3–5 of MiVersion are read as a number and incremented, and characters 1–2 are
        ' kept as a prefix; for example "01158" gives 158 + 1 = 159 and a new version of "01159".
        Dim M As Integer = Val(Mid$(MiVersion, 3, 3)) + 1
        NuevaVer = Mid$(MiVersion, 1, 2) & Format$(M, "000")
        ' Until the final UPDATE runs, VERSION holds the old number prefixed with "X", so a step
        ' that stops partway leaves the stored version visibly marked rather than showing either
        ' number.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and the wait cursor before the long run of statements
        ' blocks the UI thread.
        Application.DoEvents()
        'INICIO ACTUALIZACION
        If Iniciando7 Then On Error Resume Next
        'TARIFAS Y PROMOCIONES ***********************************************************
        Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD TDTPRO CHAR(4)"), "", False, True)
        ' When Iniciando7 is set, errors such as an existing table or column are skipped and the
        ' next statement still runs, so re-running this step over a partly upgraded database
        ' continues instead of stopping.
        Datos.Sql(Arregla_Sql("CREATE TABLE TAR ( CODTAR CHAR(4),  DESTAR CHAR(35), TEPTAR CHAR(1),  ABOTAR DECIMAL, MONTAR INT, INCTAR CHAR(35))"), "", False, True)
        ' The unique index makes CODTAR a key, so a second tariff with the same code is rejected.
        Datos.Sql("CREATE UNIQUE INDEX [I_TAR] ON [TAR]([CODTAR])", "", False, True)
        Datos.Sql(Arregla_Sql("CREATE TABLE DTAR ( CODDTAR CHAR(4),  LINDTAR INT,  REDDTAR DECIMAL,  VPUDTAR DECIMAL,  FAIDTAR INT,  FAFDTAR INT,  DESDTAR CHAR(35), TI1DTAR DECIMAL, TS1DTAR DECIMAL, PO1DTAR DECIMAL, TI2DTAR DECIMAL, TS2DTAR DECIMAL, PO2DTAR DECIMAL, TI3DTAR DECIMAL, TS3DTAR DECIMAL, PO3DTAR DECIMAL) "), "", False, True)
        ' A DTAR line is identified by tariff code plus line number, so each tariff can have many
        ' numbered lines but no repeated number.
        Datos.Sql("CREATE UNIQUE INDEX [I_DTAR] ON [DTAR]([CODDTAR],[LINDTAR])", "", False, True)
        Datos.Sql(Arregla_Sql("CREATE TABLE CPK ( ARTCPK CHAR(15),  TIPCPK CHAR(3)) "), "", False, True)
        Datos.Sql("CREATE UNIQUE INDEX [I_CPK] ON [CPK]([ARTCPK],[TIPCPK])", "", False, True)
        Datos.Sql(Arregla_Sql("CREATE TABLE DPK ( ARTDPK CHAR(15),  TIPDPK CHAR(3),  LINDPK INT,  CAJDPK INT,  CANDPK DECIMAL,  REFDPK CHAR(35),  DIXDPK DECIMAL,  DIYDPK DECIMAL,  DIZDPK DECIMAL,  MT3DPK DECIMAL,  PENDPK DECIMAL,  PEBDPK DECIMAL) "), "", False, True)
        ' Each package line is unique per article, package type and line number, matching the CPK
        ' header key plus LINDPK.
        Datos.Sql("CREATE UNIQUE INDEX [I_DPK] ON [DPK]([ARTDPK],[TIPDPK],[LINDPK])", "", False, True)
        'FAMILIAS ******************************************************************
        Datos.Sql(Arregla_Sql("ALTER TABLE FAM DROP COLUMN GRUFAM"), "", False, True)
        ' These FAM columns are the source data copied into SUB and ART.SUBART by Version_156_157,
        ' so that step has to have run before they are dropped here.
        Datos.Sql(Arregla_Sql("ALTER TABLE FAM DROP COLUMN NGRFAM"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE FAM DROP COLUMN SUBFAM"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE FAM DROP COLUMN NSUFAM"), "", False, True)
        'FIN ACTUALIZACION
        'MONTAR VERSION NUEVA
        MiVersion = NuevaVer
        ' Only now does VERSION lose its "X" marker; MiVersion is updated first so that the next
        ' step computes its target from this new value.
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Sets the withholding account parameters in PAR, adds TIRPRO to PRO, adds origin reference
    ''' columns to DDCTC, and drops its twenty O01–O20 columns.
    ''' </summary>
    Public Sub Version_157_158()
        Dim NuevaVer$
        Dim M As Integer = Val(Mid$(MiVersion, 3, 3)) + 1
        NuevaVer = Mid$(MiVersion, 1, 2) & Format$(M, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'INICIO ACTUALIZACION
        'MODIFICACION RECIBOS PAGO ALQUILERES
        If Iniciando7 Then On Error Resume Next
        ' If a row with CODPAR 'X09' already exists, this insert may fail, and the step goes on
        ' only when Iniciando7 has enabled error skipping.
        Datos.Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) VALUES ('X09','XTODOS','4751010001','Cuenta Retenciones Alquileres')", "", False, True)
        Datos.Sql("UPDATE PAR SET NOMPAR = 'Cuenta Retenciones IRPF', VALPAR = '4751000001' WHERE CODPAR = 'X02'", "", False, True)
        Datos.Sql("UPDATE PAR SET VALPAR = '4730000001' WHERE CODPAR = 'X01'", "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD TIRPRO CHAR(1)"), "", False, True)
        ' SERODDCTC and NUMODDCTC are added again here after Version_154_155 dropped them, so the
        ' final DDCTC layout depends on the steps running in order.
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC ADD SERODDCTC CHAR(3)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC ADD NUMODDCTC INT"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC ADD LINODDCTC INT"), "", False, True)
        ' O01DDCTC to O20DDCTC are dropped one statement at a time, so under error skipping a
        ' missing column stops only its own drop.
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O01DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O02DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O03DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O04DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O05DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O06DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O07DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O08DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O09DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O10DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O11DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O12DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O13DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O14DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O15DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O16DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O17DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O18DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O19DDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN O20DDCTC"), "", False, True)
        'FIN ACTUALIZACION
        'MONTAR VERSION NUEVA
        MiVersion = NuevaVer
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds date, code and numeric columns to ART and FPA, then rebuilds the SUB table and
    ''' ART.SUBART from the group and subgroup fields held on each FAM row.
    ''' </summary>
    Public Sub Version_156_157()
        Dim NuevaVer$
        Dim Mi As DataSet
        Dim Mr As DataRow
        Dim M As Integer = Val(Mid$(MiVersion, 3, 3)) + 1
        NuevaVer = Mid$(MiVersion, 1, 2) & Format$(M, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'INICIO ACTUALIZACION
        'LO SUBFAMILIAS ***************************************************
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD FEAART DATE"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD FEBART DATE"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD CETART CHAR(10)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD PUNART DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE FPA ADD DEIFPA CHAR(100)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE FPA ADD DPPFPA DECIMAL"), "", False, True)
        ' Dropping and re-adding SUBART empties it for every article, so after this step only
        ' articles reached by the FAM loop below have a value.
        Datos.Sql(Arregla_Sql("ALTER TABLE ART DROP COLUMN SUBART"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD SUBART CHAR(10)"), "", False, True)
        ' SUB is dropped and recreated, so any earlier rows are discarded before the loop fills it
        ' from FAM.
        Datos.Sql(Arregla_Sql("DROP TABLE SUB"), "", False, True)
        Datos.Sql(Arregla_Sql("CREATE TABLE SUB ( CODSUB CHAR(10),  NOMSUB CHAR(60))"), "", False, True)
        Datos.Sql("CREATE UNIQUE INDEX [I_SUB] ON [SUB]([CODSUB])", "", False, True)
        ' Only families with a non-empty group or subgroup are fetched; families with neither
        ' leave their articles' SUBART empty.
        Mi = Datos.Sel("SELECT * FROM FAM WHERE GRUFAM > '' OR SUBFAM > ''", "", "", False, False, "", "", False)
        For Each Mr In Mi.Tables(0).Rows
            If Not Nada(Mr("GRUFAM"), False) Then
                ' Several families can share a group code, so the existing row is deleted first to
                ' keep the insert from breaking the unique I_SUB index; the last family processed
                ' decides the name.
                Datos.Sql("DELETE FROM SUB WHERE CODSUB = '" & Cadena(Mr("GRUFAM")) & "'", "", False, True)
                Datos.Sql("INSERT INTO SUB (CODSUB, NOMSUB) VALUES ('" & Cadena(Mr("GRUFAM")) & "','" & Cadena(Mr("NGRFAM")) & " ')", "", False, True)
                ' Articles get the combined group+subgroup code even in this group branch; for
                ' example GRUFAM "A1" and SUBFAM "05" create SUB rows "A1" and "A105", and the
                ' family's articles end with SUBART "A105".
                Datos.Sql("UPDATE ART SET SUBART = '" & Cadena(Mr("GRUFAM")) & Cadena(Mr("SUBFAM")) & "' WHERE FAMART = " & Mr("CODFAM"), "", False, True)
            End If
            If Not Nada(Mr("SUBFAM"), False) Then
                ' The subgroup row is keyed by group and subgroup joined together, and its name
                ' joins both names, so subgroups with the same code under different groups stay
                ' separate.
                Datos.Sql("DELETE FROM SUB WHERE CODSUB = '" & Cadena(Mr("GRUFAM")) & Cadena(Mr("SUBFAM")) & "'", "", False, True)
                Datos.Sql("INSERT INTO SUB (CODSUB, NOMSUB) VALUES ('" & Cadena(Mr("GRUFAM")) & Cadena(Mr("SUBFAM")) & "','" & Cadena(Mr("NGRFAM")) & " " & Cadena(Mr("NSUFAM")) & " ')", "", False, True)
                Datos.Sql("UPDATE ART SET SUBART = '" & Cadena(Mr("GRUFAM")) & Cadena(Mr("SUBFAM")) & "' WHERE FAMART = " & Mr("CODFAM"), "", False, True)
            End If
        Next
        'FIN ACTUALIZACION
        'MONTAR VERSION NUEVA
        MiVersion = NuevaVer
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds four decimal columns, MG1MODE to MG4MODE, to the MODE table.
    ''' </summary>
    Public Sub Version_155_156()
        Dim NuevaVer$
        Dim M As Integer = Val(Mid$(MiVersion, 3, 3)) + 1
        NuevaVer = Mid$(MiVersion, 1, 2) & Format$(M, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'INICIO ACTUALIZACION
        'UTILIDAD
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD MG1MODE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD MG2MODE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD MG3MODE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE MODE ADD MG4MODE DECIMAL"), "", False, True)
        'FIN ACTUALIZACION
        'MONTAR VERSION NUEVA
        MiVersion = NuevaVer
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Removes SERODDCTC and NUMODDCTC from DDCTC and adds VDLDDCTC; Version_157_158 later adds
    ''' back the two dropped columns.
    ''' </summary>
    Public Sub Version_154_155()
        Dim NuevaVer$
        Dim M As Integer = Val(Mid$(MiVersion, 3, 3)) + 1
        NuevaVer = Mid$(MiVersion, 1, 2) & Format$(M, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVer & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVer & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'INICIO ACTUALIZACION
        'UTILIDAD
        If Iniciando7 Then On Error Resume Next
        'MODIFICACION LIBROS *********************************************************
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN SERODDCTC"), "", False, True)
        ' Under error skipping, a missing column only skips this drop, and the ADD that follows
        ' still runs.
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC DROP COLUMN NUMODDCTC"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC ADD VDLDDCTC CHAR(25)"), "", False, True)
        'FIN ACTUALIZACION
        'MONTAR VERSION NUEVA
        MiVersion = NuevaVer
        Datos.Sql("UPDATE VERSION SET VER = '" & NuevaVer & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & NuevaVer & " actualizada"
        Application.DoEvents()
    End Sub
End Class
