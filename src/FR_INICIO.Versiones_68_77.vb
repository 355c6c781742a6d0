' Schema upgrade steps for the database, each step moving the stored version number forward by
' one. Every Version_ method follows the same sequence: it derives the next version from
' MiVersion, writes an X-prefixed marker to the VERSION table, logs through Depura, shows progress
' in the Abriendo label, runs its DDL or data statements through Sql, and then stores the new
' version in both MiVersion and VERSION. Because each step reads MiVersion as updated by the step
' before it, the methods must run in ascending order, one after another. When Iniciando7 is set, a
' failing statement is skipped and the step still completes.
Partial Public Class FR_INICIO
    Inherits Form

    ''' <summary>
    ''' Adds lookup indexes on the SqlServer backend only; on any other backend nothing changes
    ''' except the version number.
    ''' </summary>
    Public Sub Version_76_77()
        ' Characters 3 to 5 hold the counter and the first two are kept as a prefix: "01076" gives
        ' Val("076") = 76, Num 77, Nueva "01077". A string shorter than three characters yields
        ' Val("") = 0, so Nueva ends in "001". A counter of 999 formats as "1000", which lengthens
        ' the string.
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        ' The X-prefixed value stays stored if the step stops before the final UPDATE, so an
        ' unfinished upgrade is not recorded as a completed version.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        ' Logs the old and new versions together with Datos_Catalogo_Usuario(), so each upgrade
        ' can be traced to the catalogue and user that ran it.
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the label text and the wait cursor repaint before the slow statements block the UI
        ' thread.
        Application.DoEvents()
        ' Without Iniciando7, an exception leaves the method at once, skipping the final UPDATE,
        ' so VERSION keeps the X-prefixed value.
        If Iniciando7 Then On Error Resume Next
        ' The bracketed CREATE INDEX statements are sent raw, without Arregla_Sql. Each one
        ' indexes the column named in it on its table; CAS is indexed on FECCAS.
        If SqlServer Then
            Sql("CREATE INDEX [I_CAR_CLI] ON [CAR]([CLICAR])", "", False, True)
            Sql("CREATE INDEX [I_CPR_PRO] ON [CPR]([PROCPR])", "", False, True)
            Sql("CREATE INDEX [I_CRC_CLI] ON [CRC]([CLICRC])", "", False, True)
            Sql("CREATE INDEX [I_CPC_CLI] ON [CPC]([CLICPC])", "", False, True)
            Sql("CREATE INDEX [I_CAC_CLI] ON [CAC]([CLICAC])", "", False, True)
            Sql("CREATE INDEX [I_CFC_CLI] ON [CFC]([CLICFC])", "", False, True)
            Sql("CREATE INDEX [I_CRP_PRO] ON [CRP]([PROCRP])", "", False, True)
            Sql("CREATE INDEX [I_CPP_PRO] ON [CPP]([PROCPP])", "", False, True)
            Sql("CREATE INDEX [I_CAP_PRO] ON [CAP]([PROCAP])", "", False, True)
            Sql("CREATE INDEX [I_CFP_PRO] ON [CFP]([PROCFP])", "", False, True)
            Sql("CREATE INDEX [I_CAS_FEC] ON [CAS]([FECCAS])", "", False, True)
        End If

        ' MiVersion is assigned before the final write so the next Version_ method in the chain
        ' computes its own Nueva from this value.
        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the CONCFGLIS column to CFGLIS.
    ''' </summary>
    Public Sub Version_75_76()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' ALTER and CREATE TABLE text is passed through Arregla_Sql before Sql, while index,
        ' UPDATE VERSION and INSERT statements go to Sql unchanged.
        Sql(Arregla_Sql("ALTER TABLE CFGLIS ADD CONCFGLIS CHAR(250)"), "", False, True)

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates three tables, M01, M02 and M03, each keyed by a year-like ANO column plus one other
    ''' key column, with a unique index on that pair.
    ''' </summary>
    Public Sub Version_74_75()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' M01 holds ANOM01 and ARTM01 plus four groups of twelve numbered DECIMAL columns: UC, UV,
        ' IC and IV, 01 to 12.
        Sql(Arregla_Sql("CREATE TABLE M01 ( ANOM01 DECIMAL,  ARTM01 CHAR(15),  UC01M01 DECIMAL,  UC02M01 DECIMAL,  UC03M01 DECIMAL,  UC04M01 DECIMAL,  UC05M01 DECIMAL,  UC06M01 DECIMAL,  UC07M01 DECIMAL,  UC08M01 DECIMAL,  UC09M01 DECIMAL,  UC10M01 DECIMAL,  UC11M01 DECIMAL,  UC12M01 DECIMAL,  UV01M01 DECIMAL,  UV02M01 DECIMAL,  UV03M01 DECIMAL,  UV04M01 DECIMAL,  UV05M01 DECIMAL,  UV06M01 DECIMAL,  UV07M01 DECIMAL,  UV08M01 DECIMAL,  UV09M01 DECIMAL,  UV10M01 DECIMAL,  UV11M01 DECIMAL,  UV12M01 DECIMAL,  IC01M01 DECIMAL,  IC02M01 DECIMAL,  IC03M01 DECIMAL,  IC04M01 DECIMAL,  IC05M01 DECIMAL,  IC06M01 DECIMAL,  IC07M01 DECIMAL,  IC08M01 DECIMAL,  IC09M01 DECIMAL,  IC10M01 DECIMAL,  IC11M01 DECIMAL,  IC12M01 DECIMAL,  IV01M01 DECIMAL,  IV02M01 DECIMAL,  IV03M01 DECIMAL,  IV04M01 DECIMAL,  IV05M01 DECIMAL,  IV06M01 DECIMAL,  IV07M01 DECIMAL,  IV08M01 DECIMAL,  IV09M01 DECIMAL,  IV10M01 DECIMAL,  IV11M01 DECIMAL,  IV12M01 DECIMAL )  "), "", False, True)
        ' The unique index allows only one M01 row per (ANOM01, ARTM01) pair, so writers must
        ' update an existing row rather than insert a second one.
        Sql("CREATE UNIQUE INDEX [I_M01] ON [M01]([ANOM01],[ARTM01])", "", False, True)
        ' M02 is keyed by CLIM02 and has only the twelve IV columns.
        Sql(Arregla_Sql("CREATE TABLE M02 ( ANOM02 DECIMAL,  CLIM02 DECIMAL,  IV01M02 DECIMAL,  IV02M02 DECIMAL,  IV03M02 DECIMAL,  IV04M02 DECIMAL,  IV05M02 DECIMAL,  IV06M02 DECIMAL,  IV07M02 DECIMAL,  IV08M02 DECIMAL,  IV09M02 DECIMAL,  IV10M02 DECIMAL,  IV11M02 DECIMAL,  IV12M02 DECIMAL )  "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_M02] ON [M02]([ANOM02],[CLIM02])", "", False, True)
        ' M03 is keyed by PROM03 and has only the twelve IC columns.
        Sql(Arregla_Sql("CREATE TABLE M03 ( ANOM03 DECIMAL,  PROM03 DECIMAL,  IC01M03 DECIMAL,  IC02M03 DECIMAL,  IC03M03 DECIMAL,  IC04M03 DECIMAL,  IC05M03 DECIMAL,  IC06M03 DECIMAL,  IC07M03 DECIMAL,  IC08M03 DECIMAL,  IC09M03 DECIMAL,  IC10M03 DECIMAL,  IC11M03 DECIMAL,  IC12M03 DECIMAL )  "), "", False, True)
        Sql("CREATE UNIQUE INDEX [I_M03] ON [M03]([ANOM03],[PROM03])", "", False, True)

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds CTRCAJ to CAJ as a single DECIMAL column.
    ''' </summary>
    Public Sub Version_73_74()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CAJ ADD CTRCAJ DECIMAL"), "", False, True)

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the same CAJ-suffixed DECIMAL column to each of CRC, CPC, CAC and CFC, so these four
    ''' tables keep a matching layout.
    ''' </summary>
    Public Sub Version_72_73()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CRC ADD CAJCRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD CAJCPC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD CAJCAC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD CAJCFC DECIMAL"), "", False, True)

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a NU3 DECIMAL column to the same four tables: CRC, CPC, CAC and CFC.
    ''' </summary>
    Public Sub Version_71_72()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CRC ADD NU3CRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD NU3CPC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD NU3CAC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD NU3CFC DECIMAL"), "", False, True)

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds HOR columns to CAJ and to the four C tables, PAG columns to the four C tables, and USU,
    ''' CAJ and HOR columns to COB and PAG.
    ''' </summary>
    Public Sub Version_70_71()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("ALTER TABLE CAJ ADD HORCAJ DECIMAL"), "", False, True)
        ' Only CAJ has its new column backfilled with 0 on existing rows. Every other column added
        ' in this step is left without a value on existing rows.
        Sql(Arregla_Sql("UPDATE CAJ SET HORCAJ = 0"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD HORCRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD PAGCRC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD HORCPC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD PAGCPC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD HORCAC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD PAGCAC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD HORCFC DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD PAGCFC DECIMAL"), "", False, True)
        ' COB and PAG receive the same three columns: an 8-character USU column and the DECIMAL
        ' CAJ and HOR columns.
        Sql(Arregla_Sql("ALTER TABLE COB ADD USUCOB CHAR(8)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE COB ADD CAJCOB DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE COB ADD HORCOB DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PAG ADD USUPAG CHAR(8)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PAG ADD CAJPAG DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PAG ADD HORPAG DECIMAL"), "", False, True)

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates AEA, which links an EANAEA code to an ARTAEA value and a CANAEA quantity.
    ''' </summary>
    Public Sub Version_69_70()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Sql(Arregla_Sql("CREATE TABLE AEA ( EANAEA CHAR(25),  ARTAEA CHAR(15),  CANAEA DECIMAL )  "), "", False, True)
        ' Only EANAEA is unique, so each code appears once while one ARTAEA value may appear under
        ' several codes.
        Sql("CREATE UNIQUE INDEX [I_AEA] ON [AEA]([EANAEA])", "", False, True)
        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Seeds the AVI-PEDPRO parameter row in PAR with the value 'S'.
    ''' </summary>
    Public Sub Version_68_69()
        Dim Num As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Nueva = Mid(MiVersion, 1, 2) & Format(Num, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Runs once, at the move to this version. If a row with this CODPAR already exists and PAR
        ' rejects the duplicate, the error is skipped only when Iniciando7 is set.
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('AVI-PEDPRO','S','AVISA si se retrasa un pedido de proveedor')", "", False, True)
        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Nueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva & " actualizada"
        Application.DoEvents()
    End Sub

End Class
