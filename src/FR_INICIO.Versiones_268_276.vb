' Database upgrade steps, each moving the stored schema version forward by exactly one. Every Sub
' follows the same sequence. It reads the shared MiVersion and computes the next number. It marks
' the VERSION row with an X-prefixed copy of the current version and reports progress through
' Depura and the Abriendo label. It then applies its own table and PAR parameter changes through
' Datos.Sql, and finally writes the new version to both MiVersion and VERSION. Each step derives
' its target from MiVersion rather than from its own name, so calling them in ascending order
' chains them: each leaves MiVersion where the next one starts. Some changes span steps (ESTC
' columns added in one step, the ERDATOS lists that name them rewritten in the next), so skipping
' or reordering steps leaves PAR out of step with the tables.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Registers, through Nuevo_Par, one ERDATOS parameter per table, each holding that table's
    ''' column names as a comma-separated list. The values and descriptions are padded with trailing
    ''' spaces so they line up; ERDATOSCPC, the longest list, carries no padding. The ERDATOSCAR
    ''' list given here lacks GASCAR and SGACAR, which the UPDATE in Version_273_274 includes.
    ''' </summary>
    Public Sub Version_275_276()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        ' Mid takes characters 3 to 5 of MiVersion. For a value such as "AB275", Val returns 275
        ' and NumerVer becomes 276. Val returns 0 for empty or non-numeric text, so such a value
        ' would produce 1.
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads the number back to three digits, so "AB275"
        ' becomes "AB276". From 999, Format gives "1000", making the string one character longer
        ' than before.
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        ' Before any change, the row is overwritten with an X in front of the current version.
        ' Until the final UPDATE of this step succeeds, the table holds this marked value rather
        ' than a plain version string, so an interrupted step leaves it visible.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        ' Logs the transition together with whatever Datos_Catalogo_Usuario returns, so each step
        ' leaves one trace line before its work starts.
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' The upgrade runs on the UI thread; DoEvents lets the label text and wait cursor repaint
        ' before the SQL blocks the form. None of these steps restores the cursor afterwards.
        Application.DoEvents()
        ' Only when Iniciando7 is true do failing statements get skipped. In that case the step
        ' still stores the new version even if, for example, a table or column it adds already
        ' exists. Otherwise an error leaves the Sub early with VERSION still holding the X-marked
        ' value and MiVersion unchanged.
        If Iniciando7 Then On Error Resume Next
        ' All entries pass False as the last argument to Nuevo_Par. The field lists here match the
        ' column suffix of each table name, for example ARA columns for ERDATOSARA.
        Nuevo_Par("ERDATOSARA", "ARTARA,ALMARA,ENTARA,SALARA                                                                                                                           ", "Datos envío-recepción para artículos-almacén                     ", False)
        Nuevo_Par("ERDATOSART", "CODART,DESART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART                                                                                                      ", "Datos envío-recepción para artículos                             ", False)
        Nuevo_Par("ERDATOSCAC", "DOCCAC,TIPCAC,NUMCAC,FECCAC,CLICAC,HORCAC,DIECAC,FPACAC,AGECAC,TOTCAC,EMPCAC,IVACAC,REQCAC,SERCAC,DCOCAC,DPPCAC,DESCAC                                ", "Datos envío-recepción para cabecera de albaranes de clientes     ", False)
        Nuevo_Par("ERDATOSCAP", "DOCCAP,TIPCAP,NUMCAP,FECCAP,PROCAP,DIECAP,FPACAP,AGECAP,TOTCAP,EMPCAP,IVACAP,REQCAP,DCOCAP,DPPCAP,DESCAP                                              ", "Datos envío-recepción para cabecera de albaranes de proveedores  ", False)
        Nuevo_Par("ERDATOSCAR", "DOCCAR,TIPCAR,CDCCAR,NRCCAR,FECCAR,FPACAR,FEVCAR,IMPCAR,ESTCAR,CLICAR,LIQCAR,FLICAR,SRECAR,UFMCAR                                                     ", "Datos envío-recepción para cartera de clientes                   ", False)
        Nuevo_Par("ERDATOSCFC", "DOCCFC,TIPCFC,NUMCFC,FECCFC,CLICFC,HORCFC,DIECFC,FPACFC,AGECFC,TOTCFC,EMPCFC,IVACFC,REQCFC                                                            ", "Datos envío-recepción para cabecera de facturas de clientes      ", False)
        Nuevo_Par("ERDATOSCFP", "DOCCFP,TIPCFP,NUMCFP,FECCFP,PROCFP,DIECFP,FPACFP,AGECFP,TOTCFP,EMPCFP,IVACFP,REQCFP                                                                   ", "Datos envío-recepción para cabecera de facturas de proveedores   ", False)
        Nuevo_Par("ERDATOSCLI", "CODCLI,NOMCLI,CIFCLI,RZSCLI,DIRCLI,CPOCLI,POBCLI,PROCLI,TELCLI,FPACLI,AGECLI,IVACLI,REQCLI,DIXCLI,FP1CLI,DCOCLI,DPPCLI,DESCLI,BLQCLI,EMACLI           ", "Datos envío-recepción para clientes                              ", False)
        Nuevo_Par("ERDATOSCLN", "ARTCLN,CLICLN,FECCLN,UPVCLN,NETCLN,DT1CLN,DT2CLN,DT3CLN,SRECLN,PSCCLN,FEICLN,FEFCLN                                                                   ", "Datos envío-recepción para clientes-artículos                    ", False)
        Nuevo_Par("ERDATOSCMO", "DOCCMO,TIPCMO,NUMCMO,FECCMO,EMPCMO,NRECMO,SRECMO,CLICMO                                                                                               ", "Datos envío-recepción para movimientos de almacén                ", False)
        Nuevo_Par("ERDATOSCOB", "DOCCOB,TIPCOB,CDCCOB,NRCCOB,ORDCOB,CLICOB,FECCOB,FEVCOB,HOYCOB,OPECOB,IMPCOB,BDECOB,AGECOB,OBSCOB,JUSCOB,FPACOB,USUCOB,CAJCOB,HORCOB,ESTCCOB          ", "Datos envío-recepción para cobros                                ", False)
        Nuevo_Par("ERDATOSCPC", "DOCCPC,TIPCPC,NUMCPC,FECCPC,CLICPC,HORCPC,DIECPC,FPACPC,AGECPC,TOTCPC,EMPCPC,IVACPC,REQCPC,SRECPC,PABCPC,AVICPC,COMCPC,DCOCPC,DPPCPC,DESCPC,BRUCPC,IDCCPC,IDPCPC,IDECPC,BAICPC,IIVCPC,IRECPC", "Datos envío-recepción para cabecera de pedidos de clientes       ", False)
        Nuevo_Par("ERDATOSCPP", "DOCCPP,TIPCPP,NUMCPP,FECCPP,PROCPP,DIECPP,FPACPP,AGECPP,TOTCPP,EMPCPP,IVACPP,REQCPP                                                                   ", "Datos envío-recepción para cabecera de pedidos de proveedores    ", False)
        Nuevo_Par("ERDATOSCPR", "DOCCPR,TIPCPR,CDPCPR,NRCCPR,FECCPR,FPACPR,FEVCPR,IMPCPR,ESTCPR,PROCPR,GASCPR,SGACPR,LIQCPR,SRECPR,UFMCPR                                              ", "Datos envío-recepción para cartera de proveedores                ", False)
        Nuevo_Par("ERDATOSCRC", "DOCCRC,TIPCRC,NUMCRC,FECCRC,CLICRC,HORCRC,DIECRC,FPACRC,AGECRC,TOTCRC,EMPCRC,IVACRC,REQCRC                                                            ", "Datos envío-recepción para cabecera de presupuestos de clientes  ", False)
        Nuevo_Par("ERDATOSCRP", "DOCCRP,TIPCRP,NUMCRP,FECCRP,PROCRP,DIECRP,FPACRP,AGECRP,TOTCRP,EMPCRP,IVACRP,REQCRP                                                                   ", "Datos envío-recepción para cabecera de presupuestos de proveedor ", False)
        Nuevo_Par("ERDATOSDAC", "DOCDAC,TIPDAC,CDCDAC,LINDAC,CODDAC,DESDAC,ALMDAC,CANDAC,DT1DAC,PREDAC,TOTDAC                                                                          ", "Datos envío-recepción para detalle de albaranes de clientes      ", False)
        Nuevo_Par("ERDATOSDAP", "DOCDAP,TIPDAP,CDPDAP,LINDAP,CODDAP,DESDAP,ALMDAP,CANDAP,DT1DAP,PREDAP,TOTDAP                                                                          ", "Datos envío-recepción para detalle de albaranes de proveedores   ", False)
        Nuevo_Par("ERDATOSDFC", "DOCDFC,TIPDFC,CDCDFC,LINDFC,CODDFC,DESDFC,ALMDFC,CANDFC,DT1DFC,PREDFC,TOTDFC                                                                          ", "Datos envío-recepción para detalle de facturas de clientes       ", False)
        Nuevo_Par("ERDATOSDFP", "DOCDFP,TIPDFP,CDPDFP,LINDFP,CODDFP,DESDFP,ALMDFP,CANDFP,DT1DFP,PREDFP,TOTDFP                                                                          ", "Datos envío-recepción para detalle de facturas de proveedores    ", False)
        Nuevo_Par("ERDATOSDMO", "DOCDMO,TIPDMO,NUMDMO,LINDMO,CODDMO,DESDMO,CANDMO,AORDMO,ADEDMO,TEMDMO,HUMDMO                                                                          ", "Datos envío-recepción para movimientos de almacén (Detalle)      ", False)
        Nuevo_Par("ERDATOSDPC", "DOCDPC,TIPDPC,CDCDPC,LINDPC,CODDPC,DESDPC,ALMDPC,CANDPC,DT1DPC,DT2DPC,DT3DPC,PREDPC,TOTDPC,COMDPC                                                     ", "Datos envío-recepción para detalle de pedidos de clientes        ", False)
        Nuevo_Par("ERDATOSDPP", "DOCDPP,TIPDPP,CDPDPP,LINDPP,CODDPP,DESDPP,ALMDPP,CANDPP,DT1DPP,PREDPP,TOTDPP                                                                          ", "Datos envío-recepción para detalle de pedidos de proveedores     ", False)
        Nuevo_Par("ERDATOSDRC", "DOCDRC,TIPDRC,CDCDRC,LINDRC,CODDRC,DESDRC,ALMDRC,CANDRC,DT1DRC,PREDRC,TOTDRC                                                                          ", "Datos envío-recepción para detalle de presupuestos de clientes   ", False)
        Nuevo_Par("ERDATOSDRP", "DOCDRP,TIPDRP,CDPDRP,LINDRP,CODDRP,DESDRP,ALMDRP,CANDRP,DT1DRP,PREDRP,TOTDRP                                                                          ", "Datos envío-recepción para detalle de presupuestos de proveedores", False)
        Nuevo_Par("ERDATOSPAG", "DOCPAG,TIPPAG,CDPPAG,NRCPAG,ORDPAG,PROPAG,FECPAG,FEVPAG,HOYPAG,OPEPAG,IMPPAG,BDEPAG,AGEPAG,OBSPAG,JUSPAG,FPAPAG,USUPAG,CAJPAG,HORPAG,ESTCPAG          ", "Datos envío-recepción para cobros                                ", False)
        Nuevo_Par("ERDATOSPRM", "ARTPRM,PROPRM,FECPRM,UPCPRM,NETPRM,DT1PRM,DT2PRM,DT3PRM,SREPRM,PSPPRM,FEIPRM,FEFPRM                                                                   ", "Datos envío-recepción para proveedores-artículos                 ", False)
        Nuevo_Par("ERDATOSPRO", "CODPRO,NOMPRO,CIFPRO,RZSPRO,DIRPRO,CPOPRO,POBPRO,PROPRO,TELPRO,FPAPRO,AGEPRO,IVAPRO,REQPRO,DIXPRO,FP1PRO,DCOPRO,DPPPRO,DESPRO                         ", "Datos envío-recepción para proveedores                           ", False)
        ' MiVersion is updated in memory first, so the next step computes its target from the new
        ' number. The following UPDATE then replaces the X-marked value in VERSION.
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Makes no table or parameter change. It only marks the row, bumps MiVersion by one and stores
    ''' it, keeping the chain of steps unbroken.
    ''' </summary>
    Public Sub Version_274_275()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Rewrites four ERDATOS lists. CAR gains GASCAR and SGACAR; COB and PAG end with ESTCCOB and
    ''' ESTCPAG, the columns added by Version_272_273.
    ''' </summary>
    Public Sub Version_273_274()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' These are UPDATEs filtered by CODPAR, so they change a list only where its PAR row
        ' already exists; a missing row is not created here.
        Datos.Sql("UPDATE PAR SET VALPAR = 'DOCCAR,TIPCAR,CDCCAR,NRCCAR,FECCAR,FPACAR,FEVCAR,IMPCAR,ESTCAR,CLICAR,GASCAR,SGACAR,LIQCAR,FLICAR,SRECAR,UFMCAR' WHERE CODPAR = 'ERDATOSCAR'", "", False, True)
        Datos.Sql("UPDATE PAR SET VALPAR = 'DOCCPR,TIPCPR,CDPCPR,NRCCPR,FECCPR,FPACPR,FEVCPR,IMPCPR,ESTCPR,PROCPR,GASCPR,SGACPR,LIQCPR,SRECPR,UFMCPR' WHERE CODPAR = 'ERDATOSCPR'", "", False, True)
        Datos.Sql("UPDATE PAR SET VALPAR = 'DOCCOB,TIPCOB,CDCCOB,NRCCOB,ORDCOB,CLICOB,FECCOB,FEVCOB,HOYCOB,OPECOB,IMPCOB,BDECOB,AGECOB,OBSCOB,JUSCOB,FPACOB,USUCOB,CAJCOB,HORCOB,ESTCCOB' WHERE CODPAR = 'ERDATOSCOB'", "", False, True)
        Datos.Sql("UPDATE PAR SET VALPAR = 'DOCPAG,TIPPAG,CDPPAG,NRCPAG,ORDPAG,PROPAG,FECPAG,FEVPAG,HOYPAG,OPEPAG,IMPPAG,BDEPAG,AGEPAG,OBSPAG,JUSPAG,FPAPAG,USUPAG,CAJPAG,HORPAG,ESTCPAG' WHERE CODPAR = 'ERDATOSPAG'", "", False, True)
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the one-character ESTC status column to COB, PAG, CO1 and PA1, adjusts PAR entries, and
    ''' inserts the CONTACYP parameter.
    ''' </summary>
    Public Sub Version_272_273()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        Dim Sql As String
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The DDL statements in these steps are passed through Arregla_Sql before Datos.Sql. The
        ' PAR updates and inserts are sent as written.
        Sql = "ALTER TABLE COB ADD ESTCCOB CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE PAG ADD ESTCPAG CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE CO1 ADD ESTCCO1 CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        Sql = "ALTER TABLE PA1 ADD ESTCPA1 CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        ' Only the placeholder Version_263_264 left is given the new form; a server already set stays.
        Datos.Sql("UPDATE PAR SET VALPAR = 'SQLSERVER|servidor|empresa|sa|password' WHERE CODPAR = 'SERVIDOR' AND VALPAR = 'SERVIDOR'", "", False, True)
        ' Sets the COB and PAG lists without the ESTC columns just added. The next step overwrites
        ' them with lists that include those columns, so the lists only reach their final form
        ' once both steps have run in order.
        Datos.Sql("UPDATE PAR SET VALPAR = 'DOCCOB,TIPCOB,CDCCOB,NRCCOB,ORDCOB,CLICOB,FECCOB,FEVCOB,HOYCOB,OPECOB,IMPCOB,BDECOB,AGECOB,OBSCOB,JUSCOB,FPACOB,USUCOB,CAJCOB,HORCOB' WHERE CODPAR = 'ERDATOSCOB'", "", False, True)
        Datos.Sql("UPDATE PAR SET VALPAR = 'DOCPAG,TIPPAG,CDPPAG,NRCPAG,ORDPAG,PROPAG,FECPAG,FEVPAG,HOYPAG,OPEPAG,IMPPAG,BDEPAG,AGEPAG,OBSPAG,JUSPAG,FPAPAG,USUPAG,CAJPAG,HORPAG' WHERE CODPAR = 'ERDATOSPAG'", "", False, True)
        ' Adds CONTACYP for USUPAR 'XTODOS' with default 'S'. This is a plain INSERT, not an
        ' update, so if PAR rejects a repeated row, the step only continues when Iniciando7
        ' enables error skipping.
        Datos.Sql("INSERT INTO PAR (CODPAR,USUPAR,VALPAR,NOMPAR) " &
                  "VALUES ('CONTACYP','XTODOS','S','Contabiliza Cobros y Pagos (S/N) (N:contabiliza en la central)')", "", False, True)
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates table AGV keyed on CODAGV. The column is declared NOT NULL, which the primary key
    ''' added below requires on SQL Server.
    ''' </summary>
    Public Sub Version_271_272()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        Dim Sql As String
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The statement is built from continued string pieces. Each piece supplies its own leading
        ' space and comma, so edits must keep the column separators intact.
        Sql = "CREATE TABLE AGV ( CODAGV INT NOT NULL, " & _
              " USUAGV CHAR(10), " & _
              " AGEAGV INT , " & _
              " FECAGV DATE , " & _
              " HORAGV DECIMAL , " & _
              " CLIAGV INT , " & _
              " TX1AGV VARCHAR(80) , " & _
              " TX2AGV VARCHAR(80) )  "
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        ' SqlServer selects the key form. SQL Server gets a clustered primary key named I_AGV,
        ' added WITH NOCHECK. Other engines get a unique index with the same name. Either way,
        ' duplicate CODAGV values are refused after this step.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [AGV] WITH NOCHECK ADD CONSTRAINT [I_AGV] PRIMARY KEY CLUSTERED ([CODAGV]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_AGV] ON [AGV]([CODAGV])", "", False, True)
        End If
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens LIBRE1 in RE1 to VARCHAR(50) only when SqlServer is true. On other engines, this step
    ''' only advances the version.
    ''' </summary>
    Public Sub Version_270_271()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        Dim Sql As String
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            Sql = "ALTER TABLE RE1 ALTER COLUMN LIBRE1 VARCHAR(50)"
            Datos.Sql(Arregla_Sql(Sql), "", False, True)
        End If
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds the one-character INVUSU column to USU. Existing rows receive no value for it, since no
    ''' default is given.
    ''' </summary>
    Public Sub Version_269_270()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        Dim Sql As String
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql = "ALTER TABLE USU ADD INVUSU CHAR(1)"
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates CFGTRI with a 15-character code and two MEMO columns. The code column gets the same
    ''' engine-dependent key treatment as AGV in Version_271_272.
    ''' </summary>
    Public Sub Version_268_269()
        Dim MiVersionNueva As String
        Dim NumerVer As Integer
        Dim Sql As String
        NumerVer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(MiVersion, 1, 2) & Format(NumerVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The MEMO type is written here as-is and the text goes through Arregla_Sql before
        ' execution. The same statement therefore reaches both engines through that call.
        Sql = "CREATE TABLE CFGTRI ( CODCFGTRI CHAR(15) NOT NULL, " & _
              " DESCFGTRI MEMO, " & _
              " INSCFGTRI MEMO )  "
        Datos.Sql(Arregla_Sql(Sql), "", False, True)
        ' On SQL Server, CODCFGTRI becomes a clustered primary key named I_CFGTRI. Elsewhere it
        ' becomes a unique index of that name. The NOT NULL on the key column comes from the
        ' CREATE TABLE above.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [CFGTRI] WITH NOCHECK ADD CONSTRAINT [I_CFGTRI] PRIMARY KEY CLUSTERED ([CODCFGTRI]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_CFGTRI] ON [CFGTRI]([CODCFGTRI])", "", False, True)
        End If
        ' As in every step, the new version is recorded only after all the changes above have been
        ' attempted.
        MiVersion = MiVersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & MiVersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
