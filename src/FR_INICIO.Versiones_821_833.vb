' Brings the database schema forward one version at a time, from 821 to 833, with one public
' method per step. Every step follows the same sequence. It derives the next version string from
' Comun_Publico.MiVersion and stamps the VERSION table with "X" plus the current version. It then
' shows progress in Abriendo, runs its own statements through Datos.Sql, and finally stores the
' new version both in memory and in VERSION. The target comes from the current MiVersion, not from
' the method name, so callers must run the steps in ascending order and exactly once each to keep
' the stored number in line with the applied changes.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports MailKit.Net.Smtp
Imports MimeKit
Imports CrystalDecisions.Shared
Imports Microsoft.PointOfService
Imports Gma.QrCodeNet


Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Actualizando tablas"

    ''' <summary>
    ''' Adds five WEB columns to ART, but only when Se_Sustituye_Tabla("ART") returns False. Each
    ''' statement goes through Arregla_Sql before it is executed.
    ''' </summary>
    Public Sub Version_832_833()
        Dim VersionNueva As String
        ' Characters 3 to 5 of MiVersion are read as a number and incremented. For example,
        ' "AB832" gives Val("832") = 832, so NumVersion is 833. Non-numeric text makes Val return
        ' 0, which gives 1.
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        ' Only the first two characters are kept, and the number is padded to three digits, so
        ' "AB832" becomes "AB833". At 999 the result is "1000", which makes the string one
        ' character longer, and any characters after position 5 are dropped.
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        ' The "X"-prefixed value marks the step as in progress. If an error escapes before the
        ' final UPDATE, VERSION keeps this marked value instead of either the old or the new
        ' version number.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' The work runs on the UI thread, so DoEvents is what lets the label text and the wait
        ' cursor actually repaint before the statements run.
        Application.DoEvents()
        ' On Error Resume Next is executed only when Iniciando7 is True. In that case a failing
        ' statement is skipped and the step still finishes and stamps the new version. Otherwise
        ' the first error leaves the method and reaches the caller.
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        If Not Comun_Publico.Se_Sustituye_Tabla("ART") Then
            Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE ART ADD WEBACTART CHAR(1)"), "", False, True)
            Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE ART ADD WEBCODART INTEGER"), "", False, True)
            Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE ART ADD WEBDESART VARCHAR(150)"), "", False, True)
            Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE ART ADD WEBDSSART MEMO"), "", False, True)
            Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE ART ADD WEBDELART MEMO"), "", False, True)
        End If
        ' The in-memory version is updated before the table. The next step method reads MiVersion
        ' to compute its own target, so this line is what moves the chain forward.
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens the two reference columns in FEX and in FRX to VARCHAR(30). This runs for every
    ''' database, with no Se_Sustituye_Tabla check.
    ''' </summary>
    Public Sub Version_831_832()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE FEX ALTER COLUMN SREFEX VARCHAR(30)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE FEX ALTER COLUMN NREFEX VARCHAR(30)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE FRX ALTER COLUMN SREFRX VARCHAR(30)"), "", False, True)
        Datos.Sql(Comun_Publico.Arregla_Sql("ALTER TABLE FRX ALTER COLUMN NREFRX VARCHAR(30)"), "", False, True)
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_830_831()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        ' The function is created only on SQL Server; on any other database this step just
        ' advances the version number.
        If Comun_Publico.SqlServer Then
            Dim NomFuncion As String = "FN_ULT_CIE"
            ' Dropping the scalar function when it already exists lets CREATE FUNCTION succeed
            ' when the step is rerun.
            Datos.Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NomFuncion & "' AND TYPE = 'FN') DROP FUNCTION " & NomFuncion, "", False, True)
            ' FN_ULT_CIE returns the highest CODCAJ in CAJ for the given CAJCAJ where CLACAJ =
            ' '99'. If FN_PAR('TPVOBLAPE') is 'S', it looks only at rows on @FECHA with HORCAJ <=
            ' @HORA. Otherwise it looks at earlier dates, or the same date with a strictly earlier
            ' hour. The IF @VALOR = 0 fallback comes after the IF/ELSE, so it applies to both
            ' branches: with no match it retries over every date <= @FECHA, and it returns 0 if
            ' still nothing is found.
            Datos.Sql("CREATE FUNCTION " & NomFuncion & "(@CAJA INT, @FECHA VARCHAR(10), @HORA DECIMAL(6,2)) RETURNS INT AS BEGIN DECLARE @VALOR INT IF (SELECT DBO.FN_PAR('TPVOBLAPE')) = 'S'  " &
                      vbTab & "SELECT @VALOR = ISNULL(MAX(CODCAJ),0) FROM CAJ WHERE FECCAJ = @FECHA AND CAJCAJ = @CAJA AND CLACAJ = '99' AND HORCAJ <= @HORA ELSE " &
                      vbTab & "SELECT @VALOR = ISNULL(MAX(CODCAJ),0) FROM CAJ WHERE (FECCAJ < @FECHA OR (FECCAJ = @FECHA AND HORCAJ < @HORA)) AND CAJCAJ = @CAJA AND CLACAJ = '99' IF @VALOR = 0  " &
                      vbTab & "SELECT @VALOR = ISNULL(MAX(CODCAJ),0) FROM CAJ WHERE FECCAJ <= @FECHA AND CAJCAJ = @CAJA AND CLACAJ = '99' RETURN @VALOR END ", "", False, True)
        End If
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds MODBAL to BAL without the Arregla_Sql pass used elsewhere in this file and without a
    ''' Se_Sustituye_Tabla check.
    ''' </summary>
    Public Sub Version_829_830()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        Datos.Sql("ALTER TABLE BAL ADD MODBAL VARCHAR(15)", "", False, True)
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a SMALLDATETIME FNA column to five tables. PRO, CLI and AGE are each guarded by their
    ''' own Se_Sustituye_Tabla result, while CLP and PRP are altered every time.
    ''' </summary>
    Public Sub Version_828_829()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        If Not Comun_Publico.Se_Sustituye_Tabla("PRO") Then
            Datos.Sql("ALTER TABLE PRO ADD FNAPRO SMALLDATETIME", "", False, True)
        End If
        If Not Comun_Publico.Se_Sustituye_Tabla("CLI") Then
            Datos.Sql("ALTER TABLE CLI ADD FNACLI SMALLDATETIME", "", False, True)
        End If
        If Not Comun_Publico.Se_Sustituye_Tabla("AGE") Then
            Datos.Sql("ALTER TABLE AGE ADD FNAAGE SMALLDATETIME", "", False, True)
        End If
        Datos.Sql("ALTER TABLE CLP ADD FNACLP SMALLDATETIME", "", False, True)
        Datos.Sql("ALTER TABLE PRP ADD FNAPRP SMALLDATETIME", "", False, True)
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Makes no schema change. It exists so the chain of single-step increments stays unbroken and
    ''' VERSION moves from 827 to 828.
    ''' </summary>
    Public Sub Version_827_828()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Rebuilds the DGEX rows for document type 'FAC', and only on SQL Server.
    ''' </summary>
    Public Sub Version_826_827()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        If Comun_Publico.SqlServer Then
            ' The constraint is dropped first so that the rows inserted below, whose keys come
            ' from CFP, are not checked against FK_DGEX_CAP.
            Datos.Sql("ALTER TABLE DGEX DROP CONSTRAINT FK_DGEX_CAP", "", False, True)
            ' Clearing the existing 'FAC' rows first means the copy below starts from the DGEX
            ' rows that remain. The join can only read rows that survive this DELETE.
            Datos.Sql("DELETE FROM DGEX WHERE DOCDGEX = 'FAC'", "", False, True)
            Datos.Sql("INSERT INTO DGEX SELECT DOCCFP, TIPCFP, NUMCFP, (NUMCAP * 1000) + X.LINDGEX, X.CODDGEX, X.DESDGEX, X.FECDGEX, X.IMPDGEX FROM CFP INNER JOIN CAP ON VA0CAP = DOCCFP AND VA1CAP = TIPCFP AND VA2CAP = NUMCFP INNER JOIN DGEX X ON DOCCAP = DOCDGEX AND TIPCAP = TIPDGEX AND NUMCAP = NUMDGEX", "", False, True)
        End If
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three columns to PRO (REGSANPRO, CADSANPRO, HOMSANPRO), and only when
    ''' Se_Sustituye_Tabla("PRO") returns False.
    ''' </summary>
    Public Sub Version_825_826()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        If Not Comun_Publico.Se_Sustituye_Tabla("PRO") Then
            Datos.Sql("ALTER TABLE PRO ADD REGSANPRO VARCHAR(15)", "", False, True)
            Datos.Sql("ALTER TABLE PRO ADD CADSANPRO SMALLDATETIME", "", False, True)
            Datos.Sql("ALTER TABLE PRO ADD HOMSANPRO CHAR(1)", "", False, True)
        End If
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_824_825()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Dim Ds As DataSet
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        ' The rows themselves are not used. The result's column schema is read only to check
        ' whether FECDIEPLA already exists.
        Ds = Datos.Sel("SELECT * FROM DIEPLA", "", "", False, False, "", "", False)
        ' IndexOf returns -1 when the column is missing, so the ALTER runs only once per database,
        ' even if the step is repeated.
        If Ds.Tables(0).Columns.IndexOf("FECDIEPLA") = -1 Then
            If Comun_Publico.SqlServer Then
                ' NOT NULL with a DEFAULT fills existing rows with '01/01/1900', so the column can
                ' be added to a table that already has data. On other databases nothing is added
                ' here.
                Datos.Sql("ALTER TABLE DIEPLA ADD FECDIEPLA SMALLDATETIME NOT NULL DEFAULT '01/01/1900'", "", False, True)
            End If
        End If
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds PVPBASTC1 to TC1 for every database, with no Se_Sustituye_Tabla check.
    ''' </summary>
    Public Sub Version_823_824()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Dim Sentencia As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        Sentencia = "ALTER TABLE TC1 ADD PVPBASTC1 CHAR(1)"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    Public Sub Version_822_823()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Dim Sentencia As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        ' The four new ARA columns are added only when Se_Sustituye_Tabla("ARA") returns False.
        ' The CAC columns and the COND table that follow are not guarded this way.
        If Not Comun_Publico.Se_Sustituye_Tabla("ARA") Then
            Sentencia = "ALTER TABLE ARA ADD CAPENTARA DECIMAL"
            Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE ARA ADD FIBARA DECIMAL"
            Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE ARA ADD AZUARA DECIMAL"
            Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
            Sentencia = "ALTER TABLE ARA ADD OBSARA MEMO"
            Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        End If
        Sentencia = "ALTER TABLE CAC ADD MAT1CAC VARCHAR(12)"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CAC ADD MAT2CAC VARCHAR(12)"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CAC ADD CODCONDCAC INTEGER"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CAC ADD NOMCONDCAC VARCHAR(50)"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        Sentencia = "ALTER TABLE CAC ADD DNICONDCAC VARCHAR(20)"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        ' COND holds a code, name, document number and notes. The code, NOMCOND and DNICOND sizes
        ' match the CODCONDCAC, NOMCONDCAC and DNICONDCAC columns just added to CAC.
        Sentencia = "CREATE TABLE COND ( CODCOND INTEGER NOT NULL ,  NOMCOND VARCHAR(50) , DNICOND VARCHAR(20) , OBSCOND MEMO ) "
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        ' Both branches make CODCOND unique under the same name, I_COND. On SQL Server this is a
        ' clustered primary key added WITH NOCHECK; on other databases it is a unique index.
        If Comun_Publico.SqlServer Then
            Datos.Sql("ALTER TABLE [COND] WITH NOCHECK ADD CONSTRAINT [I_COND] PRIMARY KEY CLUSTERED ([CODCOND]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_COND] ON [COND]([CODCOND])", "", False, True)
        End If
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Widens EMAFAUETI in FAUETI to VARCHAR(150) for every database. This is the first step in
    ''' this file's chain.
    ''' </summary>
    Public Sub Version_821_822()
        Dim VersionNueva As String
        Dim NumVersion As Integer = CInt(Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1)
        VersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(NumVersion, "000")
        Dim Sentencia As String
        Datos.Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & VersionNueva & ". Espere..."
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Comun_Publico.Iniciando7 Then
            On Error Resume Next
        End If
        Sentencia = "ALTER TABLE FAUETI ALTER COLUMN EMAFAUETI VARCHAR(150)"
        Datos.Sql(Comun_Publico.Arregla_Sql(Sentencia), "", False, True)
        Comun_Publico.MiVersion = VersionNueva
        Datos.Sql("UPDATE VERSION SET VER = '" & VersionNueva & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & VersionNueva & " actualizada"
        Application.DoEvents()
    End Sub

#End Region

End Class
