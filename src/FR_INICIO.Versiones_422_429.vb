' These routines upgrade the application's database schema one version step at a time, from 422 to
' 429. Each one derives the next version string from the shared MiVersion and stamps the VERSION
' table with an "X" before its changes. It then adds columns, tables or keys through Sql, mostly
' after passing the statement through Arregla_Sql. Finally it stores the new version in both
' MiVersion and VERSION and reports progress on the Abriendo label. Because each routine reads
' MiVersion as it was left by the one before, a chain of upgrades must run from lowest to highest.
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports MailKit
Imports MimeKit
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.PointOfService
Imports EpelOcxCtl
Imports System.IO.Ports
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.Graph

Partial Public Class FR_INICIO

    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Adds 21 columns to MODE and one flag each to CDCTC and CDPTC. The preamble, the error mode
    ''' and the closing steps are the same in every routine in this class.
    ''' </summary>
    Sub Version_428_429()
        Dim Ver As String, NumFinal As Integer
        ' Characters 3 to 5 of MiVersion hold the numeric part. For a value such as "01428", Mid
        ' gives "428", so NumFinal is 429. Val returns 0 for non-numeric text, which would give 1.
        NumFinal = Val(Mid(MiVersion, 3, 3)) + 1
        ' The first two characters are kept and the number is padded to three digits, so "01428"
        ' becomes "01429".
        Ver = Mid(MiVersion, 1, 2) & Format(NumFinal, "000")
        ' VER holds the old version with an "X" prefix until the final UPDATE runs. If the routine
        ' stops part way, the stored value still carries the "X".
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        ' Errors are skipped only while Iniciando7 is set. Otherwise the first error raised leaves
        ' the routine before the version is updated.
        If Iniciando7 Then On Error Resume Next
        Dim Sql2 As String
        ' Each column goes in its own statement. When errors are being skipped, a column that
        ' fails, for example because it already exists, does not stop the remaining ones.
        Sql2 = "ALTER TABLE MODE ADD NP1MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD NP2MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD NP3MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD TF1MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD CF1MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD TF2MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD CF2MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD TF3MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD CF3MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)

        ' There are three groups, one for each n from 1 to 3. Each group has three one-character
        ' fields, ETn1 to ETn3, and one 20-character field, ETn.
        Sql2 = "ALTER TABLE MODE ADD ET11MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET12MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET13MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET1MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)

        Sql2 = "ALTER TABLE MODE ADD ET21MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET22MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET23MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET2MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET31MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET32MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET33MODE CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        Sql2 = "ALTER TABLE MODE ADD ET3MODE CHAR(20)"
        Sql(Arregla_Sql(Sql2), "", False, True)

        ' Both correction flags are single characters, added with no default on either database
        ' engine.
        Sql2 = "ALTER TABLE CDCTC ADD CORCDCTC CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)

        Sql2 = "ALTER TABLE CDPTC ADD CORCDPTC CHAR(1)"
        Sql(Arregla_Sql(Sql2), "", False, True)
        ' MiVersion is updated before VERSION, so the next routine in the chain computes its
        ' target from "…429" even if the UPDATE fails.
        MiVersion = Ver
        ' The version is written without the "X" prefix, which marks the step as complete.
        Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the three DF2 decimal columns only when the table lacks them. This covers databases on
    ''' which the previous step's conditional branch did not run.
    ''' </summary>
    Sub Version_427_428()
        Dim Ver As String, NumFinal As Integer
        NumFinal = Val(Mid(MiVersion, 3, 3)) + 1
        Ver = Mid(MiVersion, 1, 2) & Format(NumFinal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Reads DF2 only to inspect its column list. Whatever rows the query returns are not used.
        Dim MiDT As System.Data.DataSet = Sel("SELECT * FROM DF2", "", "", False, False, "", "", False)
        ' Only DIXDF2 is tested. If it exists, DIYDF2 and DIZDF2 are assumed to exist as well, and
        ' none of the three are added.
        If MiDT.Tables(0).Columns.IndexOf("DIXDF2") = -1 Then
            ' On SQL Server the new columns get DEFAULT 0. The other branch adds them with no
            ' default.
            If SqlServer Then
                Dim Sql2 As String
                Sql2 = "ALTER TABLE DF2 ADD DIXDF2 DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(Sql2), "", False, True)
                Sql2 = "ALTER TABLE DF2 ADD DIYDF2 DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(Sql2), "", False, True)
                Sql2 = "ALTER TABLE DF2 ADD DIZDF2 DECIMAL DEFAULT 0"
                Sql(Arregla_Sql(Sql2), "", False, True)
            Else
                Dim Sql2 As String
                Sql2 = "ALTER TABLE DF2 ADD DIXDF2 DECIMAL"
                Sql(Arregla_Sql(Sql2), "", False, True)
                Sql2 = "ALTER TABLE DF2 ADD DIYDF2 DECIMAL"
                Sql(Arregla_Sql(Sql2), "", False, True)
                Sql2 = "ALTER TABLE DF2 ADD DIZDF2 DECIMAL"
                Sql(Arregla_Sql(Sql2), "", False, True)
            End If
        End If

        MiVersion = Ver
        Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds the DF2 decimal columns only when table substitution is on and the ARA table is marked
    ''' for substitution. Otherwise this step changes nothing but the version.
    ''' </summary>
    Sub Version_426_427()
        Dim Ver As String, NumFinal As Integer
        NumFinal = Val(Mid(MiVersion, 3, 3)) + 1
        Ver = Mid(MiVersion, 1, 2) & Format(NumFinal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Both conditions must be true. When either is false, the next step fills the gap by
        ' checking whether DIXDF2 exists.
        If Haz_Susti_Tablas Then
            If Se_Sustituye_Tabla("ARA") Then
                If SqlServer Then
                    Dim Sql2 As String
                    Sql2 = "ALTER TABLE DF2 ADD DIXDF2 DECIMAL DEFAULT 0"
                    Sql(Arregla_Sql(Sql2), "", False, True)
                    Sql2 = "ALTER TABLE DF2 ADD DIYDF2 DECIMAL DEFAULT 0"
                    Sql(Arregla_Sql(Sql2), "", False, True)
                    Sql2 = "ALTER TABLE DF2 ADD DIZDF2 DECIMAL DEFAULT 0"
                    Sql(Arregla_Sql(Sql2), "", False, True)
                Else
                    Dim Sql2 As String
                    Sql2 = "ALTER TABLE DF2 ADD DIXDF2 DECIMAL"
                    Sql(Arregla_Sql(Sql2), "", False, True)
                    Sql2 = "ALTER TABLE DF2 ADD DIYDF2 DECIMAL"
                    Sql(Arregla_Sql(Sql2), "", False, True)
                    Sql2 = "ALTER TABLE DF2 ADD DIZDF2 DECIMAL"
                    Sql(Arregla_Sql(Sql2), "", False, True)
                End If
            End If
        End If

        MiVersion = Ver
        Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a two-character ENVDIE column to DIE.
    ''' </summary>
    Sub Version_425_426()
        Dim Ver As String, NumFinal As Integer
        NumFinal = Val(Mid(MiVersion, 3, 3)) + 1
        Ver = Mid(MiVersion, 1, 2) & Format(NumFinal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' This is a single statement, so under skipped errors a failure here still lets the
        ' version advance.
        Sql(Arregla_Sql("ALTER TABLE DIE ADD ENVDIE CHAR(2)"), "", False, True)

        MiVersion = Ver
        Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the CLMODE and PRMODE tables, each keyed on a 15-character model code plus an
    ''' integer. The key form depends on the database engine.
    ''' </summary>
    Sub Version_424_425()
        Dim Ver As String, NumFinal As Integer
        NumFinal = Val(Mid(MiVersion, 3, 3)) + 1
        Ver = Mid(MiVersion, 1, 2) & Format(NumFinal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' The trailing numbers count the columns. FEC is a date, and the two decimals default to
        ' 0.
        Sql(Arregla_Sql("CREATE TABLE CLMODE ( " &
                        "MODCLMODE CHAR(15) NOT NULL , " & ' 1
                        " CLICLMODE INT  NOT NULL , " & ' 2
                        " FECCLMODE DATE , " & ' 3
                        " NETCLMODE DECIMAL DEFAULT 0 , " & ' 4
                        " UPVCLMODE DECIMAL DEFAULT 0 " & ' 5
                        ")  " & _
                        ""), "", False, True)
        ' On SQL Server the key is a clustered primary key added WITH NOCHECK. This statement and
        ' the index statement are sent without Arregla_Sql, unlike the CREATE TABLE.
        If SqlServer Then
            Sql("ALTER TABLE [CLMODE] WITH NOCHECK ADD CONSTRAINT [I_CLMODE] PRIMARY KEY CLUSTERED ([MODCLMODE],[CLICLMODE]) ON [PRIMARY]", "", False, True)
        Else
            ' Other engines get a unique index with the same name and columns. It enforces one row
            ' for each model and client pair.
            Sql("CREATE UNIQUE INDEX [I_CLMODE] ON [CLMODE]([MODCLMODE],[CLICLMODE])", "", False, True)
        End If
        Sql(Arregla_Sql("CREATE TABLE PRMODE ( " &
                        "MODPRMODE CHAR(15) NOT NULL , " & ' 1
                        " PROPRMODE INT  NOT NULL , " & ' 2
                        " FECPRMODE DATE , " & ' 3
                        " NETPRMODE DECIMAL DEFAULT 0 , " & ' 4
                        " UPCPRMODE DECIMAL DEFAULT 0 " & ' 5
                        ")  " & _
                        ""), "", False, True)
        If SqlServer Then
            Sql("ALTER TABLE [PRMODE] WITH NOCHECK ADD CONSTRAINT [I_PRMODE] PRIMARY KEY CLUSTERED ([MODPRMODE],[PROPRMODE]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_PRMODE] ON [PRMODE]([MODPRMODE],[PROPRMODE])", "", False, True)
        End If
        MiVersion = Ver
        Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a one-character FACAPRO column to PRO.
    ''' </summary>
    Sub Version_423_424()
        Dim Ver As String, NumFinal As Integer
        NumFinal = Val(Mid(MiVersion, 3, 3)) + 1
        Ver = Mid(MiVersion, 1, 2) & Format(NumFinal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE PRO ADD FACAPRO CHAR(1)"), "", False, True)

        MiVersion = Ver
        Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds a date-time column and two four-character columns to HOPE.
    ''' </summary>
    Sub Version_422_423()
        Dim Ver As String, NumFinal As Integer
        NumFinal = Val(Mid(MiVersion, 3, 3)) + 1
        Ver = Mid(MiVersion, 1, 2) & Format(NumFinal, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next

        ' Each ALTER is run on its own, so when errors are skipped, one column failing does not
        ' stop the other two.
        Sql(Arregla_Sql("ALTER TABLE HOPE ADD FEFHOPE DATETIME"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE HOPE ADD CCOHOPE CHAR(4)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE HOPE ADD FASHOPE CHAR(4)"), "", False, True)

        MiVersion = Ver
        Sql("UPDATE VERSION SET VER = '" & Ver & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver & " actualizada"
        Application.DoEvents()
    End Sub


End Class
