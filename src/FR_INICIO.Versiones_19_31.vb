Imports System.Data.SqlClient

Imports Meltavia.Comun_Publico
Imports Meltavia.Datos

Imports [Select].Pdf ' SELECT PDF
Imports Microsoft.PointOfService
Imports Gma.QrCodeNet.Encoding ' QR
Imports Gma.QrCodeNet.Encoding.Windows.Render

Imports MimeKit
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Net.Pop3
Imports MailKit.Search
Imports MailKit.Net.Proxy
Imports System.Math

Imports Microsoft.Graph
Imports System.Linq.Expressions


Partial Public Class FR_INICIO

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' This step rebuilds CAL and SEM. Unlike the other steps, it ignores errors unconditionally.
    ''' It restores normal error handling before writing the new version, so only a failure of that
    ''' final write reaches the caller.
    ''' </summary>
    Public Sub Version_30_31()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer, o As String
        ' Characters 3 to 5 of MiVersion hold the step counter, and the first two are kept as they
        ' are. For example, "10030" gives DocZ 30 + 1 = 31 and nV "10031". A non-numeric counter
        ' gives Val 0, so nV ends in "001". A counter of 999 gives "1000", which makes a
        ' six-character version.
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        ' The stored version carries an X prefix until the step finishes. A step that stops part
        ' way therefore leaves the X-prefixed value in place instead of the new number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        On Error Resume Next ' error en actualización

        ' Tablas 
        Sql("DROP TABLE CAL")
        ' Dropping both tables discards any rows they held, and they are recreated empty just
        ' below. Because errors are ignored, a missing table does not stop the step.
        Sql("DROP TABLE SEM")

        ' Only " DATE" with its leading space is swapped for SMALLDATETIME on SQL Server. A column
        ' name that starts with DATE after a space would be rewritten too. SEM's create text has
        ' no DATE, so its Replace leaves it unchanged.
        o = "CREATE TABLE CAL ( FECCAL DATE , FIECAL CHAR(1) , SEMCAL INT , OBSCAL CHAR(50) ) "
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)
        ' One CAL row per FECCAL is allowed, so a second row with the same date is rejected.
        Sql("CREATE UNIQUE INDEX [I_CAL] ON [CAL]([FECCAL])")

        o = "CREATE TABLE SEM ( ANOSEM INT , SEMSEM INT , DIISEM INT , DIFSEM INT , OBSSEM CHAR(50) ) "
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)
        ' One SEM row per ANOSEM and SEMSEM pair is allowed.
        Sql("CREATE UNIQUE INDEX [I_SEM] ON [SEM]([ANOSEM],[SEMSEM])")

        Sql("ALTER TABLE CAL ADD DIACAL CHAR(1)")
        ' DIISEM and DIFSEM were just created as INT. They are dropped and added again as date
        ' columns. The drops must come first because the new columns reuse the same names, and any
        ' data in them is lost.
        Sql("ALTER TABLE SEM DROP COLUMN DIISEM ")
        Sql("ALTER TABLE SEM DROP COLUMN DIFSEM ")
        o = "ALTER TABLE SEM ADD DIISEM DATE"
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)
        o = "ALTER TABLE SEM ADD DIFSEM DATE"
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)

        ' From here on, errors are raised again. A failed version write reaches the caller after
        ' MiVersion has already been changed.
        On Error GoTo 0 ' error en actualización

        ' ------------------------------------------------------------

        MiVersion = nV
        ' Only this write replaces the X-prefixed value with the new number.
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        ' DoEvents lets the label repaint, since the upgrade updates the form directly from the
        ' startup code.
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Errors are ignored only when Iniciando7 is set. Otherwise the first failing statement ends
    ''' the step, and the X-prefixed version stays stored.
    ''' </summary>
    Public Sub Version_29_30()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        ' The wait cursor is set here and is not reset within this step.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' This statement sets a fixed value, so running the step again gives the same result.
        Sql("UPDATE CFGRAM SET CARCFGRAM = 'N' WHERE FICCFGRAM = 'PRM'")

        ' ------------------------------------------------------------

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_28_29()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        ' The target version is only computed further down, so the progress label shows it empty.
        nV = "" ' pte. de decidir

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        ' The X marker, the log entry and the version computation come after error handling is
        ' switched. With Iniciando7 set, a failure in them is ignored as well.
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Dim o As String

        o = "CREATE TABLE CMO ( DOCCMO CHAR(3), " & _
                          " TIPCMO CHAR(1), " & _
                          " NUMCMO DECIMAL,  " & _
                          " EMPCMO CHAR(10)," & _
                          " FECCMO DATE,    " & _
                          " CLICMO DECIMAL,  " & _
                          " NRECMO CHAR(20)," & _
                          " SRECMO CHAR(20)," & _
                          " OBSCMO CHAR(50)" & _
                " )"
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)
        ' One CMO row per DOCCMO, TIPCMO and NUMCMO is allowed. DMO rows are keyed by the same
        ' three columns plus LINDMO.
        Sql("CREATE UNIQUE INDEX [I_CMO] ON [CMO]([DOCCMO],[TIPCMO],[NUMCMO])")

        o = "CREATE TABLE DMO ( DOCDMO CHAR(3), " & _
                          " TIPDMO CHAR(1), " & _
                          " NUMDMO DECIMAL,  " & _
                          " LINDMO INT,     " & _
                          " CODDMO CHAR(15)," & _
                          " DESDMO CHAR(65)," & _
                          " CANDMO DECIMAL,  " & _
                          " AORDMO DECIMAL,  " & _
                          " ADEDMO DECIMAL  " & _
                 ") "
        ' DMO's create text has no DATE, so this Replace leaves it unchanged.
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)
        Sql("CREATE UNIQUE INDEX [I_DMO] ON [DMO]([DOCDMO],[TIPDMO],[NUMDMO],[LINDMO])")

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' This step changes no schema. It only advances the stored version.
    ''' </summary>
    Public Sub Version_27_28()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' This step creates CAL and SEM. Version_30_31 later drops and recreates both.
    ''' </summary>
    Public Sub Version_26_27()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer, o As String
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        o = "CREATE TABLE CAL ( FECCAL DATE , FIECAL CHAR(1) , SEMCAL INT , OBSCAL CHAR(50) ) "
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)
        Sql("CREATE UNIQUE INDEX [I_CAL] ON [CAL]([FECCAL])")

        o = "CREATE TABLE SEM ( ANOSEM INT , SEMSEM INT , DIISEM INT , DIFSEM INT , OBSSEM CHAR(50) ) "
        If SqlServer Then o = Replace(o, " DATE", " SMALLDATETIME")
        Sql(o)
        Sql("CREATE UNIQUE INDEX [I_SEM] ON [SEM]([ANOSEM],[SEMSEM])")

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_25_26()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' A rerun repeats this insert, and this step creates no key on PAR to reject it. With
        ' Iniciando7 set, a failure here does not stop the step. VALPAR is stored as the text '0'.
        Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('BRALETRO-AME','0','Última actualización a medida')")

        ' ------------------------------------------------------------

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_24_25()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' This statement sets a fixed value, so a rerun leaves the same result.
        Sql("UPDATE CFGRAM SET SELCFGRAM = '*' WHERE FICCFGRAM = 'BCO'")

        ' ------------------------------------------------------------

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_23_24()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        Sql("CREATE TABLE CFGGEN")
        ' CFGGEN is created without columns, and each column is added in its own statement. When
        ' errors are ignored, a column that already exists does not keep the rest from being
        ' added.
        Sql("ALTER TABLE CFGGEN ADD CODCFGGEN INTEGER")
        Sql("ALTER TABLE CFGGEN ADD ACTCFGGEN CHAR(1)")
        Sql("ALTER TABLE CFGGEN ADD USUCFGGEN CHAR(20)")
        Sql("ALTER TABLE CFGGEN ADD DNSCFGGEN CHAR(50)")
        Sql("ALTER TABLE CFGGEN ADD CATCFGGEN CHAR(50)")
        Sql("ALTER TABLE CFGGEN ADD PASCFGGEN CHAR(50)")
        Sql("ALTER TABLE CFGGEN ADD WORCFGGEN CHAR(50)")
        Sql("ALTER TABLE CFGGEN ADD DIRCFGGEN CHAR(100)")
        Sql("ALTER TABLE CFGGEN ADD OBSCFGGEN MEMO")
        ' The index goes last because it needs CODCFGGEN to exist.
        Sql("CREATE UNIQUE INDEX [I_CFGGEN] ON [CFGGEN]([CODCFGGEN])")

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_22_23()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        Sql("ALTER TABLE RE1 ADD AUTRE1 CHAR(1)")

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_21_22()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        Sql("ALTER TABLE RE1 ADD BDERE1 CHAR(12)")
        Sql("ALTER TABLE RE1 ADD NRERE1 LONG")
        Sql("ALTER TABLE RE1 ADD LINRE1 LONG")

        Sql("CREATE TABLE CRE")
        Sql("ALTER TABLE CRE ADD BDECRE CHAR(12)")
        Sql("ALTER TABLE CRE ADD NRECRE LONG")
        Sql("ALTER TABLE CRE ADD FECCRE DATE")
        ' One CRE row per BDECRE and NRECRE is allowed.
        Sql("CREATE UNIQUE INDEX [I_CRE] ON [CRE]([BDECRE],[NRECRE])")

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_20_21()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        Sql("ALTER TABLE CFGTRA ADD AORCFGTRA MEMO")
        Sql("ALTER TABLE CFGTRA ADD ADECFGTRA MEMO")

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub
    Public Sub Version_19_20()
        ' Tratamiento para la versión
        Dim nV As String, DocZ As Integer
        DocZ = Val(Mid(MiVersion, 3, 3)) + 1
        nV = Mid(MiVersion, 1, 2) & Format(DocZ, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & nV & " " & Datos_Catalogo_Usuario)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & nV & ". Espere..."
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        ' En la primera versión o cuando el equipo es nuevo
        ' Debido a la magnitud de la Base de Datos en ocasiones se ejecuta antes
        ' la actualización que la ejecución del programa infraestructura.
        ' Por ello si algo no existe no sale error. Se resolverá en la próxima
        ' versión de actualización.

        If Iniciando7 Then On Error Resume Next ' error en actualización

        ' ------------------------------------------------------------

        If Empresa("LAVAN") Then
            ' Only installations where Empresa("LAVAN") is true get AC1CLN. All others still
            ' advance the version, so this step never adds the column for them later.
            Sql("ALTER TABLE CLN ADD AC1CLN DOUBLE")
        End If

        ' ------------------------------------------------------------

        MiVersion = nV
        Sql("UPDATE VERSION SET VER = '" & nV & "'")

        Abriendo.Text = "Nueva versión " & nV & " actualizada"
        Application.DoEvents()

    End Sub

End Class
