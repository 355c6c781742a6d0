' Upgrades the database schema in single steps from version 397 to 403, with one method per step.
' Every method follows the same frame. It derives the target version from MiVersion, stores the
' current version with an X prefix in VERSION, runs its schema statements, and then stores the
' target version and updates MiVersion. Because each step reads MiVersion rather than its own
' name, the steps chain only if they are called in ascending order, each while MiVersion holds its
' source version. Most statements branch on SqlServer, and several branches do nothing on the
' other engine.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.IO.File
Imports System.Drawing.Printing
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_402_403()
        Dim NNVR As String
        Dim NVR As Integer
        ' MiVersion is split into a two-character prefix and a three-digit number. For example,
        ' "04402" gives NVR 403 and NNVR "04403". A non-numeric middle part gives Val 0, so NNVR
        ' ends in "001". A middle part of 999 formats as "1000" and makes NNVR six characters
        ' long.
        NVR = Val(Mid(MiVersion, 3, 3)) + 1
        NNVR = Mid(MiVersion, 1, 2) & Format(NVR, "000")
        ' The X-prefixed value stays in VERSION until the final update below, so a run that stops
        ' partway leaves the table marked with it.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NNVR & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NNVR & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Errors are skipped statement by statement only while Iniciando7 is set, so a column that
        ' already exists does not stop the step. Otherwise any exception reaching this method
        ' leaves it before the final VERSION update, and the X-prefixed value remains.
        If Iniciando7 Then On Error Resume Next
        ' The modal box blocks the upgrade until the user dismisses it, and the schema work starts
        ' only after that.
        MsgBox(MiVersion & " ---> " & NNVR & " *** AVISO *** Esta actualización puede tardar algunos minutos" & Chr(13) & _
               "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo." & Chr(13) & Chr(13) & _
               "                 *** Pulse intro para continuar ***")
'-----------------------------------------------------------------------------------------------------------

        Dim H_Tablas As Boolean = True
        ' The ARA columns are added only when table substitution is off, or when
        ' Se_Sustituye_Tabla reports False for ARA.
        If Haz_Susti_Tablas Then
            If Se_Sustituye_Tabla("ARA") Then H_Tablas = False
        End If
        If H_Tablas Then
            Dim ssl As String
            If SqlServer Then
                ' On SQL Server, adding a nullable column with DEFAULT fills existing rows with
                ' NULL. Only later inserts get 0.
                ssl = "ALTER TABLE ARA ADD PSCPARA DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(ssl))
                ssl = "ALTER TABLE ARA ADD PSPPARA DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(ssl))
            Else
                ' Without a default, existing and newly inserted rows get NULL in these columns
                ' unless a value is supplied.
                ssl = "ALTER TABLE ARA ADD PSCPARA DECIMAL"
                Sql(Arregla_Sql(ssl))
                ssl = "ALTER TABLE ARA ADD PSPPARA DECIMAL"
                Sql(Arregla_Sql(ssl))
            End If
        End If
