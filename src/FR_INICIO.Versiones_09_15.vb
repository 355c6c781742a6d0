' Upgrades the stored database schema and seed data one step at a time, with each Version_ method
' moving the version number forward by one. Each step computes the next number from the shared
' MiVersion and writes the old number, with an X prefix, into the VERSION table. It then logs and
' shows progress, runs its own schema or data statements, and finally stores the new number in
' both MiVersion and VERSION. Because each step reads MiVersion and leaves it advanced, steps
' called in a row chain, each starting from the number the previous one left. Some statements run
' only when Empresa("LAVAN") is true.
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports Meltavia.Comun_Publico
Imports Gma.QrCodeNet.Encoding
Imports SigPlusNET
Imports Newtonsoft.Json
Imports Meltavia.Datos

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form
#Region "Variables"
#End Region
#Region "Funciones Varias"
    ''' <summary>
    ''' Creates five configuration tables (CFGTRA, CFGTAR, CFGLIS, CFGRAM, CFGPRE) and seeds CFGRAM
    ''' with one row per file code for user ADMIN.
    ''' </summary>
    Sub Version_14_15()
        Dim nv As String
        Dim subversion As Integer
        Dim sSql As String
        ' Characters 3 to 5 of MiVersion are read as a number and raised by one, and the first two
        ' characters are kept. For example, "14020" gives "14" and 20+1=21, so nv is "14021". Val
        ' of non-numeric text is 0, so a malformed suffix yields "001".
        subversion = Val(Mid(MiVersion, 3, 3)) + 1
        nv = Mid(MiVersion, 1, 2) & Format(subversion, "000")
        ' The old number is stored with an X prefix before any change runs. While the statements
        ' below execute, or if they stop partway, VERSION holds this X form rather than either
        ' plain number.
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql)
        Depura("Actualizando versión " & MiVersion & " a " & nv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label text and the wait cursor repaint before the long run of
        ' statements keeps the UI thread busy.
        Application.DoEvents()

        ' The single-line If turns on Resume Next only when Iniciando7 is true. A failing
        ' statement, such as creating a table or column that already exists, is then skipped and
        ' the next one runs. Otherwise this method does not suppress errors raised below.
        If Iniciando7 Then On Error Resume Next
        ' Each table is created empty and then given one column per ALTER TABLE, so a rerun under
        ' Resume Next can still add columns missing from an older copy of the table.
        Sql("CREATE TABLE CFGTRA")
        Sql("ALTER TABLE CFGTRA ADD CODCFGTRA CHAR(15)")
        Sql("ALTER TABLE CFGTRA ADD DESCFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD EN1CFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD EN2CFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD EN3CFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD SA1CFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD SA2CFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD SA3CFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD NCACFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD AAGCFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD ADGCFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD GRACFGTRA CHAR(1)")
        ' The unique index on CODCFGTRA makes the database reject a second row with the same code.
        Sql("CREATE UNIQUE INDEX [I_CFGTRA] ON [CFGTRA]([CODCFGTRA])")

        Sql("CREATE TABLE CFGTAR")
        Sql("ALTER TABLE CFGTAR ADD USUCFGTAR CHAR(10)")
        Sql("ALTER TABLE CFGTAR ADD NOMCFGTAR CHAR(35)")
        Sql("ALTER TABLE CFGTAR ADD ACCCFGTAR MEMO")
        Sql("ALTER TABLE CFGTAR ADD SEMCFGTAR CHAR(1)")
        Sql("ALTER TABLE CFGTAR ADD FEICFGTAR DATE")
        Sql("ALTER TABLE CFGTAR ADD FEFCFGTAR DATE")
        Sql("ALTER TABLE CFGTAR ADD CONCFGTAR DECIMAL")
        Sql("ALTER TABLE CFGTAR ADD DIACFGTAR INTEGER")
        Sql("ALTER TABLE CFGTAR ADD FULCFGTAR DATE")
        Sql("ALTER TABLE CFGTAR ADD HULCFGTAR DECIMAL")
        Sql("ALTER TABLE CFGTAR ADD HINCFGTAR DECIMAL")
        Sql("ALTER TABLE CFGTAR ADD HFICFGTAR DECIMAL")
        Sql("ALTER TABLE CFGTAR ADD CADCFGTAR DECIMAL")
        Sql("ALTER TABLE CFGTAR ADD ACTCFGTAR CHAR(1)")
        Sql("ALTER TABLE CFGTAR ADD PRGCFGTAR MEMO")
        ' Uniqueness is on the pair of user and name, so a name may repeat across users but not
        ' within one user.
        Sql("CREATE UNIQUE INDEX [I_CFGTAR] ON [CFGTAR]([USUCFGTAR],[NOMCFGTAR])")

        Sql("CREATE TABLE CFGLIS")
        Sql("ALTER TABLE CFGLIS ADD USUCFGLIS CHAR(10)")
        Sql("ALTER TABLE CFGLIS ADD NOMCFGLIS CHAR(35)")
        Sql("ALTER TABLE CFGLIS ADD DESCFGLIS CHAR(35)")
        Sql("ALTER TABLE CFGLIS ADD IMPCFGLIS CHAR(35)")
        Sql("ALTER TABLE CFGLIS ADD COPCFGLIS INTEGER")
        Sql("ALTER TABLE CFGLIS ADD POICFGLIS CHAR(1)")
        Sql("CREATE UNIQUE INDEX [I_CFGLIS] ON [CFGLIS]([USUCFGLIS],[NOMCFGLIS])")

        Sql("CREATE TABLE CFGRAM")
        Sql("ALTER TABLE CFGRAM ADD USUCFGRAM CHAR(10)")
        Sql("ALTER TABLE CFGRAM ADD FICCFGRAM CHAR(10)")
        Sql("ALTER TABLE CFGRAM ADD SELCFGRAM MEMO")
        Sql("ALTER TABLE CFGRAM ADD CONCFGRAM MEMO")
        Sql("ALTER TABLE CFGRAM ADD CARCFGRAM CHAR(1)")
        ' This index on user plus file code is created before the seed rows below, so inserting
        ' the same ADMIN pair again fails instead of duplicating it. Under Resume Next such a
        ' failure is skipped.
        Sql("CREATE UNIQUE INDEX [I_CFGRAM] ON [CFGRAM]([USUCFGRAM],[FICCFGRAM])")

        Dim Comun As String
        ' Shared column-list prefix for every seed row. In each row the third value is a
        ' pipe-separated field list or '*', and the fourth is a condition over those fields or a
        ' single space when there is none. The fifth value is S or N, and ART is the only row
        ' seeded with N.
        Comun = "INSERT INTO CFGRAM (USUCFGRAM, FICCFGRAM, SELCFGRAM, CONCFGRAM, CARCFGRAM) VALUES "
        Sql(Comun & "('ADMIN','AGE','CODAGE|NOMAGE',' ','S')")
        Sql(Comun & "('ADMIN','ALM','CODALM|NOMALM',' ','S')")
        Sql(Comun & "('ADMIN','ART','CODART|DESART|EANART|CO1ART|LINART|UPCART|UNCART|UNPART|UNMART|PROART|FAMART|DT1ART|PV1ART|PV2ART|PV3ART|PV4ART|LC1ART|LC2ART|LC3ART|LC4ART|LT1ART|LT2ART|LT3ART|LT4ART',' ','N')")
        Sql(Comun & "('ADMIN','BCO','CODBCO|NOMBCO',' ','S')")
        Sql(Comun & "('ADMIN','CAD','CODCAD|NOMCAD',' ','S')")
        Sql(Comun & "('ADMIN','CLA','*',' ','S')")
        Sql(Comun & "('ADMIN','CLF','FAMCLF|CLICLF|DT1CLF|DT2CLF|DT3CLF',' ','S')")
        Sql(Comun & "('ADMIN','CLI','*',' ','S')")
        ' The CLN row, like the PRM row below, carries a condition that keeps only rows where at
        ' least one of the listed amount or discount columns is non-zero.
        Sql(Comun & "('ADMIN','CLN','ARTCLN|CLICLN|DT1CLN|DT2CLN|DT3CLN|NETCLN|PRECLN|FEICLN|FEFCLN','NETCLN <> 0 OR DT1CLN <> 0 OR DT2CLN <> 0 OR DT3CLN <> 0','S')")
        Sql(Comun & "('ADMIN','CLR','*',' ','S')")
        Sql(Comun & "('ADMIN','CPO','*',' ','S')")
        Sql(Comun & "('ADMIN','CPT','*',' ','S')")
        Sql(Comun & "('ADMIN','DEL','*',' ','S')")
        Sql(Comun & "('ADMIN','ENT','*',' ','S')")
        Sql(Comun & "('ADMIN','ENV','*',' ','S')")
        Sql(Comun & "('ADMIN','FA1','*',' ','S')")
        Sql(Comun & "('ADMIN','FA2','*',' ','S')")
        Sql(Comun & "('ADMIN','FA3','*',' ','S')")
        Sql(Comun & "('ADMIN','FA4','*',' ','S')")
        Sql(Comun & "('ADMIN','FA5','*',' ','S')")
        Sql(Comun & "('ADMIN','FA6','*',' ','S')")
        Sql(Comun & "('ADMIN','FAM','*',' ','S')")
        Sql(Comun & "('ADMIN','FPA','*',' ','S')")
        Sql(Comun & "('ADMIN','MAE','CLVMAE|NOMMAE|CIFMAE',' ','S')")
        Sql(Comun & "('ADMIN','MON','*',' ','S')")
        Sql(Comun & "('ADMIN','OPE','*',' ','S')")
        Sql(Comun & "('ADMIN','PAL','*',' ','S')")
        Sql(Comun & "('ADMIN','PCL','*',' ','S')")
        Sql(Comun & "('ADMIN','PPL','*',' ','S')")
        Sql(Comun & "('ADMIN','PRF','FAMPRF|PROPRF|DT1PRF|DT2PRF|DT3PRF',' ','S')")
        Sql(Comun & "('ADMIN','PRM','ARTPRM|PROPRM|DT1PRM|DT2PRM|DT3PRM|NETPRM|PREPRM|FEIPRM|FEFPRM','PREPRM <> 0 OR NETPRM <> 0 OR DT1PRM <> 0 OR DT2PRM <> 0 OR DT3PRM <> 0','S')")
        Sql(Comun & "('ADMIN','PRO','*',' ','S')")
        Sql(Comun & "('ADMIN','RUT','*',' ','S')")
        Sql(Comun & "('ADMIN','SEC','*',' ','S')")
        Sql(Comun & "('ADMIN','SUB','*',' ','S')")
        Sql(Comun & "('ADMIN','SUC','*',' ','S')")
        Sql(Comun & "('ADMIN','TAL','*',' ','S')")
        Sql(Comun & "('ADMIN','USU','*',' ','S')")
        Sql(Comun & "('ADMIN','ZON','*',' ','S')")

        ' CFGPRE stores one MEMO value per user and key, and its unique index allows one value for
        ' each pair.
        Sql("CREATE TABLE CFGPRE")
        Sql("ALTER TABLE CFGPRE ADD USUCFGPRE CHAR(8)")
        Sql("ALTER TABLE CFGPRE ADD CLACFGPRE CHAR(35)")
        Sql("ALTER TABLE CFGPRE ADD VALCFGPRE MEMO")
        Sql("CREATE UNIQUE INDEX [I_CFGPRE] ON [CFGPRE]([USUCFGPRE],[CLACFGPRE])")


        ' MiVersion is updated before the final write, so a following step computes its number
        ' from nv. The plain nv then replaces the X-prefixed value in VERSION.
        MiVersion = nv
        sSql = "UPDATE VERSION SET VER = '" & nv & "'"
        Sql(sSql)
        Abriendo.Text = "Nueva versión " & nv & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds column ACUCLN to table CLN only where Empresa("LAVAN") is true. Everywhere else this
    ''' step just advances the version number.
    ''' </summary>
    Sub Version_13_14()
        Dim nv As String
        Dim subversion As Integer
        Dim sSql As String
        subversion = Val(Mid(MiVersion, 3, 3)) + 1
        nv = Mid(MiVersion, 1, 2) & Format(subversion, "000")
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql)
        Depura("Actualizando versión " & MiVersion & " a " & nv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Same Resume Next rule as the other steps: it applies only while Iniciando7 is true.
        If Iniciando7 Then On Error Resume Next
        If Empresa("LAVAN") Then
            Sql("ALTER TABLE CLN ADD ACUCLN DOUBLE")
        End If
        MiVersion = nv
        sSql = "UPDATE VERSION SET VER = '" & nv & "'"
        Sql(sSql)
        Abriendo.Text = "Nueva versión " & nv & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_12_13()
        Dim nv As String
        Dim subversion As Integer
        Dim sSql As String
        subversion = Val(Mid(MiVersion, 3, 3)) + 1
        nv = Mid(MiVersion, 1, 2) & Format(subversion, "000")
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql)
        Depura("Actualizando versión " & MiVersion & " a " & nv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' FAXTRA, which Version_11_12 adds to OPE, is dropped here and FAXOPE is added in its
        ' place. If FAXTRA is absent, the drop fails and is skipped only under Resume Next.
        Sql("ALTER TABLE OPE DROP COLUMN FAXTRA")
        Sql("ALTER TABLE OPE ADD FAXOPE CHAR(15)")
        MiVersion = nv
        sSql = "UPDATE VERSION SET VER = '" & nv & "'"
        Sql(sSql)
        Abriendo.Text = "Nueva versión " & nv & " actualizada"
        Application.DoEvents()
    End Sub



    Sub Version_11_12()
        Dim nv As String
        Dim subversion As Integer
        Dim sSql As String
        subversion = Val(Mid(MiVersion, 3, 3)) + 1
        nv = Mid(MiVersion, 1, 2) & Format(subversion, "000")
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql)
        Depura("Actualizando versión " & MiVersion & " a " & nv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next
        ' Adds a MEMO column AVIOPE and a 15-character column FAXTRA to table OPE.
        Sql("ALTER TABLE OPE ADD AVIOPE MEMO")
        Sql("ALTER TABLE OPE ADD FAXTRA CHAR(15)")
        MiVersion = nv
        sSql = "UPDATE VERSION SET VER = '" & nv & "'"
        Sql(sSql)
        Abriendo.Text = "Nueva versión " & nv & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_10_11()
        Dim nv As String
        Dim subversion As Integer
        Dim sSql As String
        subversion = Val(Mid(MiVersion, 3, 3)) + 1
        nv = Mid(MiVersion, 1, 2) & Format(subversion, "000")
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql)
        Depura("Actualizando versión " & MiVersion & " a " & nv & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nv & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' No statement runs between this switch and the final write, so this step changes only the
        ' stored version number.
        If Iniciando7 Then On Error Resume Next

        MiVersion = nv
        sSql = "UPDATE VERSION SET VER = '" & nv & "'"
        Sql(sSql)
        Abriendo.Text = "Nueva versión " & nv & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Unlike the later steps, this one passes extra arguments to Sql and sets neither a wait
    ''' cursor nor progress text before its work. It also has no Resume Next switch.
    ''' </summary>
    Sub Version_09_10()
        Dim nv As String
        Dim subversion As Integer
        Dim sSql As String
        subversion = Val(Mid(MiVersion, 3, 3)) + 1
        ' With two String operands, + joins them exactly as & does in the other steps, so nv is
        ' built the same way.
        nv = Mid(MiVersion, 1, 2) + Format(subversion, "000")
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & nv & " " & Datos_Catalogo_Usuario(), False)
        If Empresa("LAVAN") Then
            ' Registers parameter LAVAFECMIN with an initial date value and a description, only
            ' when Empresa("LAVAN") is true.
            Nuevo_Par("LAVAFECMIN", "01/01/1990", "Última fecha cálculo mínimo", True)
        End If
        MiVersion = nv
        sSql = "UPDATE VERSION SET VER = '" & nv & "'"
        Sql(sSql, "", False, True)
        Abriendo.Text = "Nueva versión " & nv & " actualizada"
        Application.DoEvents()
    End Sub
#End Region
#Region "Botones"
#End Region
End Class
