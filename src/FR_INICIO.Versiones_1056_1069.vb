' Runs the database schema upgrade steps, one method per version step, while the startup form
' shows progress. Every method follows the same sequence. It derives the next version string from
' MiVersion, marks the VERSION table with an X-prefixed copy of the old version, and updates the
' status label. It then applies its statements through Datos.Sql and finally writes the new
' version to both MiVersion and VERSION. Because each step reads MiVersion rather than a fixed
' number, the methods must run in ascending order, each after the previous one has advanced
' MiVersion. When Iniciando7 is true, a failing statement, such as adding a column that already
' exists, is skipped and the step still records its new version.
Imports System.Data.SqlClient
Imports Meltavia.Comun_Publico
Imports Meltavia.Version8

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds UNICAJDF5 to DF5 as a nullable DECIMAL on every engine, then advances the version by
    ''' one. The target comes from MiVersion, not from the method name, so calling this while
    ''' MiVersion is "AB1060" would apply the DF5 change but record "AB1061".
    ''' </summary>
    Public Sub Version_1068_1069()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        ' The first two characters of MiVersion are kept, and characters 3 to 6 are replaced by
        ' their numeric value plus one, padded to four digits. For example, "AB1068" gives vConta
        ' 1068 + 1 = 1069 and Version "AB1069". Val reads digits only up to the first non-numeric
        ' character, so a suffix with no leading digits counts as 0 and yields the prefix followed
        ' by "0001".
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        ' From the preceding UPDATE until the final one, VERSION holds the X-prefixed old value,
        ' so a step that stops in between leaves that marked value in the table. The log line is
        ' written before any schema change.
        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        ' The label text and wait cursor are set, and DoEvents is called, before the SQL runs so
        ' the form repaints while its thread is blocked in the ALTER statements.
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Failing statements are skipped only when Iniciando7 is set. Otherwise the first SQL
        ' error raises out of the method, leaving MiVersion unchanged and VERSION holding the
        ' X-marked value. The handler is enabled after the marking and UI steps, so errors in
        ' those are never skipped.
        If Iniciando7 Then On Error Resume Next

        ' The statement gives no default, so existing DF5 rows hold NULL in the new column.
        Datos.Sql(Arregla_Sql("ALTER TABLE DF5 ADD UNICAJDF5 DECIMAL"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        ' MiVersion was advanced just before this write so the next step method starts from this
        ' version. This UPDATE replaces the X-marked value in VERSION.
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds CANFINDF1 and PESFINDF1 to DF1, with a definition that depends on the engine, and adds
    ''' FMODCLN to CLN.
    ''' </summary>
    Public Sub Version_1067_1068()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' On SQL Server the DF1 columns are NOT NULL with default 0, which fills existing rows
        ' with 0. On other engines they are added nullable, so pre-existing rows hold NULL there.
        If SqlServer Then
            Datos.Sql(Arregla_Sql("ALTER TABLE DF1 ADD CANFINDF1 DECIMAL NOT NULL DEFAULT 0"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE DF1 ADD PESFINDF1 DECIMAL NOT NULL DEFAULT 0"), "", False, True)
        Else
            Datos.Sql(Arregla_Sql("ALTER TABLE DF1 ADD CANFINDF1 DECIMAL"), "", False, True)
            Datos.Sql(Arregla_Sql("ALTER TABLE DF1 ADD PESFINDF1 DECIMAL"), "", False, True)
        End If

        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE CLN ADD FMODCLN DATETIME"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds CENTPRO to PRO as VARCHAR(20) and sets the existing DIP.CENTDIP column to that same
    ''' type.
    ''' </summary>
    Public Sub Version_1066_1067()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD CENTPRO VARCHAR(20)"), "", False, True)
        ' Unlike the ADD statements, ALTER COLUMN changes an existing column, so it fails if
        ' CENTDIP is absent. With Iniciando7 set, that failure is skipped and the version still
        ' advances.
        Datos.Sql(Arregla_Sql("ALTER TABLE DIP ALTER COLUMN CENTDIP VARCHAR(20)"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds four nullable columns to ALM: two VARCHAR(3), one CHAR(1) and one INTEGER.
    ''' </summary>
    Public Sub Version_1065_1066()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE ALM ADD FICORIALM VARCHAR(3)"), "", False, True)
        ' Each ADD is a separate call, so under Iniciando7 one column failing does not prevent the
        ' remaining ones from being added.
        Datos.Sql(Arregla_Sql("ALTER TABLE ALM ADD DOCORIALM VARCHAR(3)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE ALM ADD TIPORIALM CHAR(1)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE ALM ADD NUMORIALM INTEGER"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds EANOPE to OPE as VARCHAR(13).
    ''' </summary>
    Public Sub Version_1064_1065()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD EANOPE VARCHAR(13)"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds ALMBASEPRO to PRO as INTEGER and sets the existing COND.PRVCOND column to VARCHAR(25).
    ''' </summary>
    Public Sub Version_1063_1064()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE PRO ADD ALMBASEPRO INTEGER"), "", False, True)
        ' Like the CENTDIP change in Version_1066_1067, this alters an existing column rather than
        ' adding one.
        Datos.Sql(Arregla_Sql("ALTER TABLE COND ALTER COLUMN PRVCOND VARCHAR(25)"), "", False, True)


        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds HINDF4 and HFIDF4 to DF4 as nullable DECIMAL columns, next to HORDF4, which
    ''' Version_1061_1062 adds.
    ''' </summary>
    Public Sub Version_1062_1063()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE DF4 ADD HINDF4 DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DF4 ADD HFIDF4 DECIMAL"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds HORDF4 to DF4 and an EFILA column to both DIE and CLG.
    ''' </summary>
    Public Sub Version_1061_1062()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE DF4 ADD HORDF4 DECIMAL"), "", False, True)
        ' These two columns are NOT NULL with default 'N' on every engine, with no SqlServer
        ' branch as in Version_1067_1068, so existing DIE and CLG rows receive 'N'.
        Datos.Sql(Arregla_Sql("ALTER TABLE DIE ADD EFILADIE CHAR(1) NOT NULL DEFAULT 'N' "), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CLG ADD EFILACLG CHAR(1) NOT NULL DEFAULT 'N' "), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Makes no schema change. It registers CAJFABDPC and CANFABDPC under the list key
    ''' "LIS.M-CPC.DPC" through Añade_Lista.
    ''' </summary>
    Public Sub Version_1060_1061()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ''''si hubiera actualización del fichero se haría aquí
        Añade_Lista("LIS.M-CPC.DPC", "CAJFABDPC", "Caj.Fabricar", "0")
        ' Both field names are DPC columns created by Version_1059_1060, so this step relies on
        ' that one having run first.
        Añade_Lista("LIS.M-CPC.DPC", "CANFABDPC", "Can.Fabricar", "0")

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds three nullable columns to CES and the DPC columns CANFABDPC and CAJFABDPC that
    ''' Version_1060_1061 later registers with Añade_Lista.
    ''' </summary>
    Public Sub Version_1059_1060()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ''''si hubiera actualización del fichero se haría aquí
        Datos.Sql(Arregla_Sql("ALTER TABLE CES ADD UNICAJCES DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CES ADD ENVACES CHAR(5)"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CES ADD PALCAMCES INTEGER"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DPC ADD CANFABDPC DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DPC ADD CAJFABDPC DECIMAL"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds 49 VARCHAR(15) columns to ARTCLR and, depending on an Empresa setting, calls Views.
    ''' </summary>
    Public Sub Version_1058_1059()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ''''si hubiera actualización del fichero se haría aquí
        Dim X As Short
        ' X runs from 51 to 99 inclusive, which is 49 iterations, and Format(X, "00") gives two
        ' digits for each, so the names run from C51ARTCLR to C99ARTCLR. For example, X = 51
        ' builds "ALTER TABLE ARTCLR ADD C51ARTCLR VARCHAR(15)". These statements go straight to
        ' Datos.Sql without Arregla_Sql.
        For X = 51 To 99
            Datos.Sql("ALTER TABLE ARTCLR ADD C" & Format(X, "00") & "ARTCLR VARCHAR(15)", "", False, True)
        Next X


        ' Views is called only when Empresa returns True for this key, and only after all 49 ADD
        ' statements have been issued.
        If Empresa("TYCLOYBE") Then Views()


        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds U51ARTCLR through U99ARTCLR to ARTCLR as VARCHAR(6), then adds NUMDACCFA to CFA.
    ''' </summary>
    Public Sub Version_1057_1058()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim P As Short

        For P = 51 To 99
            ' Uses the same numbering as the C columns of Version_1058_1059, so P = 99 produces
            ' U99ARTCLR. Without Iniciando7, the first failing ADD raises out of the loop and the
            ' later U columns are not attempted.
            Datos.Sql("ALTER TABLE ARTCLR ADD U" & Format(P, "00") & "ARTCLR VARCHAR(6)", "", False, True)
        Next P

        ' Unlike the loop statements, this one passes through Arregla_Sql before execution.
        Datos.Sql(Arregla_Sql("ALTER TABLE CFA ADD NUMDACCFA VARCHAR(10)"), "", False, True)

        'Cierra la actualización del sistema
        MiVersion = Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Only on SQL Server, adds a DATETIME column defaulting to CURRENT_TIMESTAMP to ART, CLI, DIE
    ''' and CLG. On other engines the step only advances the version.
    ''' </summary>
    Public Sub Version_1056_1057()

        Dim vConta As Integer

        'Aumenta version
        vConta = Val(Mid(MiVersion, 3, 4)) + 1
        Dim Version As String = Mid(MiVersion, 1, 2) & Format(vConta, "0000")

        'Marca versión anterior
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & Version & " " & Datos.Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        'fechas
        If SqlServer Then
            ' NOT NULL with a CURRENT_TIMESTAMP default makes SQL Server fill existing rows with
            ' the time of the ALTER. ART, CLI and DIE are skipped when Se_Sustituye_Tabla returns
            ' True for them, but CLG has no such check. None of these statements pass through
            ' Arregla_Sql.
            If Not Se_Sustituye_Tabla("ART") Then Datos.Sql("ALTER TABLE ART ADD FMODART DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP", "", False, True)
            If Not Se_Sustituye_Tabla("CLI") Then Datos.Sql("ALTER TABLE CLI ADD FMODCLI DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP", "", False, True)
            If Not Se_Sustituye_Tabla("DIE") Then Datos.Sql("ALTER TABLE DIE ADD FMODDIE DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP", "", False, True)
            Datos.Sql("ALTER TABLE CLG ADD FMODCLG DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP", "", False, True)
        End If

        'Cierra la actualización del sistema
        MiVersion = Version
        ' This write runs on every engine, so a database that is not SQL Server still moves to the
        ' new version with no schema change.
        Datos.Sql("UPDATE VERSION SET VER = '" & Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Version & " actualizada"
        Application.DoEvents()

    End Sub

End Class
