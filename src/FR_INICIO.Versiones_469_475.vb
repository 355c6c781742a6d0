' Upgrades the database schema and data one version at a time, each method of the startup form
' moving the stored version up by exactly one. Every step follows the same path. It derives the
' target from MiVersion and writes the current number with an 'X' prefix into VERSION while it
' works. It then applies its changes and finally stores the new number and updates MiVersion. The
' steps depend on each other, so they must run in ascending order: ARTOPECCLI is added in one step
' and dropped in a later one, and ARTOPE is created before FN_ARTOPE reads it. Progress is shown
' on the Abriendo label.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.PointOfService
Imports System.IO.Ports
Imports Meltavia.Version7
Imports MailKit.Net.Smtp, MailKit.Security, MimeKit
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.ServiceProcess
Imports System.Net.Http

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the company details held in the Glo_Emp globals into the PAR table as parameter rows
    ''' EMP01 to EMP13, all under user XTODOS.
    ''' </summary>
    Sub Version_474_475()
        ' The development check exits before VERSION is touched, so nothing is written, the stored
        ' version stays at 474 and this step is attempted again on the next start.
        If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And InStr(Glo_Dns, ".") > 0 Then
            MsgBox("GLO_DESARROLLO AVISO: No se activa la versión 475 (la del nombre de empresa en parámetros) por estar accediendo a un ordenador por red o internet")
            Exit Sub
        End If
        Dim Nueva As String
        Dim IntVer As Integer
        ' The last three characters are the version number and the first two are kept as a prefix.
        ' For example, "07474" gives Val("474") + 1 = 475 and Nueva "07475". At 999 the result is
        ' "1000", which makes the string one character longer.
        IntVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(IntVer, "000")
        ' The 'X' prefix marks the upgrade as in progress. If the method stops before the final
        ' UPDATE, VERSION keeps the 'X' value rather than either the old or the new number.
        Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor : Application.DoEvents()
        ' Errors are skipped only while Iniciando7 is set. In that mode a failing statement, such
        ' as a row or column that already exists, does not stop the step and the version still
        ' advances. Otherwise the first error leaves the method with VERSION still marked.
        If Iniciando7 Then On Error Resume Next
        Dim DR As DataRow
        ' Each parameter row is built with New_row, passed through QuitarNulos and saved with
        ' Graba. The codes map one to one onto the globals in a fixed order, EMP01 holding
        ' Glo_Empresa and EMP13 holding Glo_Emp_re2.
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP01" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Nombre de la Empresa" : DR.Item("VALPAR") = Glo_Empresa : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP02" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Subnombre de la Empresa" : DR.Item("VALPAR") = Glo_Emp_sub : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP03" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Cif de la empresa" : DR.Item("VALPAR") = Glo_Emp_cif : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP04" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Dirección de la empresa" : DR.Item("VALPAR") = Glo_Emp_dir : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP05" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Código postal de la empresa" : DR.Item("VALPAR") = Glo_Emp_cpo : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP06" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Población de la Empresa" : DR.Item("VALPAR") = Glo_Emp_pob : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP07" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Provincia de la Empresa" : DR.Item("VALPAR") = Glo_Emp_prv : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP08" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Teléfono de la Empresa" : DR.Item("VALPAR") = Glo_Emp_tel : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP09" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Fax de la Empresa" : DR.Item("VALPAR") = Glo_Emp_fax : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP10" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Email de la Empresa" : DR.Item("VALPAR") = Glo_Emp_ema : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP11" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Web de la Empresa" : DR.Item("VALPAR") = Glo_Emp_web : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP12" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Registro mercantil 1 de la Empresa" : DR.Item("VALPAR") = Glo_Emp_re1 : QuitarNulos(DR, True) : Graba("PAR", DR)
        DR = New_row("PAR") : DR.Item("CODPAR") = "EMP13" : DR.Item("USUPAR") = "XTODOS" : DR.Item("NOMPAR") = "Registro mercantil 2 de la Empresa" : DR.Item("VALPAR") = Glo_Emp_re2 : QuitarNulos(DR, True) : Graba("PAR", DR)

        ' MiVersion changes in memory before the UPDATE, so any later step run in the same session
        ' computes its target from the new number.
        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Replace(Nueva, "'", "''") & "'")

        Me.Abriendo.Text = "Nueva versión " & Nueva & " actualizada" : Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a one-character KOU column to eight tables, DRC, DPC, DAC, DFC, DRP, DPP, DAP and DFP,
    ''' each named after its table. Only on SQL Server does the column get DEFAULT 'U' for new rows.
    ''' The other branch adds it with no default.
    ''' </summary>
    Sub Version_473_474()

        Dim Nueva As String
        Dim IntVer As Integer
        IntVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(IntVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Dim sSql As String
        If (SqlServer) Then
            sSql = "ALTER TABLE DRC ADD KOUDRC CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DPC ADD KOUDPC CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DAC ADD KOUDAC CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DFC ADD KOUDFC CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DRP ADD KOUDRP CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DPP ADD KOUDPP CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DAP ADD KOUDAP CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DFP ADD KOUDFP CHAR(1) DEFAULT 'U'"
            Sql(Arregla_Sql(sSql))
        Else
            sSql = "ALTER TABLE DRC ADD KOUDRC CHAR(1)"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DPC ADD KOUDPC CHAR(1)"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DAC ADD KOUDAC CHAR(1)"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DFC ADD KOUDFC CHAR(1)"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DRP ADD KOUDRP CHAR(1)"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DPP ADD KOUDPP CHAR(1)"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DAP ADD KOUDAP CHAR(1)"
            Sql(Arregla_Sql(sSql))
            sSql = "ALTER TABLE DFP ADD KOUDFP CHAR(1)"
            Sql(Arregla_Sql(sSql))
        End If

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Replace(Nueva, "'", "''") & "'")

        Me.Abriendo.Text = "Nueva versión " & Nueva & " actualizada" : Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Recreates the SQL Server scalar function FN_ARTOPE. On other engines this step only moves
    ''' the version number forward.
    ''' </summary>
    Sub Version_472_473()

        Dim Nueva As String
        Dim IntVer As Integer
        IntVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(IntVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        If (SqlServer) Then
            Dim NomFun As String = "FN_ARTOPE"
            ' The function is dropped before it is created, so running the step a second time
            ' replaces the function instead of failing on a duplicate name.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomFun & "' AND TYPE = 'FN') DROP FUNCTION " & NomFun)
            ' The lookup tries the per-client ARTOPE row for operation, client and key first. When
            ' such a row exists, @TUO 'T' returns ARTARTOPE and 'O' returns ART2ARTOPE, provided
            ' the value is non-empty. ISNULL turns null into ''. Otherwise it falls back to OPEC
            ' for the same operation and key, ignoring the client, with the same T/O rule, and
            ' finally returns ''. For example, with @TUO 'O' and an ARTOPE row whose ART2ARTOPE is
            ' empty, the result comes from ART2OPEC.
            Sql("CREATE FUNCTION " & NomFun & " (@OPE INT, @CLI INT, @CLV VARCHAR(2), @TUO VARCHAR(1)) RETURNS VARCHAR(15) WITH ENCRYPTION AS" &
                " BEGIN " &
                " DECLARE @ART VARCHAR(15), @ART2 VARCHAR(15), @ART3 VARCHAR(15) " &
                "SELECT @ART = ISNULL(ARTARTOPE,''), @ART2 = ISNULL(ART2ARTOPE,'') FROM ARTOPE WHERE OPEARTOPE = @OPE AND CLIARTOPE = @CLI AND CLVARTOPE = @CLV " &
                " IF @@ROWCOUNT > 0 BEGIN " &
                "   IF @ART <> '' AND @TUO = 'T' " &
                "      RETURN @ART " &
                "   IF @ART2 <> '' AND @TUO = 'O' " &
                "      RETURN @ART2 " &
                "   IF @ART3 <> '' AND @TUO = 'V' " &
                "      RETURN @ART2 " &
                "END " &
                "SELECT @ART = ISNULL(ARTOPEC,''), @ART2 = ISNULL(ART2OPEC,'') FROM OPEC WHERE OPEOPEC = @OPE AND CLVOPEC = @CLV " &
                " IF @ART <> '' AND @TUO = 'T' " &
                "   RETURN @ART " &
                "IF @ART2 <> '' AND @TUO = 'O' " &
                "   RETURN @ART2 " &
                "RETURN '' " &
                " END ")
        End If

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Replace(Nueva, "'", "''") & "'")

        Me.Abriendo.Text = "Nueva versión " & Nueva & " actualizada" : Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Replaces the per-client flag on CLI with the ARTOPE table, adds TUODHO to DHO and removes
    ''' the keys HF, HG, HH and HO.
    ''' </summary>
    Sub Version_471_472()

        Dim Nueva As String
        Dim IntVer As Integer
        IntVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(IntVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Drops the ARTOPECCLI column added in the 469 to 470 step.
        Sql("ALTER TABLE CLI DROP COLUMN ARTOPECCLI")
        Dim sSql As String
        sSql = "ALTER TABLE DHO ADD TUODHO CHAR(1)"
        Sql(Arregla_Sql(sSql))
        sSql = "CREATE TABLE ARTOPE ( OPEARTOPE INTEGER NOT NULL , " &
            " CLIARTOPE INTEGER NOT NULL , " &
            " CLVARTOPE CHAR(2) NOT NULL , " &
            " ARTARTOPE CHAR(15) , " &
            " ART2ARTOPE CHAR(15) ) " &
            " " : Sql(Arregla_Sql(sSql))
        ' Keeps (OPEARTOPE, CLIARTOPE, CLVARTOPE) unique, as a clustered primary key on SQL Server
        ' and as a unique index elsewhere. FN_ARTOPE relies on this, reading at most one row per
        ' operation, client and key.
        If SqlServer Then
            Sql("ALTER TABLE [ARTOPE] WITH NOCHECK ADD CONSTRAINT [I_ARTOPE] PRIMARY KEY CLUSTERED ([OPEARTOPE],[CLIARTOPE],[CLVARTOPE]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_ARTOPE] ON [ARTOPE]([OPEARTOPE],[CLIARTOPE],[CLVARTOPE])")
        End If

        ' The keys are removed both from CPTH and from the per-operation rows in OPEC, so no OPEC
        ' row is left pointing at a deleted key.
        Sql("DELETE FROM OPEC WHERE CLVOPEC IN ('HF','HG','HH','HO')")
        Sql("DELETE FROM CPTH WHERE CLVCPTH IN ('HF','HG','HH','HO')")

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Replace(Nueva, "'", "''") & "'")

        Me.Abriendo.Text = "Nueva versión " & Nueva & " actualizada" : Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Installs SQL Server insert triggers on OPE and CPTH that keep OPEC holding one row for every
    ''' pairing of operation and key.
    ''' </summary>
    Sub Version_470_471()

        Dim Nueva As String
        Dim IntVer As Integer
        IntVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(IntVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        If (SqlServer) Then
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_OPE_INS' AND TYPE = 'TR') DROP TRIGGER TR_OPE_INS ")
            ' ON 1=1 pairs every operation with every key. The LEFT JOIN to OPEC with N.OPEOPEC IS
            ' NULL keeps only pairs that have no row yet, and each is inserted with price 0 and an
            ' empty article. Because the query scans whole tables rather than only the inserted
            ' rows, any older gap is filled as well. For example, with 2 operations, 3 keys and 4
            ' existing rows, inserting a third operation adds 9 - 4 = 5 rows.
            Sql("CREATE TRIGGER TR_OPE_INS ON OPE FOR INSERT AS " &
                 "    SET NOCOUNT ON " &
                 " INSERT INTO OPEC (OPEOPEC,CLVOPEC,PREOPEC,ARTOPEC) SELECT CODOPE, CLVCPTH, 0, '' FROM OPE LEFT OUTER JOIN CPTH ON 1=1 LEFT OUTER JOIN OPEC N ON N.OPEOPEC = CODOPE AND N.CLVOPEC = CLVCPTH WHERE N.OPEOPEC IS NULL ")
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = 'TR_CPTH_INS' AND TYPE = 'TR') DROP TRIGGER TR_CPTH_INS ")
            ' Same body as the OPE trigger, so adding a key also creates its OPEC row for every
            ' existing operation.
            Sql("CREATE TRIGGER TR_CPTH_INS ON CPTH FOR INSERT AS " &
                 "    SET NOCOUNT ON " &
                 " INSERT INTO OPEC (OPEOPEC,CLVOPEC,PREOPEC,ARTOPEC) SELECT CODOPE, CLVCPTH, 0, '' FROM OPE LEFT OUTER JOIN CPTH ON 1=1 LEFT OUTER JOIN OPEC N ON N.OPEOPEC = CODOPE AND N.CLVOPEC = CLVCPTH WHERE N.OPEOPEC IS NULL ")

        End If

        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Replace(Nueva, "'", "''") & "'")

        Me.Abriendo.Text = "Nueva versión " & Nueva & " actualizada" : Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds new columns to OPE, OPEC, DHO, DPAR and CLI. Columns declared as plain DECIMAL take the
    ''' engine's default precision and scale.
    ''' </summary>
    Sub Version_469_470()
        Dim Nueva As String
        Dim IntVer As Integer
        IntVer = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva = Mid(MiVersion, 1, 2) & Format(IntVer, "000")
        Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva & " " & Datos_Catalogo_Usuario)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Dim sSql As String
        sSql = "ALTER TABLE OPE ADD CO1OPE CHAR(1)"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE OPEC ADD AUTOPEC CHAR(1)"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE OPEC ADD CANOPEC DECIMAL"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE OPEC ADD DIAOPEC CHAR(1)"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE DHO ADD HINRDHO DECIMAL"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE DHO ADD HFIRDHO DECIMAL"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE DPAR ADD HINRDPAR DECIMAL"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE DPAR ADD HFIRDPAR DECIMAL"
        Sql(Arregla_Sql(sSql))
        sSql = "ALTER TABLE OPEC ADD ART2OPEC CHAR(15)"
        Sql(Arregla_Sql(sSql))
        ' This flag column is dropped again by the 471 to 472 step, which moves the per-client
        ' data into ARTOPE.
        sSql = "ALTER TABLE CLI ADD ARTOPECCLI CHAR(1)"
        Sql(Arregla_Sql(sSql))
        MiVersion = Nueva
        Sql("UPDATE VERSION SET VER = '" & Replace(Nueva, "'", "''") & "'")
        Me.Abriendo.Text = "Nueva versión " & Nueva & " actualizada" : Application.DoEvents()
    End Sub

End Class
