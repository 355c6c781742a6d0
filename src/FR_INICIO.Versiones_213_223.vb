' Migrates the database schema forward one version per method, from 213 up to 223. Each step reads
' the shared MiVersion, works out the next number, and tags the VERSION row with an X. It then
' reports progress through Depura and the Abriendo label, and applies its table changes through
' Sql, mostly after Arregla_Sql. Finally it writes the new number to both MiVersion and VERSION.
' The target comes from MiVersion, not from the method name, so the steps must run in ascending
' order: a step run out of turn applies its own changes but stamps only MiVersion plus one.
Imports System.Management
Imports System.Windows.Forms
Imports Microsoft.VisualBasic


Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Last step in this group. It adds two-character columns to CLI and PRO and eight-character
    ''' columns to DIE and DIP. It also creates the keyed PAI table and fills it through Paises.
    ''' </summary>
    Public Sub Version_222_223()
        Dim Actualiza As String
        Dim V As Integer

        ' Characters 3 to 5 of MiVersion are the sequence number. For example, "01222" gives Mid
        ' "222", then 222 + 1 = 223, and Format pads to "223", so Actualiza becomes "01223". Val
        ' of a non-numeric slice is 0, which yields "001". A number past 999 gives four digits and
        ' lengthens the string.
        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        ' Stores the current version with a leading X before any change. If the run stops before
        ' the final update, VERSION keeps this X-prefixed value instead of a plain version number.
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        ' The wait cursor and DoEvents let the label text above repaint before the statements
        ' below block the UI thread.
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        ' When Iniciando7 is True, a failing statement, such as adding a column that already
        ' exists, is skipped and the step still records the new version. When it is False, no
        ' handler is set here, so any exception that Sql lets out stops the step before VERSION is
        ' updated.
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE CLI ADD CPAICLI CHAR(2)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD CPAIPRO CHAR(2)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD CPEXDIE CHAR(8)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIP ADD CPEXDIP CHAR(8)"), "", False, True)
        ' CODPAI is CHAR(2), the same width as the CPAICLI and CPAIPRO columns added just above.
        Sql(Arregla_Sql("CREATE TABLE PAI ( CODPAI CHAR(2) NOT NULL, " & " NOMPAI CHAR(50) ) "), "", False, True)
        ' Both branches create an object named I_PAI that makes CODPAI unique. SQL Server gets a
        ' clustered primary key, and any other engine gets a unique index.
        If SqlServer Then
            Sql("ALTER TABLE [PAI] WITH NOCHECK ADD CONSTRAINT [I_PAI] PRIMARY KEY CLUSTERED ([CODPAI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_PAI] ON [PAI]([CODPAI])", "", False, True)
        End If
        ' Paises runs only after PAI and its I_PAI key exist.
        Paises()
        ' MiVersion is set before the VERSION row is written, so both hold Actualiza by the end of
        ' the step.
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Single change: adds a DATE column to CPC. It uses the same version bookkeeping as every step
    ''' in the group.
    ''' </summary>
    Public Sub Version_221_222()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE CPC ADD FECRCPC DATE"), "", False, True)
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens the BCE columns of CAR, CLI, AGE and DIE to VARCHAR(40).
    ''' </summary>
    Public Sub Version_220_221()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' BCECAR was created as VARCHAR(30) in Version_219_220, and BCEDIE as CHAR(30) in
        ' Version_214_215. Those steps must therefore run before this one, or these ALTERs hit
        ' columns that do not exist yet.
        Sql(Arregla_Sql("ALTER TABLE CAR ALTER COLUMN BCECAR VARCHAR(40)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ALTER COLUMN BCECLI VARCHAR(40)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE AGE ALTER COLUMN BCEAGE VARCHAR(40)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ALTER COLUMN BCEDIE VARCHAR(40)"), "", False, True)
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds BCECAR to CAR; Version_220_221 later widens it.
    ''' </summary>
    Public Sub Version_219_220()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE CAR ADD BCECAR VARCHAR(30)"), "", False, True)
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a one-character AOSCFGPRE column to CFGPRE.
    ''' </summary>
    Public Sub Version_218_219()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE CFGPRE ADD AOSCFGPRE CHAR(1)"), "", False, True)
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Resizes columns of the FAUDAS, FAUCLI, FAUDIE, FAUPRO and FAUDIP tables to VARCHAR(35) or
    ''' VARCHAR(50).
    ''' </summary>
    Public Sub Version_217_218()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' AMPDAS becomes 35 characters here, the same length Version_214_215 gave AMPDAS in DAS
        ' and AMPCA1 in CA1.
        Sql(Arregla_Sql("ALTER TABLE FAUDAS ALTER COLUMN AMPDAS VARCHAR(35)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUCLI ALTER COLUMN RZSCLI VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUCLI ALTER COLUMN NOMCLI VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUCLI ALTER COLUMN DIRCLI VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUDIE ALTER COLUMN DIEDIE VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUDIE ALTER COLUMN DESDIE VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUDAS ALTER COLUMN NOMDAS VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUPRO ALTER COLUMN RZSPRO VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUPRO ALTER COLUMN NOMPRO VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUPRO ALTER COLUMN DIRPRO VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUDIP ALTER COLUMN DIEDIP VARCHAR(50)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUDIP ALTER COLUMN DESDIP VARCHAR(50)"), "", False, True)
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Creates the CPL table with its unique index and adds nine columns to DPL. It also changes
    ''' REFDPL to CHAR(65).
    ''' </summary>
    Public Sub Version_216_217()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' The whole CREATE TABLE passes through Arregla_Sql, including the MEMO column type,
        ' before it reaches Sql.
        Sql(Arregla_Sql("CREATE TABLE CPL " & _
                   "( DOCCPL CHAR(3), " & _
                   " TIPCPL CHAR(1), " & _
                   " NUMCPL INT, " & _
                   " MODCPL CHAR(1), " & _
                   " TXTCPL MEMO " & _
                   ")  "), "", False, True)
        ' Sent straight to Sql with bracketed names and no SqlServer branch, unlike the PAI key in
        ' Version_222_223. It forbids two CPL rows with the same DOCCPL, TIPCPL and NUMCPL.
        Sql("CREATE UNIQUE INDEX [I_CPL] ON [CPL]([DOCCPL],[TIPCPL],[NUMCPL])", "", False, True)

        Sql(Arregla_Sql("ALTER TABLE DPL ADD CANDPL DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD CODDPL CHAR(15)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD CAJDPL INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD DIXDPL DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD DIYDPL DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD DIZDPL DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD MT3DPL DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD PENDPL DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ADD PEBDPL DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPL ALTER COLUMN REFDPL CHAR(65)"), "", False, True)

        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds DC1CLI to CLI and sets it for existing rows.
    ''' </summary>
    Public Sub Version_215_216()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE CLI ADD DC1CLI DECIMAL"), "", False, True)
        ' Existing CLI rows get 0 in the new column instead of being left NULL.
        Sql("UPDATE CLI SET DC1CLI = 0", "", False, True)
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds BCEDIE as CHAR(30) and sets AMPDAS in DAS and AMPCA1 in CA1 to CHAR(35).
    ''' </summary>
    Public Sub Version_214_215()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE DIE ADD BCEDIE CHAR(30)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DAS ALTER COLUMN AMPDAS CHAR(35)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CA1 ALTER COLUMN AMPCA1 CHAR(35)"), "", False, True)
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' First step in this group. It adds two columns to CLI and three to CRC, and sets each numeric
    ''' one to 0 for existing rows.
    ''' </summary>
    Public Sub Version_213_214()
        Dim Actualiza As String
        Dim V As Integer

        V = (Val(Mid(MiVersion, 3, 3)) + 1)
        Actualiza = Mid(MiVersion, 1, 2) + Format(V, "000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + Actualiza + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + Actualiza + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Each numeric ADD is followed by an UPDATE to 0. If the ADD fails while Iniciando7 is
        ' True, the UPDATE still runs against whatever column of that name already exists.
        Sql(Arregla_Sql("ALTER TABLE CLI ADD IM2FPACLI DECIMAL"), "", False, True)
        Sql("UPDATE CLI SET IM2FPACLI = 0", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD CODFP2CLI INT"), "", False, True)
        Sql("UPDATE CLI SET CODFP2CLI = 0", "", False, True)
        ' FEPVCRC gets no UPDATE after it, so existing CRC rows keep it NULL.
        Sql(Arregla_Sql("ALTER TABLE CRC ADD FEPVCRC DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD HIPVCRC DECIMAL"), "", False, True)
        Sql("UPDATE CRC SET HIPVCRC = 0", "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD HFPVCRC DECIMAL"), "", False, True)
        Sql("UPDATE CRC SET HFPVCRC = 0", "", False, True)

        ' As in every step, the version is advanced only after all the schema statements above
        ' have run.
        MiVersion = Actualiza
        Sql("UPDATE VERSION SET VER = '" + Actualiza + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + Actualiza + " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
