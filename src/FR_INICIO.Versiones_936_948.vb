' Schema migration steps that each move the database forward by one version, all following the
' same pattern. Each routine reads the shared MiVersion string and derives the next version number
' from it. It stamps the VERSION table with an X-prefixed copy of the old value, then runs its
' ALTER, CREATE or INSERT statements through Datos.Sql. Finally it writes the new value to both
' MiVersion and VERSION. Because the target comes only from MiVersion, a routine reaches the
' version in its name only when MiVersion already holds the starting one, so the routines must run
' in ascending order, each after the previous one has finished. Progress is shown on the Abriendo
' label while the statements run.
Imports CrystalDecisions.Shared
Imports System.Net.Mail
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports Meltavia.Comun_Publico
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports WinSCP
Imports Meltavia.Datos
Imports Meltavia.Comun_Consultas
Imports Gma.QrCodeNet.Encoding
Imports System.Drawing.Imaging
Imports Microsoft.Graph.Models.ExternalConnectors
Imports Parameter = System.Data.OleDb.OleDbParameter
Imports Meltavia.FR_INICIO

Partial Public Class FR_INICIO

    Inherits System.Windows.Forms.Form

#Region " Código generado por el Diseñador de Windows Forms "

#End Region

#Region "AJUSTES DE VERSIONES"
    ''' <summary>
    ''' Adds a one-character column to each of eight tables and an integer column to CLI, using the
    ''' same header and footer steps as every routine below.
    ''' </summary>
    Public Sub Version_947_948()
        Dim VerAct As String
        Dim NumVer As Integer
        ' Mid takes three characters starting at the third, so "01947" gives "947". Val turns that
        ' into 947 and the step adds 1 to get 948. A non-numeric slice makes Val return 0, which
        ' gives 1.
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads the number to three digits, so "01947" becomes
        ' "01" & "948" = "01948". A slice of 999 would give "1000" and a six-character version
        ' string.
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        ' The old version is stored with an X in front before any schema change. If the routine
        ' stops before the final UPDATE, the table still holds this marked value rather than a
        ' version that was never reached.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        ' The wait cursor and DoEvents let the label text repaint before the blocking SQL
        ' statements start.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is set, an error raised by any later statement is skipped and the next
        ' line runs, so one failing statement does not stop the ones after it. Otherwise an error
        ' leaves the Sub before MiVersion and VERSION are updated, and the X mark stays in place.
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' These eight statements each add the same kind of flag column to a different table. They
        ' do not depend on each other, so their order does not matter.
        Datos.Sql(Arregla_Sql("ALTER TABLE DRC ADD IMPDRC CHAR(1)"), "", False, True)     'BBDD CONTA
        Datos.Sql(Arregla_Sql("ALTER TABLE DPC ADD IMPDPC CHAR(1)"), "", False, True)     'BBDD CONTA
        Datos.Sql(Arregla_Sql("ALTER TABLE DAC ADD IMPDAC CHAR(1)"), "", False, True)     'BBDD CONTA
        Datos.Sql(Arregla_Sql("ALTER TABLE DFC ADD IMPDFC CHAR(1)"), "", False, True)     'BBDD CONTA

        Datos.Sql(Arregla_Sql("ALTER TABLE DRP ADD IMPDRP CHAR(1)"), "", False, True)     'BBDD CONTA
        Datos.Sql(Arregla_Sql("ALTER TABLE DPP ADD IMPDPP CHAR(1)"), "", False, True)     'BBDD CONTA
        Datos.Sql(Arregla_Sql("ALTER TABLE DAP ADD IMPDAP CHAR(1)"), "", False, True)     'BBDD CONTA
        Datos.Sql(Arregla_Sql("ALTER TABLE DFP ADD IMPDFP CHAR(1)"), "", False, True)     'BBDD CONTA

        Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD PEDPERCLI INTEGER"), "", False, True)


        ' MiVersion is advanced before the final UPDATE so that the next routine in the sequence
        ' computes its own target from the new value.
        MiVersion = VerAct
        ' Writing the plain new value replaces the X-marked value stamped at the start, recording
        ' that the routine reached its end.
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        ' DoEvents after the label change lets the completion message paint before control returns
        ' to the caller.
        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The only schema change in this step is a nullable one-character column on DDCTC; everything
    ''' else matches the shared pattern.
    ''' </summary>
    Public Sub Version_946_947()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Datos.Sql(Arregla_Sql("ALTER TABLE DDCTC ADD BLQDDCTC CHAR(1)"), "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_945_946()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' The index is dropped first because SQL Server refuses to alter a column that an index
        ' uses. The index is rebuilt afterwards.
        Datos.Sql(Arregla_Sql("DROP INDEX CFGPRE.I_CFGPRE"), "", False, True)
        ' Making USUCFGPRE NOT NULL fails if any existing row holds NULL there. The same statement
        ' also sets the column's length to 12.
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGPRE ALTER COLUMN USUCFGPRE VARCHAR(12) NOT NULL"), "", False, True)
        ' The unique index now covers USUCFGPRE and CLACFGPRE together, so each pair may appear
        ' only once. Existing duplicate pairs would make this statement fail and leave the table
        ' without the index.
        Datos.Sql(Arregla_Sql("CREATE UNIQUE INDEX [I_CFGPRE] ON [CFGPRE]([USUCFGPRE],[CLACFGPRE])"), "", False, True)

        ' Four nullable columns are added to WCPE, and existing rows get NULL in each of them.
        Datos.Sql(Arregla_Sql("ALTER TABLE WCPE ADD TDOCWCPE CHAR(3)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE WCPE ADD TIPWCPE CHAR(1)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE WCPE ADD SREWCPE VARCHAR(30)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE WCPE ADD FEEWCPE DATE"), "", False, True)

        ' Because the column is NOT NULL with a default, existing WDPE rows receive 0 when the
        ' column is added, so the constraint holds from the start.
        Datos.Sql(Arregla_Sql("ALTER TABLE WDPE ADD TOTWDPE DECIMAL NOT NULL DEFAULT '0'"), "", False, True)
        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a tax-identifier-sized column to CLP and PRP.
    ''' </summary>
    Public Sub Version_944_945()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Both columns are fixed-width CHAR(20), so shorter stored values are padded with spaces
        ' to 20 characters.
        Datos.Sql(Arregla_Sql("ALTER TABLE CLP ADD CIFCLP CHAR(20)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE PRP ADD CIFPRP CHAR(20)"), "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Creates the TVP table and gives it a unique key on CODTVP, using the form each engine
    ''' supports.
    ''' </summary>
    Public Sub Version_943_944()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' The table is created without a key. The engine-specific branch below adds it.
        Datos.Sql(Arregla_Sql("CREATE TABLE TVP ( CODTVP INTEGER NOT NULL ,  FECTVP DATE NOT NULL ,  HORTVP DECIMAL NOT NULL ,  LINTVP CHAR(1) ,  ARTTVP VARCHAR(15) ,  ENVTVP VARCHAR(10) ,  LT1TVP VARCHAR(10) ,  LT2TVP VARCHAR(10) ,  LT3TVP VARCHAR(10) ,  PALTVP INTEGER,  OBSTVP TEXT  )"), "", False, True)
        ' On SQL Server, CODTVP becomes a clustered primary key. WITH NOCHECK skips validating
        ' existing rows, and the freshly created table has none. On the other engine, a unique
        ' index with the same name enforces one row per code.
        If SqlServer Then
            Datos.Sql("ALTER TABLE [TVP] WITH NOCHECK ADD CONSTRAINT [I_TVP] PRIMARY KEY CLUSTERED ([CODTVP]) ON [PRIMARY]", "", False, True)
        Else
            Datos.Sql("CREATE UNIQUE INDEX [I_TVP] ON [TVP]([CODTVP])", "", False, True)
        End If

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_942_943()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' The same nullable integer column is added to CPP, CAP and CFP, so existing rows in all
        ' three hold NULL.
        Datos.Sql(Arregla_Sql("ALTER TABLE CPP ADD EMBCPP INTEGER"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CAP ADD EMBCAP INTEGER"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFP ADD EMBCFP INTEGER"), "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_941_942()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' A single nullable integer column is added to WCPE, a table that several other steps in
        ' this chain also extend.
        Datos.Sql(Arregla_Sql("ALTER TABLE WCPE ADD DIEWCPE INTEGER"), "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_940_941()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Both branches leave every existing TC1 row with 'N' in the two new columns. SQL Server
        ' fills them from the default when it adds a NOT NULL column. The other branch adds
        ' nullable columns and sets them afterwards.
        If SqlServer Then
            Datos.Sql(Arregla_Sql("ALTER TABLE TC1 ADD ENV1TC1 CHAR(1) NOT NULL DEFAULT 'N'"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE TC1 ADD ENV2TC1 CHAR(1) NOT NULL DEFAULT 'N'"), "", False, True)
        Else
            Datos.Sql(Arregla_Sql("ALTER TABLE TC1 ADD ENV1TC1 CHAR(1)"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE TC1 ADD ENV2TC1 CHAR(1)"), "", False, True)
            ' This UPDATE stands in for the default used on SQL Server; without it, existing rows
            ' would keep NULL. It has no WHERE clause, so it touches every row.
            Datos.Sql("UPDATE TC1 SET ENV1TC1 = 'N', ENV2TC1 = 'N'", "", False, True)
        End If
        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_939_940()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' DEN gets TOTDEN here. PREDEN was added by the routine one version earlier, so the two
        ' columns exist together only after both steps have run.
        Datos.Sql(Arregla_Sql("ALTER TABLE DEN ADD TOTDEN DECIMAL"), "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_938_939()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        Datos.Sql(Arregla_Sql("ALTER TABLE DEN ADD PREDEN DECIMAL"), "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' This step changes data rather than schema.
    ''' </summary>
    Public Sub Version_937_938()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Inserts one fixed row into ACU without first checking for an existing one, so the
        ' outcome of a repeated run depends on the constraints ACU has. The statement is sent
        ' without Arregla_Sql, as the VERSION updates are.
        Datos.Sql("INSERT INTO ACU (NUMACU,DESACU,DRNACU) VALUES (0,'PEDIDOS WEB', 97)", "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_936_937()
        Dim VerAct As String
        Dim NumVer As Integer
        NumVer = Val(Mid(MiVersion, 3, 3)) + 1
        VerAct = Mid(MiVersion, 1, 2) + Format(NumVer, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & VerAct & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VerAct & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' The flag column is engine-neutral, so it is added outside the branch. The image column
        ' beside it needs a different type per engine.
        Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD ISNCLI CHAR(1)"), "", False, True)
        ' Binary image columns use IMAGE on SQL Server and OLEOBJECT on the other engine. PRO
        ' receives the same pair of columns just below.
        If SqlServer Then
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD IMACLI IMAGE"), "", False, True)
        Else
            Datos.Sql(Arregla_Sql("ALTER TABLE CLI ADD IMACLI OLEOBJECT"), "", False, True)
        End If

        Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD ISNPRO CHAR(1)"), "", False, True)
        If SqlServer Then
            Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD IMAPRO IMAGE"), "", False, True)
        Else
            Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD IMAPRO OLEOBJECT"), "", False, True)
        End If
        ' Two more nullable columns on WCPE, one decimal and one integer. Existing rows hold NULL
        ' in both.
        Datos.Sql(Arregla_Sql("ALTER TABLE WCPE ADD HORWCPE DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE WCPE ADD AGEWCPE INTEGER"), "", False, True)

        MiVersion = VerAct
        Datos.Sql("UPDATE VERSION SET VER = '" & VerAct & "'", "", False, True)

        Abriendo.Text = "Nueva versión " & VerAct & " actualizada"
        Application.DoEvents()
    End Sub

#End Region

End Class
