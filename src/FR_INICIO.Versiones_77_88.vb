' Each method upgrades the open database by one version step, and all of them follow the same
' sequence. The method reads the shared MiVersion string and builds the next version number from
' it. It writes an X-prefixed marker into VERSION, logs through Depura and shows progress in the
' Abriendo label. It then runs its own schema or data statements, mostly through
' Sql(Arregla_Sql(...)). Finally it stores the new number in both MiVersion and VERSION. Because
' the target number comes from MiVersion and not from the method name, the methods must run in
' ascending order, or the version written will not match the changes applied.
Partial Public Class FR_INICIO

    Inherits System.Windows.Forms.Form
#Region "Actualizaciones"
    Public Sub Version_87_88()
        ' The new number keeps the first two characters and increments the three digits that start
        ' at position 3, padded back to three places: "01087" gives Mid "087", then 87 + 1 = 88,
        ' then "01088".
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        ' VER holds this X-prefixed value until the final UPDATE runs, so an upgrade that stops
        ' early leaves the marker in the table instead of a plain version number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the label and cursor before the SQL statements block the UI
        ' thread.
        System.Windows.Forms.Application.DoEvents()
        ' When Iniciando7 is set, On Error Resume Next applies to the rest of the method, so a
        ' failing statement is skipped and the version is still advanced. Otherwise the first
        ' error leaves the method before MiVersion or VER change. The marker and log calls above
        ' run before this line and are never covered by it.
        If Iniciando7 Then On Error Resume Next

        ' Dropping and re-adding the column turns the CHAR(50) CLIFAUETI created in Version_86_87
        ' into DECIMAL. Any values it held are discarded, and the new column starts empty. If the
        ' drop fails under Resume Next, the add also fails because the column still exists.
        Sql(Arregla_Sql("ALTER TABLE FAUETI DROP COLUMN CLIFAUETI"))
        sql(Arregla_Sql("ALTER TABLE FAUETI ADD CLIFAUETI DECIMAL"))

        ' MiVersion is updated first so that the next upgrade method computes its number from this
        ' result.
        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        ' Repaints the label with the completion message; the wait cursor set earlier is not
        ' restored here.
        System.Windows.Forms.Application.DoEvents()
    End Sub