'-----------------------------------------------------------------------------------------------------------

        Dim SSQL As String
        ' On SQL Server, the views built with SELECT * in Version_401_402 fix their column list
        ' when they are created. These PE1 columns appear in those views only after the views are
        ' recreated or refreshed.
        If SqlServer Then
            ' On SQL Server, a bare DECIMAL is DECIMAL(18,0), so these columns hold whole numbers
            ' only.
            SSQL = "ALTER TABLE DRC ADD PE1DRC DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DPC ADD PE1DPC DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DAC ADD PE1DAC DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DFC ADD PE1DFC DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DRP ADD PE1DRP DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DPP ADD PE1DPP DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DAP ADD PE1DAP DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DFP ADD PE1DFP DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
        Else
            SSQL = "ALTER TABLE DRC ADD PE1DRC DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DPC ADD PE1DPC DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DAC ADD PE1DAC DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DFC ADD PE1DFC DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DRP ADD PE1DRP DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DPP ADD PE1DPP DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DAP ADD PE1DAP DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DFP ADD PE1DFP DECIMAL"
            Sql(Arregla_Sql(SSQL))
        End If
        ' MiVersion is updated before VERSION so that the next step in the chain reads the new
        ' value even if the UPDATE below fails under Resume Next.
        MiVersion = NNVR
        Sql("UPDATE VERSION SET VER = '" & NNVR & "'")
        Abriendo.Text = "Nueva versión " & NNVR & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_401_402()
        Dim NNVR As String
        Dim NVR As Integer
        NVR = Val(Mid(MiVersion, 3, 3)) + 1
        NNVR = Mid(MiVersion, 1, 2) & Format(NVR, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NNVR & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NNVR & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
'-----------------------------------------------------------------------------------------------------------
        Dim SSQL As String
'-----------------------------------------------------------------------------------------------------------
        If SqlServer Then
            ' WHERE 1=1 touches every row, and REPLACE leaves rows without the misspelling
            ' unchanged, so running this again is harmless. These text corrections run only on SQL
            ' Server.
            SSQL = "UPDATE CFGLIS SET DESCFGLIS = REPLACE(DESCFGLIS, 'REPARACIÓNES', 'REPARACIONES') WHERE 1=1"
            Sql(SSQL)
            SSQL = "UPDATE CFGLIS SET DESCFGLIS = REPLACE(DESCFGLIS, 'M-QUINAS', 'MÁQUINAS') WHERE 1=1"
            Sql(SSQL)
            Dim VIS As String = "VI_CRC_DRC"
            ' CREATE VIEW fails if the view already exists, so the existence check against
            ' SYSOBJECTS with type 'V' lets this step be rerun.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            ' SELECT * over both joined tables requires that the header and detail tables share no
            ' column name, which the per-table suffixes in the column names keep true. A header
            ' row matches its detail rows on DOC, TIP and NUM against CDC.
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CRC INNER JOIN DRC ON CRC.DOCCRC = DRC.DOCDRC AND CRC.TIPCRC = DRC.TIPDRC AND CRC.NUMCRC = DRC.CDCDRC ")
            VIS = "VI_CPC_DPC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CPC INNER JOIN DPC ON CPC.DOCCPC = DPC.DOCDPC AND CPC.TIPCPC = DPC.TIPDPC AND CPC.NUMCPC = DPC.CDCDPC ")
            VIS = "VI_CAC_DAC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CAC INNER JOIN DAC ON CAC.DOCCAC = DAC.DOCDAC AND CAC.TIPCAC = DAC.TIPDAC AND CAC.NUMCAC = DAC.CDCDAC ")
            VIS = "VI_CFC_DFC"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CFC INNER JOIN DFC ON CFC.DOCCFC = DFC.DOCDFC AND CFC.TIPCFC = DFC.TIPDFC AND CFC.NUMCFC = DFC.CDCDFC ")
            VIS = "VI_CRP_DRP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            ' The provider-side detail tables join on CDP instead of CDC.
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CRP INNER JOIN DRP ON CRP.DOCCRP = DRP.DOCDRP AND CRP.TIPCRP = DRP.TIPDRP AND CRP.NUMCRP = DRP.CDPDRP ")
            VIS = "VI_CPP_DPP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CPP INNER JOIN DPP ON CPP.DOCCPP = DPP.DOCDPP AND CPP.TIPCPP = DPP.TIPDPP AND CPP.NUMCPP = DPP.CDPDPP ")
            VIS = "VI_CAP_DAP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CAP INNER JOIN DAP ON CAP.DOCCAP = DAP.DOCDAP AND CAP.TIPCAP = DAP.TIPDAP AND CAP.NUMCAP = DAP.CDPDAP ")
            VIS = "VI_CFP_DFP"
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & VIS & "' AND TYPE = 'V') DROP VIEW " & VIS & " ")
            Sql("CREATE VIEW " & VIS & " AS SELECT * FROM CFP INNER JOIN DFP ON CFP.DOCCFP = DFP.DOCDFP AND CFP.TIPCFP = DFP.TIPDFP AND CFP.NUMCFP = DFP.CDPDFP ")
        End If
