' Holds the database upgrade steps from 904 to 915, each moving the stored schema version forward
' by one. Every method follows the same pattern. It derives the next version from MiVersion and
' marks the VERSION row with an X prefix. It logs through Depura, shows progress in the Abriendo
' label and runs its DDL or inserts through Datos.Sql. It then writes the new number to both
' MiVersion and VERSION. Each step increments whatever MiVersion currently holds, not the number
' in its own name, so the steps must run in ascending order. The SqlServer flag picks between SQL
' Server statements and plainer ones where they differ.
Imports CrystalDecisions.CrystalReports.Engine
Imports Microsoft.PointOfService
Imports WinSCP
Imports Microsoft.VisualBasic.FileIO
Imports System.ServiceProcess


Partial Public Class FR_INICIO
Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds KMDCLI, KMDDIE and GRUFPA, changes CLRART to CHAR(4) and removes the two TC1 columns
    ''' that Version_911_912 added. Calling it out of sequence would still stamp the next number
    ''' after MiVersion, even if the schema does not match that number.
    ''' </summary>
    Public Sub Version_914_915()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        ' Mid(MiVersion, 3, 3) reads characters three to five and Val turns them into a number.
        ' For a version string ending in "914", Indice becomes 915. If those characters are not
        ' numeric, Val returns 0 and Indice becomes 1.
        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        ' Format pads the number to three digits, so 915 stays "915" and 7 would become "007". The
        ' first two characters are carried over unchanged, which keeps the string five characters
        ' long while Indice stays below 1000.
        Version_Despues = Version_Antes & Format(Indice, "000")

        ' The version is stored with an X prefix before any schema change. Only the UPDATE at the
        ' end of the method writes the plain new number, so a run that stops between the two
        ' leaves the row marked.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        ' The log entry is written after the X marker, so it always describes an upgrade already
        ' flagged in VERSION.
        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label and the wait cursor repaint before the statements below keep the
        ' UI thread busy.
        Application.DoEvents()

        ' Once executed, the On Error statement applies to the rest of the procedure even though
        ' it sits inside the If. With Iniciando7 set, a failing statement, such as adding a column
        ' that already exists, is skipped and the version is still advanced. Without it, an
        ' exception from any step ends the method before MiVersion and VERSION are updated,
        ' leaving the X marker.
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' On SQL Server the new columns get NOT NULL DEFAULT 0, so existing rows are filled with
        ' zero. The other branch adds nullable columns, which leaves existing rows NULL.
        If SqlServer Then
            Sql = Arregla_Sql("ALTER TABLE CLI ADD KMDCLI DECIMAL NOT NULL DEFAULT 0")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE DIE ADD KMDDIE DECIMAL NOT NULL DEFAULT 0")
            Datos.Sql(Sql, "", False, True)
        Else
            Sql = Arregla_Sql("ALTER TABLE CLI ADD KMDCLI DECIMAL")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE DIE ADD KMDDIE DECIMAL")
            Datos.Sql(Sql, "", False, True)
        End If

        If SqlServer Then
            Dim RFILA As DataRow
            Dim R As DataSet

            ' SQL Server refuses to drop a column that still has a default constraint, and
            ' Version_911_912 created DTTATC1 and HTTATC1 with defaults. This query lists the
            ' constraints on TC1 whose names contain TTATC so they can be dropped first. With no
            ' matching rows the loop does nothing.
            Sql = "SELECT NAME FROM SYSOBJECTS WHERE PARENT_OBJ = OBJECT_ID('TC1') AND NAME LIKE '%TTATC%'"
            R = Datos.Sel(Sql, "", "", False, False, "", "", False)
            For Each RFILA In R.Tables(0).Rows
                ' The constraint name is taken from the first column of each returned row and
                ' concatenated into the statement.
                Sql = "ALTER TABLE TC1 DROP CONSTRAINT " & RFILA(0)
                Datos.Sql(Sql, "", False, True)
            Next
        End If

        ' These drops run on both engines. On SQL Server they must follow the constraint removal
        ' above.
        Sql = Arregla_Sql("ALTER TABLE TC1 DROP COLUMN DTTATC1")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE TC1 DROP COLUMN HTTATC1")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE FPA ADD GRUFPA VARCHAR(10)")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE ART ALTER COLUMN CLRART CHAR(4)")
        Datos.Sql(Sql, "", False, True)

        ' MiVersion is updated in memory before the table, so the next step in the chain computes
        ' its target from the new value.
        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds two VARCHAR(20) columns to CDCTC. There is no engine-specific branch, so the same
    ''' statement goes through Arregla_Sql on both engines.
    ''' </summary>
    Public Sub Version_913_914()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = Arregla_Sql("ALTER TABLE CDCTC ADD SRE2CDCTC VARCHAR(20)")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE CDCTC ADD SRE3CDCTC VARCHAR(20)")
        Datos.Sql(Sql, "", False, True)

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds columns to CDPTC, DIEMODE, DDCTC and DDPTC. None of them get NOT NULL or a default on
    ''' either engine, so existing rows hold NULL in them.
    ''' </summary>
    Public Sub Version_912_913()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = Arregla_Sql("ALTER TABLE CDPTC ADD SRE2CDPTC VARCHAR(20)")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE CDPTC ADD SRE3CDPTC VARCHAR(20)")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE DIEMODE ADD SREDIEMODE VARCHAR(20)")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE DDCTC ADD NCADDCTC INTEGER")
        Datos.Sql(Sql, "", False, True)

        Sql = Arregla_Sql("ALTER TABLE DDPTC ADD NCADDPTC INTEGER")
        Datos.Sql(Sql, "", False, True)

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds six columns. The SQL Server branch gives each one a NOT NULL DEFAULT, so existing rows
    ''' receive 0 or an empty string, while the other branch adds them as nullable. DTTATC1 and
    ''' HTTATC1, added here, are removed again by Version_914_915.
    ''' </summary>
    Public Sub Version_911_912()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        If SqlServer Then
            ' OB2DIEMODE is added with the same MEMO type text in both branches, and it passes
            ' through Arregla_Sql either way.
            Sql = Arregla_Sql("ALTER TABLE DIEMODE ADD OB2DIEMODE MEMO")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE MODE ADD UPCMODE DECIMAL NOT NULL DEFAULT 0")
            Datos.Sql(Sql, "", False, True)

            ' DEFAULT '' fills existing rows with an empty string rather than NULL.
            Sql = Arregla_Sql("ALTER TABLE DORTM ADD LOTDORTM VARCHAR(20) NOT NULL DEFAULT ''")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE DORTM ADD ALMDORTM INTEGER NOT NULL DEFAULT 0")
            Datos.Sql(Sql, "", False, True)

            ' These two defaults are the constraints that Version_914_915 has to find and drop
            ' before it can remove the columns.
            Sql = Arregla_Sql("ALTER TABLE TC1 ADD DTTATC1 INTEGER NOT NULL DEFAULT 0")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE TC1 ADD HTTATC1 INTEGER NOT NULL DEFAULT 0")
            Datos.Sql(Sql, "", False, True)
        Else
            Sql = Arregla_Sql("ALTER TABLE DIEMODE ADD OB2DIEMODE MEMO")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE MODE ADD UPCMODE DECIMAL")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE DORTM ADD LOTDORTM VARCHAR(20)")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE DORTM ADD ALMDORTM INTEGER")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE TC1 ADD DTTATC1 INTEGER")
            Datos.Sql(Sql, "", False, True)

            Sql = Arregla_Sql("ALTER TABLE TC1 ADD HTTATC1 INTEGER")
            Datos.Sql(Sql, "", False, True)
        End If

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds EANSOC to SOC, a table that exists only once Version_909_910 has created it, so this
    ''' step cannot run first. The statement is sent as written, without Arregla_Sql.
    ''' </summary>
    Public Sub Version_910_911()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE SOC ADD EANSOC VARCHAR(13)"
        Datos.Sql(Sql, "", False, True)

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Prepares the SOC data. It inserts three PAR rows under category SOCIO, adds a 13-character
    ''' column to DPL and to CLI, creates the SOC table and sets its key on CODSOC.
    ''' </summary>
    Public Sub Version_909_910()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Each value goes into VALPAR as text, so the comma in '0,01' is stored as part of the
        ' string. Re-running this step issues the same three inserts again.
        Sql = "INSERT INTO PAR ( USUPAR, CODPAR, NOMPAR, VALPAR, CATPAR ) VALUES ( 'XTODOS', 'SOCIO01','Raiz del EAN13 de Tarjeta Socio Cliente','11222xxxxxxxC','SOCIO')"
        Datos.Sql(Sql, "", False, True)

        Sql = "INSERT INTO PAR ( USUPAR, CODPAR, NOMPAR, VALPAR, CATPAR ) VALUES ( 'XTODOS', 'SOCIO02','Puntos por cada € de compra','1','SOCIO')"
        Datos.Sql(Sql, "", False, True)

        Sql = "INSERT INTO PAR ( USUPAR, CODPAR, NOMPAR, VALPAR, CATPAR ) VALUES ( 'XTODOS', 'SOCIO03','Importe en € por cada punto para generar vale-descuento','0,01','SOCIO')"
        Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DPL ADD EA4DPL VARCHAR(13)"
        Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE CLI ADD SOCCLI VARCHAR(13)"
        Datos.Sql(Sql, "", False, True)

        ' The column definitions are separated by tab characters. Unlike the ALTER statements just
        ' above, the whole CREATE TABLE goes through Arregla_Sql before it is executed.
        Sql = Arregla_Sql("CREATE TABLE SOC(" & vbTab & "CODSOC INTEGER NOT NULL," & vbTab & "CLISOC INTEGER NOT NULL," & vbTab & "AÑOSOC INTEGER NOT NULL," & vbTab & "MESSOC INTEGER NOT NULL," & vbTab & "PTOSOC DECIMAL NOT NULL," & vbTab & "IMPSOC DECIMAL NOT NULL" & vbTab & ")")
        Datos.Sql(Sql, "", False, True)

        ' SQL Server gets a clustered primary key on CODSOC, and the other engine gets a unique
        ' index with the same name. On either engine, CODSOC values must therefore be distinct.
        If SqlServer Then
            Sql = "ALTER TABLE SOC WITH NOCHECK ADD CONSTRAINT [I_SOC] PRIMARY KEY CLUSTERED (CODSOC) ON [PRIMARY]"
            Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX I_SOC ON SOC(CODSOC)"
            Datos.Sql(Sql, "", False, True)
        End If

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds two nullable DECIMAL columns to DPL, sending the statements as written.
    ''' </summary>
    Public Sub Version_908_909()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE DPL ADD MT2DPL DECIMAL"
        Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DPL ADD PESDPL DECIMAL"
        Datos.Sql(Sql, "", False, True)

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three nullable columns to DPL, two INTEGER and one VARCHAR(30), all sent without
    ''' Arregla_Sql.
    ''' </summary>
    Public Sub Version_907_908()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE DPL ADD PALDPL INTEGER"
        Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DPL ADD CONDPL INTEGER"
        Datos.Sql(Sql, "", False, True)

        Sql = "ALTER TABLE DPL ADD PRCDPL VARCHAR(30)"
        Datos.Sql(Sql, "", False, True)

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds fifty numbered VARCHAR(6) columns to ARTCLR in a single loop before advancing the
    ''' version.
    ''' </summary>
    Public Sub Version_906_907()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String
        Dim P As Short

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Format(P, "00") pads the counter, so the names run from U01ARTCLR to U50ARTCLR. When
        ' Iniciando7 has turned on error skipping, a failure on one column does not stop the
        ' remaining ones.
        For P = 1 To 50
            Sql = "ALTER TABLE ARTCLR ADD U" & Format(P, "00") & "ARTCLR VARCHAR(6)"
            Datos.Sql(Sql, "", False, True)
        Next

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds one nullable INTEGER column, TRABALDAC, to DAC.
    ''' </summary>
    Public Sub Version_905_906()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE DAC ADD TRABALDAC INTEGER"
        Datos.Sql(Sql, "", False, True)

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Lowest step in this group: it adds VENDIEMODE VARCHAR(10) to DIEMODE and leaves MiVersion
    ''' one higher, ready for Version_905_906.
    ''' </summary>
    Public Sub Version_904_905()
        Dim Indice As Integer
        Dim Version_Antes, Version_Despues, Sql As String

        Indice = Val(Mid(MiVersion, 3, 3)) + 1

        Version_Antes = Mid(MiVersion, 1, 2)
        Version_Despues = Version_Antes & Format(Indice, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version_Despues & " " & Datos.Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & Version_Despues & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE DIEMODE ADD VENDIEMODE VARCHAR(10)"
        Datos.Sql(Sql, "", False, True)

        MiVersion = Version_Despues

        Sql = "UPDATE VERSION SET VER = '" & Version_Despues & "'"
        Datos.Sql(Sql, "", False, True)

        Abriendo.Text = "Nueva versión " & Version_Despues & " actualizada"
        Application.DoEvents()
    End Sub

End Class
