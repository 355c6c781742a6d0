Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Management
#If Not Portatil Then
Imports Newtonsoft.Json
#End If
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Upgrades the schema one step: marks the version in progress, adds columns to ART and CLI and
    ''' the table PUB, then stores the new version.
    ''' </summary>
    Public Sub Version_923_924()
        Dim NvaVersion As String
        Dim MVER As Integer

        ' Characters 3 to 5 are the step number and the first two are kept: a value such as
        ' "01923" gives MVER 924 and NvaVersion "01924".
        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        ' The stored version is prefixed with X while the step runs, and only the UPDATE at the
        ' end writes it back without the X. If the step stops in between, the X-marked value stays
        ' in VERSION.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label and cursor repaint before the schema statements hold the UI
        ' thread.
        Application.DoEvents()

        ' With Iniciando7 set, a failing statement, such as adding a column that already exists,
        ' is skipped and the step still stores the new version. Without it, an error raised here
        ' leaves the method with the X-marked version stored.
        If Iniciando7 Then : On Error Resume Next : End If


        'DCSM
        Rem FICHAR DCSM
        'ene-24
        'ALTER TABLE ART ADD DIXMASART DECIMAL
        'ALTER TABLE ART ADD DIYMASART DECIMAL
        'ALTER TABLE ART ADD DIZMASART DECIMAL
        'ALTER TABLE ART ADD VOLMASART DECIMAL
        'ALTER TABLE ART ADD DIXINNART DECIMAL
        'ALTER TABLE ART ADD DIYINNART DECIMAL
        'ALTER TABLE ART ADD DIZINNART DECIMAL
        'ALTER TABLE ART ADD VOLINNART DECIMAL
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIXMASART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIYMASART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIZMASART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD VOLMASART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIXINNART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIYINNART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD DIZINNART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD VOLINNART DECIMAL"), "", False, True)

        'MODIFICATIONS FOR CLIENT
        Rem FICHAR CLI
        'ene-22
        'ALTER TABLE CLI ADD ULTVISCLI DATE 
        'ALTER TABLE CLI ADD ULTFECCLI DATE
        Sql(Arregla_Sql("ALTER TABLE CLI ADD ULTVISCLI DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD ULTFECCLI DATE"), "", False, True)

        Rem FICHAR PUBLICADORTABLA
        'ene-22
        'CREATE TABLE PUB ( CODPUB VARCHAR(15) NOT NULL ,  LINPUB INTEGER NOT NULL ,  SEGPUB INTEGER,  TXTPUB TEXT ,  ARTPUB VARCHAR(15) NOT NULL )
        'ALTER TABLE [PUB] WITH NOCHECK ADD CONSTRAINT [I_PUB] PRIMARY KEY CLUSTERED ([CODPUB],[LINPUB]) ON [PRIMARY] GO
        Dim STR As String
        STR = "CREATE TABLE PUB ( CODPUB VARCHAR(15) NOT NULL , " & _
                                " LINPUB INTEGER NOT NULL , " & _
                                " SEGPUB INTEGER, " & _
                                " TXTPUB TEXT , " & _
                                " ARTPUB VARCHAR(15) NOT NULL )"
        Sql(Arregla_Sql(STR), "", False, True)
        ' SQL Server gets a clustered primary key and other engines a unique index; both make
        ' (CODPUB, LINPUB) unique.
        If SqlServer Then
            STR = "ALTER TABLE [PUB] WITH NOCHECK ADD CONSTRAINT [I_PUB] PRIMARY KEY CLUSTERED ([CODPUB],[LINPUB]) ON [PRIMARY]"
            Sql(STR, "", False, True)
        Else
            STR = "CREATE UNIQUE INDEX [I_PUB] ON [PUB]([CODPUB],[LINPUB])"
            Sql(STR, "", False, True)
        End If

        ' MiVersion changes before the final write, so the next step derives its number from this
        ' one.
        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Upgrades the schema one step by recreating FN_CALC_HORAS on SQL Server.
    ''' </summary>
    Public Sub Version_922_923()
        Dim NvaVersion As String
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If


        'ENE-22
        Rem FICHAR - FN_CALC_HORAS
        If SqlServer Then
            Dim NOMFUNCT As String
            Dim STR As String
            NOMFUNCT = "FN_CALC_HORAS"
            ' CREATE FUNCTION fails when the name already exists, so any earlier FN_CALC_HORAS is
            ' dropped first and the step can run again.
            STR = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & NOMFUNCT & "' AND TYPE = 'FN') DROP FUNCTION " & NOMFUNCT
            Sql(STR, "", False, True)

            ' Hours are decimals. An end below the start and strictly between 0 and 5 counts as
            ' past midnight: 22.00 to 2.00 gives 24 - 22 + 2 = 4.00. Any other pair is a plain
            ' difference, so 22.00 to 6.00 gives -16.00.
            STR = "CREATE FUNCTION " & NOMFUNCT & " (@HORAINI DECIMAL(6,2), @HORAFIN DECIMAL(6,2)) RETURNS DECIMAL(6,2) WITH ENCRYPTION " & _
                  "AS BEGIN " & _
                  " DECLARE @AUX DECIMAL(6,2) " & _
                  "IF @HORAFIN < @HORAINI AND @HORAFIN > 0 AND @HORAFIN < 5 BEGIN " & _
                  "   SET @AUX = 24 - @HORAINI + @HORAFIN " & _
                  "END ELSE BEGIN " & _
                  "   SET @AUX = @HORAFIN - @HORAINI " & _
                  "END " & _
                  "RETURN @AUX " & _
                  "END "
            Sql(STR, "", False, True)
        End If

        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Upgrades the schema one step with new VEI and COND columns, including a binary column whose
    ''' type depends on the engine.
    ''' </summary>
    Public Sub Version_921_922()
        Dim NvaVersion As String
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If


        Dim STR As String

        'MODIFICATIONS FOR VEHICLE
        Rem FICHAR VEI
        'DIC-21
        'ALTER TABLE VEI ADD ISEGVEI DATE 
        'ALTER TABLE VEI ADD FSEGVEI DATE
        'ALTER TABLE VEI ADD CAMVEI VARCHAR(12)
        'ALTER TABLE VEI ADD CODTRANVEI INTEGER
        'ALTER TABLE VEI ADD CODCONDVEI INTEGER
        Sql(Arregla_Sql("ALTER TABLE VEI ADD ISEGVEI DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE VEI ADD FSEGVEI DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE VEI ADD CAMVEI VARCHAR(12)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE VEI ADD CODTRANVEI INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE VEI ADD CODCONDVEI INTEGER"), "", False, True)

        'ALTER TABLE COND ADD CERTCOND CHAR(1)
        'ALTER TABLE COND ADD ICERTCOND DATE
        'ALTER TABLE COND ADD FCERTCOND DATE
        'ALTER TABLE COND ADD ISNCOND CHAR(1)
        'ALTER TABLE COND ADD IMACOND OLEOBJECT       MSSQL: IMAGE  
        Sql(Arregla_Sql("ALTER TABLE COND ADD CERTCOND CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE COND ADD ICERTCOND DATE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE COND ADD FCERTCOND DATE"), "", False, True)
        STR = "ALTER TABLE COND ADD ISNCOND CHAR(1)"
        Sql(Arregla_Sql(STR), "", False, True)
        ' The binary column type depends on the engine: IMAGE on SQL Server, OLEOBJECT otherwise.
        If SqlServer Then
            STR = "ALTER TABLE COND ADD IMACOND IMAGE"
            Sql(Arregla_Sql(STR), "", False, True)
        Else
            STR = "ALTER TABLE COND ADD IMACOND OLEOBJECT"
            Sql(Arregla_Sql(STR), "", False, True)
        End If

        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Upgrades the schema one step with PVMINART on ART and OBSCAS on CAS.
    ''' </summary>
    Public Sub Version_920_921()
        Dim NvaVersion As String
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If


        'DIC21
        'ALTER TABLE ART ADD PVMINART DECIMAL
        'ALTER TABLE CAS ADD OBSCAS TEXT
        Sql(Arregla_Sql("ALTER TABLE ART ADD PVMINART DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAS ADD OBSCAS TEXT"), "", False, True)

        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Upgrades the schema one step with numbered columns on MODE and TAL, built in loops.
    ''' </summary>
    Public Sub Version_919_920()
        Dim NvaVersion As String
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If

        'NOV=21
        'ALTER TABLE MODE ADD C21MODE CHAR(4) 
        Rem FICHAR MODE
        Dim I As Int16
        Dim STR As String
        ' Adds 30 columns, C21MODE to C50MODE; Format "00" keeps the number at two digits.
        For I = 21 To 50
            STR = "ALTER TABLE MODE ADD C" & Format(I, "00") & "MODE CHAR(4)"
            Sql(Arregla_Sql(STR), "", False, True)
        Next I

        ' ALTER TABLE MODE ADD TE1MODE VARCHAR(65)
        STR = "ALTER TABLE MODE ADD TE1MODE VARCHAR(65)"
        Sql(Arregla_Sql(STR), "", False, True)

        'ALTER TABLE MODE ADD TE2MODE VARCHAR(65)
        STR = "ALTER TABLE MODE ADD TE2MODE VARCHAR(65)"
        Sql(Arregla_Sql(STR), "", False, True)

        ' Adds N1T01TAL to N1T29TAL, and the next loop N2T01TAL to N2T29TAL, 58 columns in all.
        For I = 1 To 29
            STR = "ALTER TABLE TAL ADD N1T" & Format(I, "00") & "TAL VARCHAR(20)"
            Sql(Arregla_Sql(STR), "", False, True)
        Next I
        For I = 1 To 29
            STR = "ALTER TABLE TAL ADD N2T" & Format(I, "00") & "TAL VARCHAR(20)"
            Sql(Arregla_Sql(STR), "", False, True)
        Next I

        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Upgrades the schema one step by adding ICO1DAP to the stored DAP list settings in CFGPRE.
    ''' </summary>
    Public Sub Version_918_919()
        Dim NvaVersion As String
        Dim DS As DataSet
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If

        'NOV-23
        Dim STR As String
        STR = "SELECT * FROM CFGPRE WHERE CLACFGPRE = 'LIS.M-CAP.DAP.SELLIS'"
        DS = Sel(STR, "", "", False, False, "", "", False)
        If DS.Tables(0).Rows.Count > 0 Then
            ' The lists are changed only when the SELLIS entry exists and does not yet hold
            ' ICO1DAP, so running this step again appends nothing twice. Only the first returned
            ' row is checked.
            If InStr(DS.Tables(0).Rows(0)("VALCFGPRE"), "ICO1DAP") = 0 Then
                ' SELLIS, NSELIS and TSELIS are pipe-separated lists changed together, each
                ' gaining one item at the end: the column ICO1DAP, an empty name and 0. The cast
                ' to VARCHAR(1000) allows + concatenation on a TEXT-typed value, and cuts anything
                ' beyond 1000 characters.
                STR = "UPDATE CFGPRE SET VALCFGPRE = CAST(VALCFGPRE AS VARCHAR(1000)) + '|ICO1DAP' WHERE CLACFGPRE = 'LIS.M-CAP.DAP.SELLIS'"
                Sql(Arregla_Sql(STR), "", False, True)

                STR = "UPDATE CFGPRE SET VALCFGPRE = CAST(VALCFGPRE AS VARCHAR(1000)) + '|' WHERE CLACFGPRE = 'LIS.M-CAP.DAP.NSELIS'"
                Sql(Arregla_Sql(STR), "", False, True)

                STR = "UPDATE CFGPRE SET VALCFGPRE = CAST(VALCFGPRE AS VARCHAR(1000)) + '|0' WHERE CLACFGPRE = 'LIS.M-CAP.DAP.TSELIS'"
                Sql(Arregla_Sql(STR), "", False, True)
            End If
        End If

        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Upgrades the schema one step by adding ICO1DAP to DAP.
    ''' </summary>
    Public Sub Version_917_918()
        Dim NvaVersion As String
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If

        'NOV-23
        'LIS-M-CAP-DAP
        'CLASE-CFGPRE = LIS.M-CAP.DAP.DATLIS
        'IF IKOTABLA
        'ALTER TABLE DAP ADD ICO1DAP DECIMAL 
        Rem FICHAR DAP
        Dim STR As String
        ' Version_918_919 adds this column to the LIS.M-CAP.DAP lists, so this step has to run
        ' first.
        STR = Arregla_Sql("ALTER TABLE DAP ADD ICO1DAP DECIMAL")
        Sql(STR, "", False, True)

        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Upgrades the schema one step with new MESA, CAC and COND columns, filling SALMESA on
    ''' existing rows.
    ''' </summary>
    Public Sub Version_916_917()
        Dim NvaVersion As String
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If

        'OCT-23       
        'RESTAURANTE
        'IF IKOTABLA
        Rem HOSTELERIA: FICHAR MESA CAC
        Dim STR As String
        'ALTER TABLE MESA ADD SALMESA CHAR(1)       esto hay que darle algun valor
        STR = Arregla_Sql("ALTER TABLE MESA ADD SALMESA CHAR(1)")
        Sql(STR, "", False, True)
        ' Every existing row gets SALMESA '1'. This UPDATE runs every time the step runs, so it
        ' also overwrites values set since an earlier run.
        STR = "UPDATE MESA SET SALMESA = '1'"
        Sql(STR, "", False, True)

        'OCT-02
        'ALTER TABLE MESA ADD POXPMESA INTEGER
        'ALTER TABLE MESA ADD POYPMESA INTEGER
        'ALTER TABLE MESA ADD TAXPMESA INTEGER
        'ALTER TABLE MESA ADD TAYPMESA INTEGER
        STR = Arregla_Sql("ALTER TABLE MESA ADD POXPMESA INTEGER")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE MESA ADD POYPMESA INTEGER")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE MESA ADD TAXPMESA INTEGER")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE MESA ADD TAYPMESA INTEGER")
        Sql(STR, "", False, True)

        'OCT-70
        'ALTER TABLE CAC ADD CODTRANCAC INTEGER 
        STR = Arregla_Sql("ALTER TABLE CAC ADD CODTRANCAC INTEGER")
        Sql(STR, "", False, True)


        'NOV23
        'transportistas condcutores vehículos 
        'ALTER TABLE COND ADD DIRCOND VARCHAR(50)
        'ALTER TABLE COND ADD POBCOND VARCHAR(35)
        'ALTER TABLE COND ADD CPOCOND CHAR(8)
        'ALTER TABLE COND ADD PRVCOND VARCHAR(12)
        'ALTER TABLE COND ADD TELCOND VARCHAR(15)
        'ALTER TABLE COND ADD TE1COND VARCHAR(15)
        STR = Arregla_Sql("ALTER TABLE COND ADD DIRCOND VARCHAR(50)")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE COND ADD POBCOND VARCHAR(35)")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE COND ADD CPOCOND CHAR(8)")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE COND ADD PRVCOND VARCHAR(12)")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE COND ADD TELCOND VARCHAR(15)")
        Sql(STR, "", False, True)
        STR = Arregla_Sql("ALTER TABLE COND ADD TE1COND VARCHAR(15)")
        Sql(STR, "", False, True)


        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Upgrades the schema one step by adding OBSWDPE to WDPE.
    ''' </summary>
    Public Sub Version_915_916()
        Dim NvaVersion As String
        Dim MVER As Integer

        MVER = Val(Mid(MiVersion, 3, 3)) + 1
        NvaVersion = Mid(MiVersion, 1, 2) & Format(MVER, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & NvaVersion & " " & Datos_Catalogo_Usuario(), False)

        Buscar_Empresa.Visible = False
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NvaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then : On Error Resume Next : End If


        'SEP-26
        'restaurante
        'ALTER TABLE WDPE ADD OBSWDPE TEXT  
        Rem HOSTELERIA:  FICHAR WDPE   
        Dim STR As String
        STR = Arregla_Sql("ALTER TABLE WDPE ADD OBSWDPE TEXT")
        Sql(STR, "", False, True)

        MiVersion = NvaVersion
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
