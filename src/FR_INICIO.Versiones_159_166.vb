' Upgrades the database schema one version at a time, each method moving it from one numbered
' version to the next. Every method follows the same sequence: it derives the next version from
' the shared MiVersion string, marks the VERSION table with an "X" prefix, shows progress on the
' Abriendo label, runs its schema and data statements through Sql, and then stores the new version
' in both MiVersion and VERSION. Because each step reads the version left by the previous one, and
' later steps alter columns earlier steps created, the methods must run in ascending order, from
' Version_159_160 up to Version_165_166.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The target version comes from MiVersion, not from the method name, so the caller must invoke
    ''' this only while MiVersion is at 165; from any other value it would simply write the next
    ''' number.
    ''' </summary>
    Public Sub Version_165_166()
        Dim mi_version_nueva As String
        Dim num_nueva As Integer
        ' Characters 1–2 are kept as a prefix and characters 3–5 are read as a number, e.g.
        ' "AB165" gives Val("165") + 1 = 166 and then "AB166"; "AB099" becomes "AB100" because
        ' "000" pads to three digits, and non-numeric digits make Val return 0, giving "AB001".
        num_nueva = Val(Mid(MiVersion, 3, 3)) + 1
        mi_version_nueva = Mid(MiVersion, 1, 2) & Format(num_nueva, "000")
        ' Writing "X" plus the old version before any change means that if the step stops midway,
        ' VERSION keeps this marked value instead of either the old or the new version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mi_version_nueva & " " & Datos_Catalogo_Usuario(), False)
        ' Setting the label, the wait cursor and then calling DoEvents lets the message repaint
        ' before the long run of statements blocks the UI thread.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & mi_version_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' With Iniciando7 set, a failing statement, such as adding a column that already exists,
        ' is skipped and the step carries on; without it, errors are not suppressed by this line.
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE PRM ADD FETPRM DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD AVICFA MEMO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD PVPCFA DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DF2 ADD FECDF2 DATE"), "", False, True)
        ' MiVersion is updated before VERSION is written, so the next step in the chain derives
        ' its version from this one's result.
        MiVersion = mi_version_nueva
        ' This overwrites the "X" marker, and it is reached only after every statement above has
        ' run or been skipped.
        Sql("UPDATE VERSION SET VER = '" & mi_version_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & mi_version_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_164_165()
        Dim mi_version_nueva As String
        Dim num_nueva As Integer
        num_nueva = Val(Mid(MiVersion, 3, 3)) + 1
        mi_version_nueva = Mid(MiVersion, 1, 2) & Format(num_nueva, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mi_version_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & mi_version_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Replaces the three CFC columns named with the CRC suffix, which Version_159_160 added,
        ' with CFC-suffixed ones of the same types; the dropped columns' values are not copied
        ' across.
        Sql(Arregla_Sql("ALTER TABLE CFC DROP COLUMN TOOCRC"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC DROP COLUMN FEOCRC"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC DROP COLUMN NUOCRC"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD TOOCFC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD FEOCFC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD NUOCFC INT"), "", False, True)
        MiVersion = mi_version_nueva
        Sql("UPDATE VERSION SET VER = '" & mi_version_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & mi_version_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_163_164()
        Dim mi_version_nueva As String
        Dim num_nueva As Integer
        num_nueva = Val(Mid(MiVersion, 3, 3)) + 1
        mi_version_nueva = Mid(MiVersion, 1, 2) & Format(num_nueva, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mi_version_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & mi_version_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Sets CARCFGRAM to 'N' only for the configuration rows whose FICCFGRAM is CLI, PRO or
        ' MAE; other rows keep their value.
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'CLI'", "", False, True)
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'PRO'", "", False, True)
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'MAE'", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CHO ADD FECCHO DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD CLVDHO CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD GASDHO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD VEIDHO CHAR(12)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD CLIDHO INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DHO ADD DIEDHO INT"), "", False, True)
        MiVersion = mi_version_nueva
        Sql("UPDATE VERSION SET VER = '" & mi_version_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & mi_version_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_162_163()
        Dim mi_version_nueva As String
        Dim num_nueva As Integer
        num_nueva = Val(Mid(MiVersion, 3, 3)) + 1
        mi_version_nueva = Mid(MiVersion, 1, 2) & Format(num_nueva, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mi_version_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & mi_version_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The unique index on CODGRU is created right after the table, so each group code can
        ' appear only once.
        Sql(Arregla_Sql("CREATE TABLE GRU ( CODGRU CHAR(3),  NOMGRU CHAR(30)) "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_GRU] ON [GRU]([CODGRU])", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DESCO ADD GR1DESCO CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DESCO ADD GR2DESCO CHAR(3)"), "", False, True)
        ' Only when SqlServer is False, the first three characters of the old GRUDESCO are copied
        ' into GR1DESCO using the mid$ function; on SQL Server the column is dropped on the next
        ' line without this copy.
        If SqlServer = False Then Sql("UPDATE DESCO SET GR1DESCO = mid$(GRUDESCO,1,3) WHERE NOT (GRUDESCO IS NULL)", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DESCO DROP COLUMN GRUDESCO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DES ADD GR1DES CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DES ADD GR2DES CHAR(3)"), "", False, True)
        ' Same migration as for DESCO: copy the first three characters into GR1DES when not on SQL
        ' Server, then drop GRUDES.
        If SqlServer = False Then Sql("UPDATE DES SET GR1DES = mid$(GRUDES,1,3) WHERE NOT (GRUDES IS NULL)", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DES DROP COLUMN GRUDES"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE MODE ADD CAMMODE CHAR(3)"), "", False, True)
        ' Moves SERMODE's data into CAMMODE before the drop, so the order matters; SERMODE is then
        ' recreated as CHAR(20) and starts out empty.
        Sql("UPDATE MODE SET CAMMODE = SERMODE", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE MODE DROP COLUMN SERMODE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE MODE ADD SERMODE CHAR(20)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DESCO ADD NECDESCO CHAR(1)"), "", False, True)
        ' The code table SERTC follows the same pattern as GRU, a three-character code with a
        ' unique index and a 30-character name.
        Sql(Arregla_Sql("CREATE TABLE SERTC ( CODSERTC CHAR(3),  NOMSERTC CHAR(30)) "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_SERTC] ON [SERTC]([CODSERTC])", "", False, True)
        MiVersion = mi_version_nueva
        Sql("UPDATE VERSION SET VER = '" & mi_version_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & mi_version_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_161_162()
        Dim mi_version_nueva As String
        Dim num_nueva As Integer
        num_nueva = Val(Mid(MiVersion, 3, 3)) + 1
        mi_version_nueva = Mid(MiVersion, 1, 2) & Format(num_nueva, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mi_version_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & mi_version_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' GRUDESCO, added here as CHAR(10), is dropped again in Version_162_163 after its first
        ' three characters move to GR1DESCO.
        Sql(Arregla_Sql("ALTER TABLE DESCO ADD GRUDESCO CHAR(10)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPR1CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPR2CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPR3CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPN1CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPN2CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPN3CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPL1CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPL2CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CORTC ADD FPL3CORTC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CET ADD OBSCET MEMO"), "", False, True)
        MiVersion = mi_version_nueva
        Sql("UPDATE VERSION SET VER = '" & mi_version_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & mi_version_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_160_161()
        Dim mi_version_nueva As String
        Dim num_nueva As Integer
        num_nueva = Val(Mid(MiVersion, 3, 3)) + 1
        mi_version_nueva = Mid(MiVersion, 1, 2) & Format(num_nueva, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mi_version_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & mi_version_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Dropping and recreating CTAR discards all of its existing rows, and the unique index on
        ' CODCTAR has to be rebuilt after the new table is created.
        Sql(Arregla_Sql("DROP TABLE CTAR"), "", False, True)
        Sql(Arregla_Sql("CREATE TABLE CTAR ( CODCTAR CHAR(4),  DESCTAR CHAR(35), TEPCTAR CHAR(1),  IEPCTAR CHAR(1),  ABOCTAR DECIMAL, MONCTAR INT, INCCTAR CHAR(35))"), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_CTAR] ON [CTAR]([CODCTAR])", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD ADECLI CHAR(1)"), "", False, True)
        MiVersion = mi_version_nueva
        Sql("UPDATE VERSION SET VER = '" & mi_version_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & mi_version_nueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_159_160()
        Dim mi_version_nueva As String
        Dim num_nueva As Integer
        num_nueva = Val(Mid(MiVersion, 3, 3)) + 1
        mi_version_nueva = Mid(MiVersion, 1, 2) & Format(num_nueva, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & mi_version_nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & mi_version_nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The drop on CLI runs before the additions; under Iniciando7 a missing column only skips
        ' this statement.
        Sql(Arregla_Sql("ALTER TABLE CLI DROP COLUMN TDTPRO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TAPCLI CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD AGDCLI CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TR1CLI DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TR2CLI DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD TR3CLI DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD RA3CLI DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD TR1PRO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD TR2PRO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD TR3PRO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD RA3PRO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD DEPPRO INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD DETPRO INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD FP1CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD AG3CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD AG4CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD AG5CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD AG6CLI INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE TC1 ADD DFPTC1 INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE TC1 ADD HFPTC1 INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE TC1 ADD T01TC1 CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD FETCRC CHAR(65)"), "", False, True)
        ' These three CFC columns carry the CRC suffix and are dropped and replaced by
        ' Version_164_165.
        Sql(Arregla_Sql("ALTER TABLE CFC ADD TOOCRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD FEOCRC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD NUOCRC INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD AGEDIE INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD FPADIE INT"), "", False, True)
        ' The unique index for DTAP spans both CODDTAP and ARTDTAP, so the same article may appear
        ' under several codes but only once per code.
        Sql(Arregla_Sql("CREATE TABLE DTAP ( CODDTAP CHAR(4),  ARTDTAP CHAR(15),  PRODTAP DECIMAL, PREDTAP DECIMAL) "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_DTAP] ON [DTAP]([CODDTAP],[ARTDTAP])", "", False, True)
        ' The unique index for AGC covers AGEAGC, DOCAGC, TIPAGC and NUMAGC together, which allows
        ' one row per agent, document type and number.
        Sql(Arregla_Sql("CREATE TABLE AGC ( AGEAGC INT,  DOCAGC CHAR(3),  TIPAGC CHAR(1),  NUMAGC INT,  LIQAGC CHAR(1),  ICOAGC DECIMAL,  PORAGC DECIMAL,  BAIAGC DECIMAL) "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_AGC] ON [AGC]([AGEAGC],[DOCAGC],[TIPAGC],[NUMAGC])", "", False, True)
        MiVersion = mi_version_nueva
        Sql("UPDATE VERSION SET VER = '" & mi_version_nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & mi_version_nueva & " actualizada"
        Application.DoEvents()
    End Sub

    End Class