#End Region
    Public Sub Version_86_87()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' CLIFAUETI starts as CHAR(50) here and becomes DECIMAL in Version_87_88.
        sql(Arregla_Sql("CREATE TABLE FAUETI ( DOCFAUETI CHAR(3),  TIPFAUETI CHAR(1),  CDCFAUETI DECIMAL,  NUMFAUETI DECIMAL,  CLIFAUETI CHAR(50),  DESFAUETI CHAR(35),  XXXFAUETI CHAR(50),  DIEFAUETI CHAR(50),  DIRFAUETI CHAR(50),  POBFAUETI  CHAR(35),  CPOFAUETI  CHAR(5),  PROFAUETI  CHAR(12),  MERFAUETI  CHAR(35),  PORFAUETI  CHAR(1),  ESTFAUETI  CHAR(2),  EMBFAUETI  CHAR(1),  NBUFAUETI  DECIMAL,  FMEFAUETI  CHAR(35),  NREFAUETI  CHAR(20),  SREFAUETI  CHAR(20),  TXTFAUETI  CHAR(60),  EA1FAUETI  CHAR(13),  EA2FAUETI  CHAR(13),  EMAFAUETI  CHAR(35),  IPOFAUETI  DECIMAL,  NU2FAUETI  DECIMAL,  PESFAUETI  DECIMAL,  LT1FAUETI  CHAR(10),  LT2FAUETI  CHAR(10),  LT3FAUETI  CHAR(10),  LT4FAUETI  CHAR(10),  LT5FAUETI  CHAR(10) )"))
        ' The unique index rejects any second row with the same DOCFAUETI, TIPFAUETI, CDCFAUETI
        ' and NUMFAUETI.
        sql(Arregla_Sql("CREATE UNIQUE INDEX [I_FAUETI] ON [FAUETI]([DOCFAUETI],[TIPFAUETI],[CDCFAUETI],[NUMFAUETI])"))

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_85_86()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' NCADPL was created as CHAR(3) in Version_80_81. Recreating it as DECIMAL empties the
        ' column for every existing DPL row.
        sql(Arregla_Sql("ALTER TABLE DPL DROP COLUMN NCADPL"))
        sql(Arregla_Sql("ALTER TABLE DPL ADD NCADPL DECIMAL"))

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_84_85()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The column has to exist before the UPDATE below can fill it.
        sql(Arregla_Sql("ALTER TABLE ENV ADD ALMENV CHAR(1)"))
        ' Sets 'N' on every row already in ENV, so older rows end up with a value in the new
        ' column instead of none.
        sql(Arregla_Sql("UPDATE ENV SET ALMENV = 'N'"))

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_83_84()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Adds a second numeric column to the DPL table created in Version_80_81.
        sql(Arregla_Sql("ALTER TABLE DPL ADD UCADPL DECIMAL"))

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_82_83()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The same column is added to CO1 and PA1, as Version_78_79 does with PAGCO1 and PAGPA1.
        sql(Arregla_Sql("ALTER TABLE CO1 ADD IRECO1 DECIMAL"))
        sql(Arregla_Sql("ALTER TABLE PA1 ADD IREPA1 DECIMAL"))

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_81_82()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        sql(Arregla_Sql("ALTER TABLE CLI ADD RIACLI DECIMAL"))
        sql(Arregla_Sql("ALTER TABLE PRO ADD RIAPRO DECIMAL"))

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_80_81()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Paired columns go to CLI and PRO, as in Version_81_82.
        sql(Arregla_Sql("ALTER TABLE CLI ADD CYCCLI DECIMAL"))
        sql(Arregla_Sql("ALTER TABLE PRO ADD CYCPRO DECIMAL"))
        ' DPL is created with NCADPL as CHAR(3). Version_85_86 later changes it to DECIMAL, and
        ' Version_83_84 adds UCADPL.
        sql(Arregla_Sql("CREATE TABLE DPL ( DOCDPL CHAR(3),  TIPDPL CHAR(1),  NUMDPL DECIMAL,  LINDPL DECIMAL,  CARDPL CHAR(50),  NCADPL CHAR(3),  QUADPL CHAR(50),  SIZDPL CHAR(50),  REFDPL CHAR(50) )  "))
        ' The unique key is document, type, number and line, so each line number appears once per
        ' document.
        sql(Arregla_Sql("CREATE UNIQUE INDEX [I_DPL] ON [DPL]([DOCDPL],[TIPDPL],[NUMDPL],[LINDPL])"))
        ' These INSERTs go to Sql directly, without Arregla_Sql. The doubled quotes in ''50''
        ' store '50' with its quotes inside EN3CFGTRA. In each row, EN3CFGTRA and SA3CFGTRA list
        ' the same number of entries: 11, 3 and 4.
        Sql("INSERT INTO CFGTRA (CODCFGTRA, DESCFGTRA, EN1CFGTRA, EN2CFGTRA, EN3CFGTRA, SA1CFGTRA, SA2CFGTRA, SA3CFGTRA, GRACFGTRA) VALUES ('CONTAP-01','TRASVASE DE CONTAP DAS','!DIRSIN\CONTAP.MDB','DIARIO','ASIEN,LINEA,FECHA,SUBCTA,CONCEPTO,IMPORTE,DOH,IVA,0,DOCUMENTO,''50''','BRALETRO.MDB','DAS','ASIDAS,LINDAS,FECDAS,CUEDAS,AMPDAS,IMPDAS,COADAS,IVADAS,TIPDAS,JUSDAS,CONDAS','S')")
        Sql("INSERT INTO CFGTRA (CODCFGTRA, DESCFGTRA, EN1CFGTRA, EN2CFGTRA, EN3CFGTRA, SA1CFGTRA, SA2CFGTRA, SA3CFGTRA, GRACFGTRA) VALUES ('CONTAP-02','TRASVASE DE CONTAP CAS','!DIRSIN\CONTAP.MDB','DIARIO','ASIEN,FECHA,0','BRALETRO.MDB','CAS','ASICAS,FECCAS,TIPCAS','S')")
        Sql("INSERT INTO CFGTRA (CODCFGTRA, DESCFGTRA, EN1CFGTRA, EN2CFGTRA, EN3CFGTRA, SA1CFGTRA, SA2CFGTRA, SA3CFGTRA, GRACFGTRA) VALUES ('CONTAP-03','TRASVASE DE CONTAP MAE','!DIRSIN\CONTAP.MDB','SUBCTA','COD,TITULO,NIF,CODPOSTAL','BRALETRO.MDB','MAE','CLVMAE,NOMMAE,CIFMAE,CPOMAE','S')")

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_79_80()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' The existence check means a repeated run adds no second FPA row with code 97.
        If Not Existe_Fpa(97) Then
            Dim mQuery As System.Data.DataRow = New_row("FPA")
            mQuery("CODFPA") = 97
            mQuery("DESFPA") = "PAGARÉ"
            mQuery("NVNFPA") = 1
            mQuery("IMRFPA") = "S"
            mQuery("EFEFPA") = "N"
            mQuery("ESTFPA") = "B"
            ' The row built by New_row is only stored once Graba is called with it.
            Graba("FPA", mQuery, "A")
        End If

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_78_79()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        sql(Arregla_Sql("ALTER TABLE CAR ADD VA0CAR CHAR(3)"))
        sql(Arregla_Sql("ALTER TABLE CAR ADD VA1CAR CHAR(1)"))
        sql(Arregla_Sql("ALTER TABLE CAR ADD VA2CAR DECIMAL"))
        sql(Arregla_Sql("ALTER TABLE CAR ADD VA3CAR DECIMAL"))
        sql(Arregla_Sql("ALTER TABLE CPR ADD VA0CPR CHAR(3)"))
        sql(Arregla_Sql("ALTER TABLE CPR ADD VA1CPR CHAR(1)"))
        sql(Arregla_Sql("ALTER TABLE CPR ADD VA2CPR DECIMAL"))
        sql(Arregla_Sql("ALTER TABLE CPR ADD VA3CPR DECIMAL"))
        sql(Arregla_Sql("ALTER TABLE CO1 ADD PAGCO1 CHAR(1)"))
        sql(Arregla_Sql("ALTER TABLE PA1 ADD PAGPA1 CHAR(1)"))
        ' The rename finds its row through DRNACU 26, and the new row takes DRNACU 27.
        Sql("UPDATE ACU SET DESACU = 'TALONES DE CLIENTES' WHERE DRNACU = 26")
        ' No existence check precedes this INSERT, so each run of this method adds a further row
        ' with DRNACU 27.
        Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'PAGARES EMITIDOS',27)")

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Version_77_78()
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim NuevaVersion As String = Mid(MiVersion, 1, 2) + Format(i, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Rows whose CLVMAE is blank after RTRIM are removed first, because trimming would
        ' otherwise leave them with an empty key.
        Sql("DELETE FROM MAE WHERE RTRIM(CLVMAE) = ''")
        ' Strips trailing spaces from the remaining keys, so a key stored as "ABC   " becomes
        ' "ABC".
        Sql("UPDATE MAE SET CLVMAE = RTRIM(CLVMAE)")

        MiVersion = NuevaVersion
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