'-----------------------------------------------------------------------------------------------------------
        MiVersion = NNVR
        ' Non-SQL Server databases receive only the version change in this step.
        Sql("UPDATE VERSION SET VER = '" & NNVR & "'")
        Abriendo.Text = "Nueva versión " & NNVR & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_400_401()
        Dim NNVR As String
        Dim NVR As Integer
        NVR = Val(Mid(MiVersion, 3, 3)) + 1
        NNVR = Mid(MiVersion, 1, 2) & Format(NVR, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NNVR & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NNVR & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
'-----------------------------------------------------------------------------------------------------------
        Dim SSQL As String
'-----------------------------------------------------------------------------------------------------------
            SSQL = "ALTER TABLE PAR ALTER COLUMN NOMPAR VARCHAR(150)"
            ' The widening runs on both engines through Arregla_Sql, unlike the other steps, which
            ' split by engine. The SqlServer block below is empty, so nothing engine-specific
            ' happens here.
            Sql(Arregla_Sql(SSQL))
'-----------------------------------------------------------------------------------------------------------
        If SqlServer Then
        Else
        End If
'-----------------------------------------------------------------------------------------------------------
        MiVersion = NNVR
        Sql("UPDATE VERSION SET VER = '" & NNVR & "'")
        Abriendo.Text = "Nueva versión " & NNVR & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_399_400()
        Dim NNVR As String
        Dim NVR As Integer
        NVR = Val(Mid(MiVersion, 3, 3)) + 1
        NNVR = Mid(MiVersion, 1, 2) & Format(NVR, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NNVR & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NNVR & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
'-----------------------------------------------------------------------------------------------------------
        Dim SSQL As String
'-----------------------------------------------------------------------------------------------------------
        If SqlServer Then
            ' NOT NULL with DEFAULT makes SQL Server fill existing rows with 0, unlike the
            ' nullable ARA columns in Version_402_403.
            SSQL = "ALTER TABLE DF1 ADD PESDF1 DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DF2 ADD PESDF2 DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(SSQL))
        Else
            ' On the other engine these columns are nullable and have no default, so existing rows
            ' hold NULL.
            SSQL = "ALTER TABLE DF1 ADD PESDF1 DECIMAL"
            Sql(Arregla_Sql(SSQL))
            SSQL = "ALTER TABLE DF2 ADD PESDF2 DECIMAL"
            Sql(Arregla_Sql(SSQL))
        End If
'-----------------------------------------------------------------------------------------------------------
        MiVersion = NNVR
        Sql("UPDATE VERSION SET VER = '" & NNVR & "'")
        Abriendo.Text = "Nueva versión " & NNVR & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_398_399()
        Dim NNVR As String
        Dim NVR As Integer
        NVR = Val(Mid(MiVersion, 3, 3)) + 1
        NNVR = Mid(MiVersion, 1, 2) & Format(NVR, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NNVR & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NNVR & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
'-----------------------------------------------------------------------------------------------------------
        MsgBox(MiVersion & " ---> " & NNVR & " *** AVISO *** Esta actualización puede tardar algunos minutos" & Chr(13) & _
               "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo." & Chr(13) & Chr(13) & _
               "                 *** Pulse intro para continuar ***")
'-----------------------------------------------------------------------------------------------------------
        If SqlServer Then
            ' SSQL is declared separately in each branch because its scope is the If block.
            Dim SSQL As String
            ' Existing articles receive 'U' because the column is NOT NULL with a default. On the
            ' other engine they stay NULL.
            SSQL = "ALTER TABLE ART ADD KOUART CHAR(1) NOT NULL DEFAULT 'U'"
            Sql(Arregla_Sql(SSQL))
        Else
            Dim SSQL As String
            SSQL = "ALTER TABLE ART ADD KOUART CHAR(1)"
            Sql(Arregla_Sql(SSQL))
        End If
'-----------------------------------------------------------------------------------------------------------
        MiVersion = NNVR
        Sql("UPDATE VERSION SET VER = '" & NNVR & "'")
        Abriendo.Text = "Nueva versión " & NNVR & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_397_398()
        Dim NNVR As String
        Dim NVR As Integer
        NVR = Val(Mid(MiVersion, 3, 3)) + 1
        NNVR = Mid(MiVersion, 1, 2) & Format(NVR, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NNVR & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NNVR & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
'-----------------------------------------------------------------------------------------------------------
        If SqlServer Then
            ' Each of the six triggers is dropped only if SYSOBJECTS lists it with type 'TR', so a
            ' missing trigger does not raise an error. The other engine has no trigger work in
            ' this step.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CLI_PCL_DEL' AND TYPE = 'TR') DROP TRIGGER TR_CLI_PCL_DEL ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CLI_PCL_UPD' AND TYPE = 'TR') DROP TRIGGER TR_CLI_PCL_UPD ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CLI_PCL_INS' AND TYPE = 'TR') DROP TRIGGER TR_CLI_PCL_INS ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_PRO_PPL_DEL' AND TYPE = 'TR') DROP TRIGGER TR_PRO_PPL_DEL ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_PRO_PPL_UPD' AND TYPE = 'TR') DROP TRIGGER TR_PRO_PPL_UPD ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_PRO_PPL_INS' AND TYPE = 'TR') DROP TRIGGER TR_PRO_PPL_INS ")
        Else
        End If
'-----------------------------------------------------------------------------------------------------------
        MiVersion = NNVR
        ' The new version is written even on engines where this step changed nothing.
        Sql("UPDATE VERSION SET VER = '" & NNVR & "'")
        Abriendo.Text = "Nueva versión " & NNVR & " actualizada"
        Application.DoEvents()
    End Sub

End Class
