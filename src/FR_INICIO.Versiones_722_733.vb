' Upgrades the database one version step per sub, and each sub follows the same sequence. It
' derives the next version string from MiVersion, writes the current version back to VERSION with
' an X in front, logs the step and shows it on the Abriendo label. It then optionally resumes past
' errors, applies the step's changes, and stores the new version in both MiVersion and VERSION.
' The changes are tables keyed by a primary key on SQL Server or a unique index elsewhere, added
' columns, and rewrites of CFGPRE setting values. Each sub computes its target from MiVersion
' rather than from its own name, so it records MiVersion plus one whenever it is called and must
' only be invoked while MiVersion holds the version it upgrades from.
Imports Meltavia.Comun_Publico
Imports Meltavia.Datos
Imports Meltavia.Rpt_Datos
Imports Meltavia.Rpt_Listados
Imports Meltavia.Rpt_Partes
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Meltavia.FR_REGCONa
Imports WinSCP
Imports Cynonia
Imports WinSCP.TransferEventArgs
Imports WinSCP.GetInfoException
Imports Meltavia.FR_FICHEROSFTP
Imports Braletro
Imports Meltavia.FC_MENU
Imports System.Data.SqlClient
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.PointOfService
Imports Meltavia.FR_H_GRUPOS_BDATOS

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Adds table CATANI, keyed on CODCATANI, and moves the stored version forward by one.
    ''' </summary>
    Sub Version_732_733()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        ' Characters 3 to 5 of MiVersion are read as a number and incremented. With a value such
        ' as "07732", Val("732") + 1 gives 733 and nueva_ver becomes "07" & "733" = "07733".
        ' Format pads to three digits, so "07009" becomes "07010". At 999 the result is "1000",
        ' which gives a six-character string, and a non-numeric slice makes Val return 0, so the
        ' target ends in "001".
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        ' At this point VERSION holds MiVersion with a leading X, and it keeps that until the
        ' final UPDATE. A run that stops midway therefore leaves a marked value instead of either
        ' the old or the new version.
        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        ' The label includes Glo_Catalogo so the message names the catalogue being upgraded.
        ' DoEvents lets the label and the wait cursor repaint before the blocking SQL starts. The
        ' cursor is not restored inside this sub.
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 true, every later failing statement in this sub is skipped, such as
        ' CREATE TABLE on a table that already exists, and the version still advances. With it
        ' false, an error that Sql lets escape ends the sub before the new version is written,
        ' which leaves the X-marked value in VERSION.
        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        ' Only the CREATE TABLE text passes through Arregla_Sql. The key statements below are sent
        ' as written, with bracketed names.
        z = "CREATE TABLE CATANI ( CODCATANI INTEGER NOT NULL, " _
        & " NOMCATANI CHAR(50) ) "
        Sql(Arregla_Sql(z), "", False, True)
        ' On SQL Server the key is a clustered primary key; any other engine gets a unique index
        ' with the same name. Either way a duplicate CODCATANI is rejected.
        If SqlServer = True Then
            Sql("ALTER TABLE [CATANI] WITH NOCHECK ADD CONSTRAINT [I_CATANI] PRIMARY KEY CLUSTERED ([CODCATANI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_CATANI] ON [CATANI]([CODCATANI])", "", False, True)
        End If
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        ' This runs only after the changes, so VERSION drops its X marker and matches MiVersion
        ' again, and the next step reads this value.
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds tables RAZANI and PAIANI, each with the same layout as CATANI: an integer code plus a
    ''' 50-character name.
    ''' </summary>
    Sub Version_731_732()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        ' Uses the same derivation as every step: the slice of characters 3 to 5 plus one,
        ' reattached to the first two characters.
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        ' The two tables are created independently, so under Resume Next a failure creating RAZANI
        ' does not stop PAIANI from being created.
        z = "CREATE TABLE RAZANI ( CODRAZANI INTEGER NOT NULL, " _
        & " NOMRAZANI CHAR(50) ) "
        Sql(Arregla_Sql(z), "", False, True)
        If SqlServer = True Then
            Sql("ALTER TABLE [RAZANI] WITH NOCHECK ADD CONSTRAINT [I_RAZANI] PRIMARY KEY CLUSTERED ([CODRAZANI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_RAZANI] ON [RAZANI]([CODRAZANI])", "", False, True)
        End If

        z = "CREATE TABLE PAIANI ( CODPAIANI INTEGER NOT NULL, " _
        & " NOMPAIANI CHAR(50) ) "
        Sql(Arregla_Sql(z), "", False, True)
        If SqlServer = True Then
            Sql("ALTER TABLE [PAIANI] WITH NOCHECK ADD CONSTRAINT [I_PAIANI] PRIMARY KEY CLUSTERED ([CODPAIANI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_PAIANI] ON [PAIANI]([CODPAIANI])", "", False, True)
        End If
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds CANACTDAP and PESACTDAP to DAP. These are column additions only, so running the step
    ''' against a DAP that already has them makes each ALTER fail.
    ''' </summary>
    Sub Version_730_731()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        ' Each column is added in its own statement. When errors are resumed, an existing first
        ' column then does not prevent the second from being added.
        z = "ALTER TABLE DAP ADD CANACTDAP DECIMAL"
        Sql(Arregla_Sql(z), "", False, True)

        z = "ALTER TABLE DAP ADD PESACTDAP DECIMAL"
        Sql(Arregla_Sql(z), "", False, True)
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates FANI, a wide table keyed on CODFANI.
    ''' </summary>
    Sub Version_729_730()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If


        ' CODFANI is the only NOT NULL column, as the primary key on SQL Server requires; every
        ' other column accepts nulls.
        z = "CREATE TABLE FANI ( " &
            "CODFANI INTEGER NOT NULL , " &
            " DESFANI VARCHAR(20) , " &
            " PNAFANI INTEGER , " &
            " PCRFANI INTEGER , " &
            " PSAFANI INTEGER , " &
            " PDEFANI INTEGER , " &
            " PPRFANI INTEGER , " &
            " RSISFANI VARCHAR(20) , " &
            " RSIDFANI VARCHAR(20) , " &
            " CATFANI INTEGER , " &
            " RAZFANI INTEGER , " &
            " FSAFANI DATE , " &
            " EDAFANI INTEGER , " &
            " SEXFANI CHAR(1) , " &
            " OBSFANI VARCHAR(25) , " &
            " FNAFANI DATE , " &
            " FDEFANI DATE , " &
            " LOTFANI VARCHAR(20) , " &
            " PESFANI DECIMAL )"

        Sql(Arregla_Sql(z), "", False, True)

        ' Uses the same engine split as the other tables: a clustered primary key on SQL Server
        ' and a unique index on CODFANI elsewhere.
        If SqlServer = True Then
            Sql("ALTER TABLE [FANI] WITH NOCHECK ADD CONSTRAINT [I_FANI] PRIMARY KEY CLUSTERED ([CODFANI]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_FANI] ON [FANI]([CODFANI])", "", False, True)
        End If
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds the single-character column EORFAUETI to FAUETI.
    ''' </summary>
    Sub Version_728_729()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        z = "ALTER TABLE FAUETI ADD EORFAUETI CHAR(1)"
        Sql(Arregla_Sql(z), "", False, True)
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates ETIP with a three-column key.
    ''' </summary>
    Sub Version_727_728()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        ' DOCETIP, TIPETIP and CDPETIP are declared NOT NULL because together they form the key
        ' below. A row is unique only by the combination, so two rows may share any one or two of
        ' these values.
        z = "CREATE TABLE ETIP ( DOCETIP CHAR(3) NOT NULL , " _
        & " TIPETIP CHAR(1) NOT NULL , " _
        & " CDPETIP INTEGER NOT NULL , " _
        & " PROETIP INTEGER , " _
        & " DESETIP VARCHAR(50) , " _
        & " XXXETIP INTEGER , " _
        & " DIRETIP VARCHAR(50) , " _
        & " POBETIP VARCHAR(35) , " _
        & " CPOETIP CHAR(8) , " _
        & " MERETIP VARCHAR(35) , " _
        & " PORETIP CHAR(1) , " _
        & " ESTETIP CHAR(2) , " _
        & " EMBETIP CHAR(1) , " _
        & " NBUETIP INTEGER , " _
        & " FMEETIP VARCHAR(35) , " _
        & " DIEETIP INTEGER , " _
        & " PESETIP DECIMAL , " _
        & " VOLETIP DECIMAL , " _
        & " PRVETIP VARCHAR(25) , " _
        & " FECETIP DATE , " _
        & " LT1ETIP VARCHAR(10) , " _
        & " LT2ETIP VARCHAR(10) , " _
        & " LT3ETIP VARCHAR(10) , " _
        & " LT4ETIP VARCHAR(10) , " _
        & " LT5ETIP VARCHAR(10) , " _
        & " PAIETIP VARCHAR(50) , " _
        & " MODETIP CHAR(1) )"
        Sql(Arregla_Sql(z), "", False, True)
        If SqlServer = True Then
            ' The key column order is DOCETIP, TIPETIP, CDPETIP on both engines, so queries that
            ' filter on the leading columns can use the index.
            Sql("ALTER TABLE [ETIP] WITH NOCHECK ADD CONSTRAINT [I_ETIP] PRIMARY KEY CLUSTERED ([DOCETIP],[TIPETIP],[CDPETIP]) ON [PRIMARY]", "", False, True)
        Else
            Sql("CREATE UNIQUE INDEX [I_ETIP] ON [ETIP]([DOCETIP],[TIPETIP],[CDPETIP])", "", False, True)
        End If
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Rewrites CFGPRE settings for the M-ART form instead of changing the schema, which is why it
    ''' declares no z and issues no DDL.
    ''' </summary>
    Sub Version_726_727()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        Dim Ds, Ds2 As DataSet
        Dim Rs As DataRow

        ' The LIKE pattern has no % or _, so it matches the key FRM.M-ART.SELFRM as a whole,
        ' subject to the column's collation.
        Ds = Sel("SELECT * FROM CFGPRE WHERE CLACFGPRE LIKE 'FRM.M-ART.SELFRM'", "", "", False, False, "", "", False)

        For Each Rs In Ds.Tables(0).Rows

            ' InStr returns 0 only when EXIST appears nowhere in the value. Rows already
            ' containing EXIST_N1, or any text with EXIST, are left untouched, so a second run
            ' does not append the entry twice.
            If InStr(Rs("VALCFGPRE"), "EXIST") = 0 Then
                ' Si no tiene EXIST_N1 lo metemos
                Rs("VALCFGPRE") = Quita_Parentesis(Cadena(Rs("VALCFGPRE")))
                Rs("VALCFGPRE") = Rs("VALCFGPRE") & "|(ENTART-SALART) AS EXIST_N1"
                Graba("CFGPRE", Rs, "S", "", False, "", "", "", "", "")


                ' Si tiene NSEFRM le quitamos la S ---------------------------------------------
                Ds2 = Sel("SELECT * FROM CFGPRE WHERE CLACFGPRE LIKE 'FRM.M-ART.NSEFRM'", "", "", False, False, "", "", False)
                ' Settings NSEFRM and TSEFRM for the same form each get one entry appended in the
                ' same pass: an empty entry here and 0 below. Only the first returned row is
                ' changed. When no row exists, nothing is appended for that setting. Because this
                ' runs once per SELFRM row lacking EXIST, two such rows would append twice.
                If Ds2.Tables(0).Rows.Count > 0 Then
                    Ds2.Tables(0).Rows(0)("VALCFGPRE") = Quita_Parentesis(Cadena(Ds2.Tables(0).Rows(0)("VALCFGPRE")))
                    Ds2.Tables(0).Rows(0)("VALCFGPRE") = Ds2.Tables(0).Rows(0)("VALCFGPRE") & "|"
                    Graba("CFGPRE", Ds2.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
                End If

                ' Si tiene TSEFRM lo ponemos a 0 ---------------------------------------------
                Ds2 = Sel("SELECT * FROM CFGPRE WHERE CLACFGPRE LIKE 'FRM.M-ART.TSEFRM'", "", "", False, False, "", "", False)
                ' Uses the same pattern as NSEFRM, but the appended entry is 0 instead of empty.
                If Ds2.Tables(0).Rows.Count > 0 Then
                    Ds2.Tables(0).Rows(0)("VALCFGPRE") = Quita_Parentesis(Cadena(Ds2.Tables(0).Rows(0)("VALCFGPRE")))
                    Ds2.Tables(0).Rows(0)("VALCFGPRE") = Ds2.Tables(0).Rows(0)("VALCFGPRE") & "|0"
                    Graba("CFGPRE", Ds2.Tables(0).Rows(0), "S", "", False, "", "", "", "", "")
                End If

            End If

        Next

        ' Unlike the table steps, this step advances the version even when no SELFRM row needed
        ' changes.
        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Changes a setting number inside CFGPRE values.
    ''' </summary>
    Sub Version_725_726()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        Dim Ds As DataSet
        Dim Rs As DataRow
        ' The surrounding % signs find the text anywhere in the value, and Replace then changes
        ' every occurrence in it. For example, "A;TABVISIBLE=11;B" becomes "A;TABVISIBLE=12;B".
        ' Because this is a plain substring replace, "TABVISIBLE=110" also becomes
        ' "TABVISIBLE=120".
        Ds = Sel("SELECT * FROM CFGPRE WHERE VALCFGPRE LIKE '%TABVISIBLE=11%'", "", "", False, False, "", "", False)
        For Each Rs In Ds.Tables(0).Rows
            Rs("VALCFGPRE") = Replace(Rs("VALCFGPRE"), "TABVISIBLE=11", "TABVISIBLE=12")
            ' Each changed row is saved separately through Graba.
            Graba("CFGPRE", Rs, "S", "", False, "", "", "", "", "")
        Next

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds TEL to ETIEAN; the 722-723 step adds RZS to the same table.
    ''' </summary>
    Sub Version_724_725()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        z = "ALTER TABLE ETIEAN ADD TEL VARCHAR(15)"
        Sql(Arregla_Sql(z), "", False, True)
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Tightens ART.SUBART on SQL Server only; on other engines this step just advances the
    ''' version.
    ''' </summary>
    Sub Version_723_724()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        If SqlServer = True Then
            ' NULLs are turned into empty strings first, because ALTER COLUMN ... NOT NULL fails
            ' while any row still holds NULL.
            z = "UPDATE ART SET SUBART = '' WHERE SUBART IS NULL"
            Sql(Arregla_Sql(z), "", False, True)
            z = "ALTER TABLE ART ALTER COLUMN SUBART VARCHAR(10) NOT NULL"
            Sql(Arregla_Sql(z), "", False, True)
            ' sp_bindefault binds the DEF_BLANCO default object to ART.SUBART. New rows that omit
            ' the column then take that default instead of violating NOT NULL.
            Sql("exec SP_BINDEFAULT DEF_BLANCO,'ART.SUBART'", "", False, True)
        End If
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds the 50-character column RZS to ETIEAN.
    ''' </summary>
    Sub Version_722_723()

        ' GRABAMOS VERSION 22.12.XX O 23.01.XX -----------------------------------

        Dim nueva_ver As String
        Dim Bruto As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nueva_ver = Mid(MiVersion, 1, 2) + Format(Bruto, "000")

        Dim z As String

        ' Sql accede en exclusiva al fichero UPDATE y luego cuando sale lo libera --------------------------------------------
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)


        Depura("Actualizando versión " + MiVersion + " a " + nueva_ver + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nueva_ver + ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        If (Iniciando7 = True) Then
            On Error Resume Next
        End If

        z = "ALTER TABLE ETIEAN ADD RZS VARCHAR(50)"
        Sql(Arregla_Sql(z), "", False, True)
        ' -------------------------------------------------------------------------

        MiVersion = nueva_ver
        Sql("UPDATE VERSION SET VER = '" + nueva_ver + "'", "", False, True)

        Abriendo.Text = "Nueva versión " + nueva_ver + " actualizada"

        Application.DoEvents()

    End Sub

End Class
