' Upgrades the database schema one version number at a time. Each method computes the next version
' from MiVersion and first stores an X-prefixed copy of the current version in VERSION. It then
' shows progress on Abriendo, runs its table and index changes through Sql, and finally sets
' MiVersion and VERSION to the new value. Because each method reads MiVersion and leaves it
' advanced, calling them in sequence moves the version forward one step per call. Iniciando7
' decides whether a failing statement is skipped or stops the method before the new version is
' stored.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_1006_1007()
        Dim VV As Integer
        Dim WW As String
        ' Takes four characters from position 3 as the number. With "1006" there, VV is 1007 and
        ' WW is the same two leading characters followed by "1007".
        VV = Val(Mid(MiVersion, 3, 4)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        ' Stores the current version with an X in front before any change. If the method stops
        ' before the final update, the table keeps this marked value rather than either plain
        ' version.
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        ' Failing statements from here on are skipped only while Iniciando7 is true, for example
        ' adding a column that already exists. Otherwise an error leaves the method before
        ' MiVersion and VERSION are advanced.
        If Iniciando7 Then On Error Resume Next
        ' INCOTCLI is added only when Se_Sustituye_Tabla returns False for CLI. The DPC and BCO
        ' columns are added either way.
        If Not Se_Sustituye_Tabla("CLI") Then
            Sql("ALTER TABLE CLI ADD INCOTCLI VARCHAR(30)")
        End If
        Sql("ALTER TABLE DPC ADD PALDPC INTEGER")
        Sql("ALTER TABLE DPC ADD NCADPC INTEGER")
        Sql("ALTER TABLE BCO ADD XMLREMBCO CHAR(1)")
        ' MiVersion is advanced in memory as well as in the table, so the next upgrade method
        ' starts from WW.
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1005_1006()
        Dim VV As Integer
        Dim WW As String
        VV = Val(Mid(MiVersion, 3, 4)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Campos As String
        Dim DsGrabar As DataSet
        Dim Fila As DataRow
        ' ESTTAR defaults to 'P' for rows inserted without it.
        Campos = "CREATE TABLE TAR (" &
                 " CODTAR INTEGER NOT NULL, " &
                 " FECTAR DATE NOT NULL, " &
                 " HORTAR DECIMAL NOT NULL, " &
                 " USUTAR CHAR(10) NOT NULL, " &
                 " ESTTAR CHAR(1) NOT NULL DEFAULT 'P', " &
                 " ACCTAR CHAR(250) " &
                 ")  "
        Sql(Arregla_Sql(Campos))
        ' SQL Server gets a clustered primary key on CODTAR and other engines get a unique index
        ' with the same name, so CODTAR stays unique either way.
        If SqlServer Then
            Sql("ALTER TABLE [TAR] WITH NOCHECK ADD CONSTRAINT [I_TAR] PRIMARY KEY CLUSTERED (" &
                "[CODTAR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_TAR] ON [TAR]([CODTAR])")
        End If
        ' ESTTAR is indexed without uniqueness, so repeated values are allowed.
        Sql("CREATE INDEX [I_TAR_EST] ON [TAR]([ESTTAR])")
        ' COUNT returns a single row with a single value, which is read below to set the new row's
        ' ACTCFGTAR.
        DsGrabar = Sel("SELECT COUNT(*) FROM CFGTAR WHERE ACTCFGTAR = 'S'")
        Fila = New_row("CFGTAR")
        Fila("NOMCFGTAR") = "BRALETRO-TAR"
        Fila("USUCFGTAR") = "TAREAS"
        Fila("DESCFGTAR") = "EJECUTAR TAREAS O PETICIONES"
        Fila("ACCCFGTAR") = "(FUN-PROCESATAR=)"
        Fila("SEMCFGTAR") = "T"
        Fila("CADCFGTAR") = 3
        ' Dates are written as day/month/year strings.
        Fila("FEICFGTAR") = "01/01/1900"
        Fila("FEFCFGTAR") = "31/12/2075"
        ' The new entry is active only when no other row is. With two active rows the count is 2,
        ' so it is stored with 'N'.
        If DsGrabar.Tables(0).Rows(0)(0) > 0 Then
            Fila("ACTCFGTAR") = "N"
        Else
            Fila("ACTCFGTAR") = "S"
        End If
        Fila("HINCFGTAR") = 0.01
        Fila("HFICFGTAR") = 23.59
        ' QuitarNulos runs on the filled row before Graba writes it to CFGTAR.
        QuitarNulos(Fila)
        Graba("CFGTAR", Fila)
        ' Any CFGTAR row whose FEFCFGTAR falls in 2020 gets the same 31/12/2075 end date as the
        ' new row.
        Sql("UPDATE CFGTAR SET FEFCFGTAR = '31/12/2075' WHERE YEAR(FEFCFGTAR) = 2020")
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_1004_1005()
        Dim VV As Integer
        Dim WW As String
        VV = Val(Mid(MiVersion, 3, 4)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        Dim Campos As String
        ' The error handling is switched on after the Dim here, so it still covers both POR column
        ' additions.
        If Iniciando7 Then On Error Resume Next
        ' Both POR statements pass through Arregla_Sql before Sql runs them, while some other
        ' methods call Sql directly.
        Campos = "ALTER TABLE POR ADD IMPPESPOR DECIMAL"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE POR ADD IMPVOLPOR DECIMAL"
        Sql(Arregla_Sql(Campos))
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1003_1004()
        Dim VV As Integer
        Dim WW As String
        VV = Val(Mid(MiVersion, 3, 4)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        ' KOUARA is added only when Se_Sustituye_Tabla returns False for ARA. No other change is
        ' made in this step.
        If Not Se_Sustituye_Tabla("ARA") Then
            Sql("ALTER TABLE ARA ADD KOUARA CHAR(1)")
        End If
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1002_1003()
        Dim VV As Integer
        Dim WW As String
        VV = Val(Mid(MiVersion, 3, 4)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Campos As String
        ' The three CES columns go through Arregla_Sql. The CPC, WDPE and DPC columns that follow
        ' go straight to Sql.
        Campos = "ALTER TABLE CES ADD DIXORICES DECIMAL"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE CES ADD DIYORICES DECIMAL"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE CES ADD DIZORICES DECIMAL"
        Sql(Arregla_Sql(Campos))
        Sql("ALTER TABLE CPC ADD SITUACPC CHAR(1)")
        Sql("ALTER TABLE WDPE ADD FEETXTWDPE VARCHAR(50)")
        Sql("ALTER TABLE WDPE ADD CANTXTWDPE VARCHAR(50)")
        Sql("ALTER TABLE DPC ADD FEETXTDPC VARCHAR(50)")
        Sql("ALTER TABLE DPC ADD CANTXTDPC VARCHAR(50)")
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_1001_1002()
        Dim VV As Integer
        Dim WW As String
        VV = Val(Mid(MiVersion, 3, 4)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim Campos As String
        ' Each ALTER is a separate statement. While errors are skipped, one failure does not block
        ' the rest.
        Campos = "ALTER TABLE HCLI ADD DIEHCLI INTEGER"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE HPRO ADD DIEHPRO INTEGER"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE CFA ADD GUIACFA VARCHAR(30)"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE CFA ADD CERTCFA VARCHAR(30)"
        Sql(Arregla_Sql(Campos))
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_1000_1001()
        Dim VV As Integer
        Dim WW As String
        VV = Val(Mid(MiVersion, 3, 4)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        ' GRUARA in ARA is resized to 40 characters, the same width given to GRUARADF5 and
        ' GRUARADF1 below.
        Sql(Arregla_Sql("ALTER TABLE ARA ALTER COLUMN GRUARA VARCHAR(40)"))
        Dim Campos As String
        ' PESMEDART is added only when Se_Sustituye_Tabla returns False for ART. The DF1, DES and
        ' DF5 columns are added either way.
        If Not Se_Sustituye_Tabla("ART") Then
            Campos = "ALTER TABLE ART ADD PESMEDART DECIMAL"
            Sql(Arregla_Sql(Campos))
        End If
        Campos = "ALTER TABLE DF1 ADD TIPCESDF1 CHAR(1)"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE DES ADD SUSDES CHAR(1)"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE DF5 ADD GRUARADF5 VARCHAR(40)"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE DF1 ADD GRUARADF1 VARCHAR(40)"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE DF5 ADD OB1ARADF5 VARCHAR(65)"
        Sql(Arregla_Sql(Campos))
        Campos = "ALTER TABLE DF1 ADD OB1ARADF1 VARCHAR(65)"
        Sql(Arregla_Sql(Campos))
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_999_1000()
        Dim VV As Integer
        Dim WW As String
        ' Reads three digits but formats four. "999" gives VV 1000 and WW ending in "1000", which
        ' is why the later methods read four characters.
        VV = Val(Mid(MiVersion, 3, 3)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "0000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        ' No schema change happens here. The step only moves the stored version onto the
        ' four-digit form.
        If Iniciando7 Then On Error Resume Next
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub


    Public Sub Version_998_999()
        Dim VV As Integer
        Dim WW As String
        VV = Val(Mid(MiVersion, 3, 3)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        If Iniciando7 Then On Error Resume Next
        Dim DsAux As DataSet
        ' WHERE 1=0 returns no rows but still fills the column list, so A_PROARA can be tested
        ' without reading data.
        DsAux = Sel("SELECT * FROM ARA WHERE 1=0")
        ' IndexOf gives -1 when the column is absent, so the ALTER runs only when needed, even
        ' without error skipping.
        If DsAux.Tables(0).Columns.IndexOf("A_PROARA") = -1 Then
            Sql(Arregla_Sql("ALTER TABLE ARA ADD A_PROARA INTEGER"))
        End If
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_997_998()
        Dim VV As Integer
        Dim WW As String
        ' With "997" from position 3, VV is 998. Format keeps three digits, so WW ends in "998".
        VV = Val(Mid(MiVersion, 3, 3)) + 1
        WW = Mid(MiVersion, 1, 2) & Format(VV, "000")
        Sql("UPDATE VERSION SET VER = '" + "X" + MiVersion + "'")
        Depura("Actualizando versión " & MiVersion & " a " & WW & " " +
               Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") " &
                        "Actualizando versión " & MiVersion & " a " &
                        WW & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' On SQL Server, FAMDEXT is added as NOT NULL DEFAULT 0, so existing rows get 0 and the
        ' column can join the primary key rebuilt below. Other engines add it without that clause.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE DEXT ADD FAMDEXT INTEGER NOT NULL DEFAULT 0"))
        Else
            Sql(Arregla_Sql("ALTER TABLE DEXT ADD FAMDEXT INTEGER"))
        End If
        ' I_DEXT is dropped first because a key with the same name is recreated below with FAMDEXT
        ' as a third column.
        Sql("ALTER TABLE [DEXT] DROP CONSTRAINT [I_DEXT]")
        If SqlServer Then
            ' The key now spans CODDEXT, ARTDEXT and FAMDEXT, so the same CODDEXT and ARTDEXT pair
            ' may repeat with different FAMDEXT values.
            Sql("ALTER TABLE [DEXT] WITH NOCHECK ADD CONSTRAINT [I_DEXT] PRIMARY KEY CLUSTERED (" &
                "[CODDEXT],[ARTDEXT],[FAMDEXT]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DEXT] ON [DEXT]([CODDEXT],[ARTDEXT],[FAMDEXT])")
        End If
        ' Removes every PAR row whose CODPAR starts with TPVVA, since the % matches any suffix.
        Sql("DELETE FROM PAR WHERE CODPAR LIKE 'TPVVA%'")
        MiVersion = WW
        Sql("UPDATE VERSION SET VER = '" + WW + "'")
        Abriendo.Text = "Nueva versión " & WW & " actualizada"
        Application.DoEvents()
    End Sub

End Class
