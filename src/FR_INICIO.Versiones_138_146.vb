' Carries a database schema forward one version at a time: each public Sub adds or rebuilds tables
' and columns through the shared Sql and Arregla_Sql helpers. Every step has the same shape. It
' derives the next version from MiVersion, writes an X-prefixed marker into VERSION, shows
' progress on the Abriendo label, runs its DDL, then stores the new number in both MiVersion and
' VERSION. The steps share MiVersion and later ones alter tables created by earlier ones, so they
' must run in ascending order. Unless Iniciando7 is set, errors are skipped so that one failing
' statement does not halt the rest.
Imports System.Data.OleDb
Imports System.Net.NetworkInformation
Imports System.Math
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds IBABCO, PAGBCO and IDPBCO to BCO. Like every step here, it computes its target from
    ''' MiVersion rather than from its name, so it produces a suffix of 146 only when MiVersion ends
    ''' in 145 on entry.
    ''' </summary>
    Public Sub Version_145_146()
        Dim NewVersion As String
        Dim IntNewVer As Integer

        ' The last three characters are taken as the version number. For example, with MiVersion
        ' "01145", Mid(…,3,3) is "145", Val gives 145 and IntNewVer becomes 146.
        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        ' The two-character prefix is kept and the number is zero-padded to three digits, so "01"
        ' & "146" gives "01146". A number of 1000 or more would format to four digits and lengthen
        ' the string.
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        ' Until the final UPDATE, the stored version carries an X in front of it, for example
        ' "X01145". If the step stops partway, that marker remains in VERSION.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        ' Records the transition together with the catalogue and user details returned by
        ' Datos_Catalogo_Usuario.
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label and the wait cursor repaint before the schema statements block
        ' the UI thread.
        System.Windows.Forms.Application.DoEvents()

        ' When Iniciando7 is True, no error handler is installed, so the first failing statement
        ' raises. Otherwise, the errors of every remaining line in the Sub are skipped.
        If Iniciando7 Then
        Else
            ' Once executed, Resume Next stays active until the Sub ends, and that includes the
            ' final version update.
            On Error Resume Next
        End If

        ' Adding a column that already exists fails. With errors skipped, rerunning this step
        ' after a partial run moves on to the next statement.
        Sql(Arregla_Sql("ALTER TABLE BCO ADD IBABCO CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE BCO ADD PAGBCO DECIMAL"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE BCO ADD IDPBCO DECIMAL"), "", True, False)


        ' MiVersion is updated in memory so the next step in the sequence derives its own target
        ' from this new value.
        MiVersion = NewVersion
        ' Overwrites the X marker with the plain new version, which marks the step as complete in
        ' the database.
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Replaces CFGDOC with a wider layout than the one Version_143_144 creates. The new layout
    ''' adds DOCCFGDOC, a third T column beside each X/Y pair, and the DETICFGDOC/DETFCFGDOC pair.
    ''' </summary>
    Public Sub Version_144_145()
        Dim NewVersion As String
        Dim IntNewVer As Integer

        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
        Else
            On Error Resume Next
        End If

        ' Dropping the table discards every row stored under the earlier CFGDOC layout. If the
        ' table is absent, the failure is skipped when Resume Next is active.
        Sql("DROP TABLE CFGDOC", "")
        ' Columns come in X/Y/T triplets per field prefix, for example RZSX, RZSY and RZST, plus
        ' one DOC code of three characters.
        Sql(Arregla_Sql("CREATE TABLE CFGDOC " & _
                        "( " & _
                            "CODCFGDOC DECIMAL, " & _
                            "DOCCFGDOC CHAR(3), " & _
                            "SIGCFGDOC CHAR(65), " & _
                              "RZSXCFGDOC DECIMAL, " & _
                              "RZSYCFGDOC DECIMAL, " & _
                              "RZSTCFGDOC DECIMAL, " & _
                              "DIRXCFGDOC DECIMAL, " & _
                              "DIRYCFGDOC DECIMAL, " & _
                              "DIRTCFGDOC DECIMAL, " & _
                              "CPOXCFGDOC DECIMAL, " & _
                              "CPOYCFGDOC DECIMAL, " & _
                              "CPOTCFGDOC DECIMAL, " & _
                              "PROXCFGDOC DECIMAL, " & _
                              "PROYCFGDOC DECIMAL, " & _
                              "PROTCFGDOC DECIMAL, " & _
                              "FECXCFGDOC DECIMAL, " & _
                              "FECYCFGDOC DECIMAL, " & _
                              "FECTCFGDOC DECIMAL, " & _
                              "SREXCFGDOC DECIMAL, " & _
                              "SREYCFGDOC DECIMAL, " & _
                              "SRETCFGDOC DECIMAL, " & _
                              "DETICFGDOC DECIMAL, " & _
                              "DETFCFGDOC DECIMAL, " & _
                             "ARTXCFGDOC DECIMAL, " & _
                             "ARTYCFGDOC DECIMAL, " & _
                             "ARTTCFGDOC DECIMAL, " & _
                            "DESXCFGDOC DECIMAL, " & _
                            "DESYCFGDOC DECIMAL, " & _
                            "DESTCFGDOC DECIMAL, " & _
                          "CANXCFGDOC DECIMAL, " & _
                          "CANYCFGDOC DECIMAL, " & _
                          "CANTCFGDOC DECIMAL, " & _
                         "PREXCFGDOC DECIMAL, " & _
                         "PREYCFGDOC DECIMAL, " & _
                         "PRETCFGDOC DECIMAL, " & _
                        "DT1XCFGDOC DECIMAL, " & _
                        "DT1YCFGDOC DECIMAL, " & _
                        "DT1TCFGDOC DECIMAL " & _
                        ") "), "", True, False)
        ' The unique index on CODCFGDOC means two configuration rows cannot share a code. If the
        ' index already exists, creating it fails and the statement is skipped under Resume Next.
        Sql("CREATE UNIQUE INDEX [I_CFGDOC] ON [CFGDOC]([CODCFGDOC])", "")


        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()


    End Sub

    ''' <summary>
    ''' Creates a first CFGDOC layout with X/Y pairs only, then adds DOCASDE, TIPASDE and NUMASDE to
    ''' ASDE. ASDE comes from Version_141_142, so that step must already have run.
    ''' </summary>
    Public Sub Version_143_144()
        Dim NewVersion As String
        Dim IntNewVer As Integer

        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
        Else
            On Error Resume Next
        End If


        ' Under Resume Next, this CREATE is skipped if CFGDOC already exists, leaving any existing
        ' layout in place. The next step drops and recreates the table regardless.
        Sql(Arregla_Sql("CREATE TABLE CFGDOC " & _
                        "( " & _
                            "CODCFGDOC DECIMAL, " & _
                            "SIGCFGDOC CHAR(65), " & _
                        "RZSXCFGDOC DECIMAL, " & _
                        "RZSYCFGDOC DECIMAL, " & _
                        "DIRXCFGDOC DECIMAL, " & _
                        "DIRYCFGDOC DECIMAL, " & _
                       "CPOXCFGDOC DECIMAL, " & _
                        "CPOYCFGDOC DECIMAL, " & _
                       "PROXCFGDOC DECIMAL, " & _
                        "PROYCFGDOC DECIMAL, " & _
                        "FECXCFGDOC DECIMAL, " & _
                        "FECYCFGDOC DECIMAL, " & _
                        "SREXCFGDOC DECIMAL, " & _
                        "SREYCFGDOC DECIMAL, " & _
                         "ARTXCFGDOC DECIMAL, " & _
                         "ARTYCFGDOC DECIMAL, " & _
                        "DESXCFGDOC DECIMAL, " & _
                        "DESYCFGDOC DECIMAL, " & _
                         "CANXCFGDOC DECIMAL, " & _
                         "CANYCFGDOC DECIMAL, " & _
                         "PREXCFGDOC DECIMAL, " & _
                         "PREYCFGDOC DECIMAL, " & _
                         "DT1XCFGDOC DECIMAL, " & _
                         "DT1YCFGDOC DECIMAL " & _
                        ") "), "", True, False)
        Sql("CREATE UNIQUE INDEX [I_CFGDOC] ON [CFGDOC]([CODCFGDOC])", "")

        ' These ALTERs target ASDE as created with the EMP/COD key in the previous step.
        Sql(Arregla_Sql("ALTER TABLE ASDE ADD DOCASDE CHAR(3)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE ASDE ADD TIPASDE CHAR(1)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE ASDE ADD NUMASDE DECIMAL"), "", True, False)

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds four character columns to OPE, of lengths 4, 4, 2 and 10.
    ''' </summary>
    Public Sub Version_142_143()
        Dim NewVersion As String
        Dim IntNewVer As Integer

        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
        Else
            On Error Resume Next
        End If

        ' Each ALTER is independent, so a failure on one column does not stop the others when
        ' errors are skipped.
        Sql(Arregla_Sql("ALTER TABLE OPE ADD ENTOPE CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD SUCOPE CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD DIGOPE CHAR(2)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE OPE ADD CCBOPE CHAR(10)"), "", True, False)


        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates ASDE and, except on SQL Server, the ASOC table it refers to by a 13-character code.
    ''' </summary>
    Public Sub Version_141_142()
        Dim NewVersion As String
        Dim IntNewVer As Integer

        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
        Else
            On Error Resume Next
        End If

        Sql(Arregla_Sql("CREATE TABLE ASDE " & _
                        "( " & _
                            "EMPASDE DECIMAL, " & _
                            "CODASDE DECIMAL, " & _
                            "FECASDE DATE, " & _
                            "ASOASDE CHAR(13), " & _
                            "BAIASDE DECIMAL, " & _
                            "PORASDE DECIMAL, " & _
                            "TRAASDE CHAR(1), " & _
                            "ESTASDE CHAR(1) " & _
                        ") "), "", True, False)

        ' ASDE rows are unique per EMPASDE and CODASDE pair, so the same code may repeat under
        ' different EMPASDE values.
        Sql("CREATE UNIQUE INDEX [I_ASDE] ON [ASDE]([EMPASDE],[CODASDE])", "")

        ' When SqlServer is True, ASOC is neither created nor indexed here. ASDE still gets its
        ' ASOASDE column either way.
        If SqlServer Then
        Else
            ' CODASOC is CHAR(13), the same width as ASOASDE in ASDE.
            Sql(Arregla_Sql("CREATE TABLE ASOC " & _
                            "( " & _
                                "CODASOC CHAR(13), " & _
                                "NOMASOC CHAR(35) " & _
                            ") "), "", True, False)
            Sql("CREATE UNIQUE INDEX [I_ASOC] ON [ASOC]([CODASOC])", "")
        End If

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Converts CES.OBSCES and VEI.MOTVEI to MEMO columns, then adds GRUDES to DES.
    ''' </summary>
    Public Sub Version_140_141()
        Dim NewVersion As String
        Dim IntNewVer As Integer
        ' Copiado is passed to Sql in the success position and tested after each copy. It is
        ' reused for both tables.
        Dim Copiado As Boolean

        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
        Else
            On Error Resume Next
        End If

        ' OBSCES is rebuilt as MEMO through a temporary column: add the temporary column, copy
        ' into it, drop the original, re-add it as MEMO, copy back, then drop the temporary
        ' column. Each statement relies on the one before it, so when the first copy fails the
        ' step stops there, the original column kept and the version still marked X.
        Sql(Arregla_Sql("ALTER TABLE CES ADD OBSXCES MEMO"), "", True, False)
        Sql((Arregla_Sql("UPDATE CES SET OBSXCES = OBSCES")), "", Copiado, False)
        If Not Copiado Then Exit Sub
        Sql((Arregla_Sql("ALTER TABLE CES DROP COLUMN OBSCES")), "", True, False)
        Sql((Arregla_Sql("ALTER TABLE CES ADD OBSCES MEMO")), "", True, False)
        Sql((Arregla_Sql("UPDATE CES SET OBSCES = OBSXCES")), "", True, False)
        Sql((Arregla_Sql("ALTER TABLE CES DROP COLUMN OBSXCES")), "", True, False)


        Sql(Arregla_Sql("ALTER TABLE VEI ADD MOTXVEI MEMO"), "", True, False)
        ' The same copy-through-temporary sequence is applied to VEI.MOTVEI, which Version_139_140
        ' created as CHAR(65).
        Sql((Arregla_Sql("UPDATE VEI SET MOTXVEI = MOTVEI")), "", Copiado, False)
        ' If this copy fails, the Sub exits with CES already converted but VEI and DES untouched.
        ' MiVersion and VERSION keep their old values, and the X marker stays in VERSION.
        If Not Copiado Then Exit Sub
        Sql((Arregla_Sql("ALTER TABLE VEI DROP COLUMN MOTVEI")), "", True, False)
        Sql((Arregla_Sql("ALTER TABLE VEI ADD MOTVEI MEMO")), "", True, False)
        Sql((Arregla_Sql("UPDATE VEI SET MOTVEI = MOTXVEI")), "", True, False)
        Sql((Arregla_Sql("ALTER TABLE VEI DROP COLUMN MOTXVEI")), "", True, False)

        ' GRUDES is reached only when both copies reported success.
        Sql(Arregla_Sql("ALTER TABLE DES ADD GRUDES CHAR(10)"), "", True, False)


        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates VEI, keyed uniquely on the 12-character MATVEI. A later step relies on VEI existing
    ''' with a CHAR(65) MOTVEI column.
    ''' </summary>
    Public Sub Version_139_140()
        Dim NewVersion As String
        Dim IntNewVer As Integer

        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
        Else
            On Error Resume Next
        End If

        ' Dates are DATE columns, while KPRVEI and CLIVEI are DECIMAL. CLIVEI holds a number
        ' rather than a character code.
        Sql(Arregla_Sql("CREATE TABLE VEI " & _
                        "( " & _
                            "MATVEI CHAR(12), " & _
                            "CLIVEI DECIMAL, " & _
                            "MODVEI CHAR(35), " & _
                            "CHAVEI CHAR(25), " & _
                            "MTRVEI CHAR(25), " & _
                            "FMAVEI DATE, " & _
                            "FITVEI DATE, " & _
                            "COLVEI CHAR(25), " & _
                            "FURVEI DATE, " & _
                            "GASVEI CHAR(25), " & _
                            "FPRVEI DATE, " & _
                            "KPRVEI DECIMAL, " & _
                            "MOTVEI CHAR(65) " & _
                        ") "), "", True, False)
        ' If the index already exists, this statement fails, which is skipped under Resume Next,
        ' so a rerun is tolerated.
        Sql("CREATE UNIQUE INDEX [I_VEI] ON [VEI]([MATVEI])", "")

        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Rebuilds FAS and creates DCO, CHO and DHO. It also adds a 4-character CCO column and FAS
    ''' column to eight detail tables and removes the RESOLUCION row from PAR.
    ''' </summary>
    Public Sub Version_138_139()
        Dim NewVersion As String
        Dim IntNewVer As Integer

        IntNewVer = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(IntNewVer, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then
        Else
            On Error Resume Next
        End If

        ' Dropping FAS first ensures the table ends with exactly the two columns below. Any rows
        ' FAS held before are lost.
        Sql("DROP TABLE FAS", "")
        Sql(Arregla_Sql("CREATE TABLE FAS " & _
                        "( " & _
                            "CODFAS CHAR(4), " & _
                            "DESFAS CHAR(35) " & _
                        ") "), "", True, False)
        Sql("CREATE UNIQUE INDEX [I_FAS] ON [FAS]([CODFAS])", "")

        ' DCO lines are keyed by CCODCO plus LINDCO, and FASDCO uses the same CHAR(4) width as
        ' CODFAS.
        Sql(Arregla_Sql("CREATE TABLE DCO " & _
                        "( " & _
                            "CCODCO CHAR(4), " & _
                            "LINDCO DECIMAL, " & _
                            "FASDCO CHAR(4), " & _
                            "TXTDCO CHAR(35), " & _
                            "CPRDCO DECIMAL, " & _
                            "PPRRDCO DECIMAL, " & _
                            "TPRDCO DECIMAL, " & _
                            "CRRDCO DECIMAL, " & _
                            "PRRRDCO DECIMAL, " & _
                            "TRRDCO DECIMAL, " & _
                            "CFRDCO DECIMAL, " & _
                            "PFRRDCO DECIMAL, " & _
                            "TFRDCO DECIMAL " & _
                        ") "), "", True, False)
        Sql("CREATE UNIQUE INDEX [I_DCO] ON [DCO]([CCODCO],[LINDCO])", "")

        ' The Cco columns are added to the four tables ending in C and the four ending in P. Each
        ' ALTER stands alone, so one missing table does not prevent the others under Resume Next.
        Sql(Arregla_Sql("ALTER TABLE DRC ADD CcoDrc CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DPC ADD CcoDpc CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DAC ADD CcoDac CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DFC ADD CcoDfc CHAR(4)"), "", True, False)

        Sql(Arregla_Sql("ALTER TABLE DRP ADD CcoDrp CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DPP ADD CcoDpp CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DAP ADD CcoDap CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DFP ADD CcoDfp CHAR(4)"), "", True, False)

        ' The Fas columns go to the same eight tables, again CHAR(4) to match CODFAS.
        Sql(Arregla_Sql("ALTER TABLE DRC ADD FasDrc CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DPC ADD FasDpc CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DAC ADD FasDac CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DFC ADD FasDfc CHAR(4)"), "", True, False)

        Sql(Arregla_Sql("ALTER TABLE DRP ADD FasDrp CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DPP ADD FasDpp CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DAP ADD FasDap CHAR(4)"), "", True, False)
        Sql(Arregla_Sql("ALTER TABLE DFP ADD FasDfp CHAR(4)"), "", True, False)

        ' Deletes only the PAR row whose CODPAR is RESOLUCION. If no such row exists, nothing is
        ' changed.
        Sql("DELETE FROM PAR WHERE CODPAR = 'RESOLUCION'", "")

        ' CHO is keyed by NUMCHO alone, and DHO below refers to it through CHODHO.
        Sql(Arregla_Sql("CREATE TABLE CHO " & _
                        "( " & _
                            "NUMCHO DECIMAL, " & _
                            "OPECHO DECIMAL, " & _
                            "PERCHO CHAR(15), " & _
                            "ANOCHO DECIMAL, " & _
                            "TXTCHO CHAR(65) " & _
                        ") "), "", True, False)
        Sql("CREATE UNIQUE INDEX [I_CHO] ON [CHO]([NUMCHO])", "")

        ' DHO detail rows carry their own CCO and FAS codes in the same CHAR(4) width used by the
        ' detail-table columns added above.
        Sql(Arregla_Sql("CREATE TABLE DHO " & _
                        "( " & _
                            "CHODHO DECIMAL, " & _
                            "LINDHO DECIMAL, " & _
                            "FECDHO DATE, " & _
                            "CPTDHO CHAR(30), " & _
                            "HINDHO DECIMAL, " & _
                            "HFIDHO DECIMAL, " & _
                            "HORDHO DECIMAL, " & _
                            "PREDHO DECIMAL, " & _
                            "CCODHO CHAR(4), " & _
                            "FASDHO CHAR(4) " & _
                        ") "), "", True, False)
        ' The unique index on CHODHO and LINDHO allows each CHO entry to hold many lines, with
        ' each line number appearing once per entry.
        Sql("CREATE UNIQUE INDEX [I_DHO] ON [DHO]([CHODHO],[LINDHO])", "")


        ' Only at this point does the in-memory version advance. An exit or raised error before
        ' this line leaves MiVersion at its old value.
        MiVersion = NewVersion
        Sql("UPDATE VERSION SET VER = '" & NewVersion & "'", "")
        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

End Class
