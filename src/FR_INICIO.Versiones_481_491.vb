' Database upgrade steps for the FR_INICIO form, one method per step, each reading the shared
' MiVersion, deriving the next version from it and writing that back when done, so calling them in
' sequence chains the upgrades. Every step follows the same path. It marks the VERSION row with an
' X prefix, shows progress on the Abriendo label, and runs its table or data statements through
' Datos.Sql. It then stores the new version. Iniciando7 decides whether a failing statement ends
' in Salir_Error or is skipped. Several steps branch on SqlServer to send backend-specific SQL. No
' step checks that MiVersion holds the version it expects; each simply adds one.
Imports System.Math
Imports System.Data
Imports System.Data.Odbc
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the EMBCFC integer column to CFC.
    ''' </summary>
    Public Sub Version_490_491()
        Dim Ver_Nueva As String
        ' Characters 3 to 5 of MiVersion hold the counter. For "AB490", Mid gives "490", Val gives
        ' 490 and ValorVersion is 491. Format pads it back to three digits, and the next
        ' assignment rebuilds "AB491". A non-numeric part makes Val return 0, giving "001".
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        ' The current version is stored with an X prefix before any change. If the run stops
        ' before the final UPDATE, the row keeps this marked value instead of a plain version
        ' number.
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        ' This call runs before any On Error statement is active in the method, so an error here
        ' is not caught by Error1 and propagates to the caller.
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and wait cursor before the statements below
        ' block the UI thread.
        Application.DoEvents()

        ' Errors normally jump to Error1. When Iniciando7 is set, Resume Next replaces that
        ' handler, so a failing statement is skipped and the step still advances the version.
        ' Adding a column that already exists is one such failure.
        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Table changes go through Arregla_Sql before Datos.Sql. The version UPDATEs and several
        ' backend-specific statements are sent unchanged.
        Sql = "ALTER TABLE CFC ADD EMBCFC INTEGER"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        ' MiVersion is advanced before the write, so later steps compute from the new value even
        ' if this UPDATE fails while Resume Next is active.
        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        ' Reached only when Iniciando7 is false and a statement fails. GMensaje starts empty and
        ' is the variable handed to the first Datos.Sql call.
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub

    ''' <summary>
    ''' Same sequence as the previous step, adding the EMBCPC integer column to CPC.
    ''' </summary>
    Public Sub Version_489_490()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE CPC ADD EMBCPC INTEGER"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub

    ''' <summary>
    ''' Adds the EMBCAC integer column to CAC; otherwise identical to the steps above.
    ''' </summary>
    Public Sub Version_488_489()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE CAC ADD EMBCAC INTEGER"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub

    ''' <summary>
    ''' Makes no schema or data change. It still writes the X marker, shows the progress label and
    ''' advances the version by one.
    ''' </summary>
    Public Sub Version_487_488()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub

    ''' <summary>
    ''' Adds COSGOPE and HOROPE to OPE. On SQL Server only, it also rebuilds the VI_CHO_DHO view.
    ''' </summary>
    Public Sub Version_486_487()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE OPE ADD COSGOPE DECIMAL"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE OPE ADD HOROPE DECIMAL"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)
        If SqlServer Then
            Dim GVista As String = "VI_CHO_DHO"
            ' SYSOBJECTS rows with TYPE 'V' are views. Dropping the view first lets CREATE VIEW
            ' succeed when it already exists, so this step can be run again.
            Sql = "IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & GVista & "' AND TYPE = 'V') DROP VIEW " & GVista & " "
            Datos.Sql(Sql, "", False, True)
            ' The INNER JOIN pairs each CHO row with the DHO rows whose CHODHO equals its NUMCHO.
            ' CHO rows without any DHO row do not appear in the view.
            Sql = "CREATE VIEW " & GVista & " AS SELECT * FROM CHO INNER JOIN DHO ON CHO.NUMCHO = DHO.CHODHO "
            Datos.Sql(Sql, "", False, True)
        End If

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub
    ''' <summary>
    ''' Adds DCATC1 and HCATC1 to TC1 and gives both a value in every existing row.
    ''' </summary>
    Public Sub Version_485_486()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' On SQL Server the columns get defaults of -99999999 and 99999999 for rows inserted
        ' later. Other backends get plain columns with no default.
        If SqlServer Then
            'DCATC1  HCATC1 
            Sql = "ALTER TABLE TC1 ADD DCATC1 DECIMAL DEFAULT -99999999"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE TC1 ADD HCATC1 DECIMAL DEFAULT 99999999"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
        Else
            'DCATC1  HCATC1 
            Sql = "ALTER TABLE TC1 ADD DCATC1 DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
            Sql = "ALTER TABLE TC1 ADD HCATC1 DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql, "", False, True)
        End If
        ' Needed after both branches. On SQL Server, a nullable column added with a DEFAULT leaves
        ' existing rows NULL, and the other branch has no default at all. This sets every row to
        ' the span -99999999 to 99999999.
        Sql = "UPDATE TC1 SET DCATC1 = -99999999, HCATC1 = 99999999"
        Datos.Sql(Sql, "", False, True)

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub
    ''' <summary>
    ''' Like the 487 to 488 step, this only advances the version and changes no tables.
    ''' </summary>
    Public Sub Version_484_485()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub
    ''' <summary>
    ''' Fills missing CUECAR values in CAR from the matching CLI row's CUECLI.
    ''' </summary>
    Public Sub Version_483_484()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' Rows are matched on CAR.CLICAR = CLI.CODCLI. Only rows whose CUECAR is NULL, empty or
        ' all spaces are overwritten, since RTRIM reduces spaces to ''. A CAR row with its own
        ' value keeps it, and a CAR row with no matching CLI is untouched.
        Sql = "UPDATE CAR, CLI SET CUECAR = CUECLI  WHERE CAR.CLICAR = CLI.CODCLI AND ((CUECAR IS NULL) OR (RTRIM(CUECAR) = ''))"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub

    ''' <summary>
    ''' Adds AMOMAQ and HORMAQ to MAQ and redefines NOMMAQ as VARCHAR(35).
    ''' </summary>
    Public Sub Version_482_483()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        Sql = "ALTER TABLE MAQ ADD AMOMAQ DECIMAL"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ ADD HORMAQ DECIMAL"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)
        Sql = "ALTER TABLE MAQ ALTER COLUMN NOMMAQ VARCHAR(35)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub

    ''' <summary>
    ''' Replaces the text values of EMPOPE in OPE with integer codes that point into the new EXT
    ''' table. The order of the steps below matters.
    ''' </summary>
    Public Sub Version_481_482()
        Dim Ver_Nueva As String
        Dim ValorVersion As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        Dim Sql, GMensaje As String
        Dim Sql_No_Mensaje As Boolean
        Dim Es_Automatica As Boolean
        Ver_Nueva = Mid(MiVersion, 1, 2) + Format(ValorVersion, "000")

        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        GMensaje = ""
        Sql_No_Mensaje = False
        Es_Automatica = True
        Datos.Sql(Sql, GMensaje, Sql_No_Mensaje, Es_Automatica)

        Depura("Actualizando versión " & MiVersion & " a " & Ver_Nueva & " " & Datos_Catalogo_Usuario(), False)
        Me.Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Nueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        On Error GoTo Error1
        If Iniciando7 Then
            On Error Resume Next
        End If

        ' CODEXT is NOT NULL so that it can carry the key created next.
        Sql = "CREATE TABLE EXT ( CODEXT INT NOT NULL ,  NOMEXT VARCHAR(50) )  "
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)
        If SqlServer Then
            ' SQL Server gets a clustered primary key on CODEXT. Other backends get a unique index
            ' named I_EXT. Either way, duplicate codes are rejected.
            Sql = "ALTER TABLE [EXT] WITH NOCHECK ADD CONSTRAINT [I_EXT] PRIMARY KEY CLUSTERED ([CODEXT]) ON [PRIMARY]"
            Datos.Sql(Sql, "", False, True)
        Else
            Sql = "CREATE UNIQUE INDEX [I_EXT] ON [EXT]([CODEXT])"
            Datos.Sql(Sql, "", False, True)
        End If

        Dim Ds As DataSet
        If SqlServer Then
            ' NULL and blank EMPOPE values become '0' first. This keeps them out of the distinct
            ' list below, and they end up as 0 after the type change.
            Sql = "UPDATE OPE SET EMPOPE = '0' WHERE ISNULL(EMPOPE,'') = ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "SELECT DISTINCT ISNULL(EMPOPE,'0') FROM OPE WHERE ISNULL(EMPOPE,'0') <> '0'"
            Ds = Sel(Sql, "", "", False, False, "", "", False)
        Else
            Sql = "UPDATE OPE SET EMPOPE = '0' WHERE EMPOPE IS NULL OR EMPOPE = ''"
            Datos.Sql(Sql, "", False, True)
            Sql = "SELECT DISTINCT EMPOPE FROM OPE WHERE EMPOPE <> '0'"
            Ds = Sel(Sql, "", "", False, False, "", "", False)
        End If
        ' Codes are numbered from 1 in the order the distinct query returns rows, which has no
        ' ORDER BY. For example, values "Sur" then "Norte" become EXT rows 1 "Sur" and 2 "Norte".
        Dim Cod As Integer = 0
        For Each Dr As DataRow In Ds.Tables(0).Rows
            Cod += 1
            Dim Fila As DataRow = New_row("EXT")
            Fila.Item("CODEXT") = Cod
            ' Dr(0) reads by position, so it also works for the unnamed ISNULL column returned on
            ' SQL Server.
            Fila.Item("NOMEXT") = Dr(0)
            Graba("EXT", Fila, "A", "", False, "", "", "", "", "")
        Next
        ' A single UPDATE joined to EXT recodes every OPE row at once from its original text.
        Sql = "UPDATE OPE, EXT SET EMPOPE = CODEXT WHERE OPE.EMPOPE = EXT.NOMEXT"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)
        ' Runs last because the type change needs every EMPOPE to hold either '0' or a CODEXT
        ' digit string. Continuing the example, rows that held "Norte" now hold "2" and become 2.
        Sql = "ALTER TABLE OPE ALTER COLUMN EMPOPE INTEGER"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql, "", False, True)

        MiVersion = Ver_Nueva
        Sql = "UPDATE VERSION SET VER = '" & Ver_Nueva & "'"
        Datos.Sql(Sql, "", False, True)

        Me.Abriendo.Text = "Nueva versión " & Ver_Nueva & " actualizada"
        Application.DoEvents()
        Exit Sub
Error1:
        Salir_Error("Versión " & Ver_Nueva & " " & GMensaje & " " & Err.Description)
    End Sub
End Class
