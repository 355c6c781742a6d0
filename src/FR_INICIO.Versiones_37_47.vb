' Upgrades the database schema one version step per call, each public routine raising the stored
' version number by one. Every routine follows the same sequence. It derives the next version from
' the shared MiVersion string and writes the current version back to the VERSION table with an X
' prefix. It then logs and shows progress on the Abriendo label and runs its schema or data
' statements through Datos.Sql. Finally it sets MiVersion and the VERSION row to the new value.
' Because each routine starts from MiVersion as the previous one left it, calling them in sequence
' walks the version forward one number at a time.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports System.Drawing.Printing
Imports System.Drawing
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region " Código generado por el Diseñador de Windows Forms "


#End Region

    ''' <summary>
    ''' Moves the PV1 to PV4 and PCO decimal columns from OTR to OPE: five columns are dropped from
    ''' OTR and five are added to OPE. Nothing here copies the values held in the dropped columns
    ''' into the new ones.
    ''' </summary>
    Public Sub Version_46_47()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        ' Characters three to five of MiVersion plus one give the new number. For a stored value
        ' such as "01046", Val("046") + 1 = 47, which is formatted as "047" and joined to the
        ' first two characters to give "01047". The target comes from the current MiVersion, not
        ' from the routine's name, so running a routine twice advances the number twice.
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        ' While the scripts run, the VERSION row holds the old version with an X in front. If the
        ' routine stops before the final update, that marked value is what remains stored.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the new label text and wait cursor before the blocking
        ' SQL statements run.
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        ' Each DDL statement passes through Arregla_Sql before execution, and the result is what
        ' Datos.Sql runs.
        Rsp2 = Arregla_Sql("ALTER TABLE OTR DROP COLUMN PV1OTR")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OTR DROP COLUMN PV2OTR")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OTR DROP COLUMN PV3OTR")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OTR DROP COLUMN PV4OTR")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OTR DROP COLUMN PCOOTR")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OPE ADD PV1OPE DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OPE ADD PV2OPE DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OPE ADD PV3OPE DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OPE ADD PV4OPE DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE OPE ADD PCOOPE DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        ' MiVersion is updated before the table is written. A following routine therefore derives
        ' its step from the new value even within the same session.
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the PESARA and PEIARA decimal columns to ARA and fills them for existing rows.
    ''' </summary>
    Public Sub Version_45_46()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        Rsp2 = Arregla_Sql("ALTER TABLE ARA ADD PESARA DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE ARA ADD PEIARA DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        ' Existing ARA rows would otherwise hold NULL in the new columns, since the ALTERs give no
        ' default. This sets both to 0 for every row. This UPDATE is sent to Datos.Sql directly,
        ' without Arregla_Sql.
        Datos.Sql("UPDATE ARA SET PESARA = 0, PEIARA = 0", "", False, True)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds MAXARA and MINARA to ARA and PCODAP and ICODAP to DAP, all as decimals, then calls
    ''' Get_Par.
    ''' </summary>
    Public Sub Version_44_45()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        Rsp2 = Arregla_Sql("ALTER TABLE ARA ADD MAXARA DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE ARA ADD MINARA DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE DAP ADD PCODAP DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE DAP ADD ICODAP DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        ' Get_Par runs after all four columns have been added, so it sees the altered schema.
        Get_Par(False)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the CTR table and registers a matching CTR parameter in PAR.
    ''' </summary>
    Public Sub Version_43_44()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        ' CTR stores an 8-character user, a 25-character time text and a 250-character text per
        ' row.
        Rsp2 = Arregla_Sql("CREATE TABLE CTR ( USUCTR CHAR(8),  HORCTR CHAR(25),  TXTCTR CHAR(250) )  ")
        Datos.Sql(Rsp2, "", False, True)
        ' The new parameter starts with value 'N'. This INSERT has no existence check, so a second
        ' run of this routine adds another CTR row in PAR unless the insert fails on its own.
        Datos.Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('CTR','N','Control de operaciones de usuarios')", "", False, True)
        ' Get_Par is called only after the INSERT, so whatever it reads from PAR already includes
        ' the CTR row.
        Get_Par(False)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a PCO decimal column to both OTR and DPA. The OTR column is dropped again by
    ''' Version_46_47.
    ''' </summary>
    Public Sub Version_42_43()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        Rsp2 = Arregla_Sql("ALTER TABLE OTR ADD PCOOTR DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        Rsp2 = Arregla_Sql("ALTER TABLE DPA ADD PCODPA DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds TOTDES to DES and backfills it from existing values.
    ''' </summary>
    Public Sub Version_41_42()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        Rsp2 = Arregla_Sql("ALTER TABLE DES ADD TOTDES DECIMAL")
        Datos.Sql(Rsp2, "", False, True)
        ' TOTDES is filled as CANDES times IMPDES for every existing row: CANDES 3 and IMPDES 2.5
        ' give 7.5. Unlike Version_45_46, this UPDATE passes through Arregla_Sql.
        Rsp2 = Arregla_Sql("UPDATE DES SET TOTDES = CANDES * IMPDES")
        Datos.Sql(Rsp2, "", False, True)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the 15-character CESART column to ART.
    ''' </summary>
    Public Sub Version_40_41()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        Rsp2 = Arregla_Sql("ALTER TABLE ART ADD CESART CHAR(15)")
        Datos.Sql(Rsp2, "", False, True)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs no change scripts. It only advances the stored version, keeping the step sequence
    ''' unbroken.
    ''' </summary>
    Public Sub Version_39_40()
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the one-character VISCFGLIS column to CFGLIS and two link parameters to PAR.
    ''' </summary>
    Public Sub Version_38_39()
        Dim Rsp2 As String
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        Rsp2 = Arregla_Sql("ALTER TABLE CFGLIS ADD VISCFGLIS CHAR(1)")
        Datos.Sql(Rsp2, "", False, True)
        ' Both parameters are inserted with value 'S', so the behaviour they control starts
        ' enabled. As with the CTR parameter, nothing checks for an existing row first.
        Datos.Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('ENL-SRETXT','S','(ENLACE) Añade SRE en la línea informativa del documento origen')", "", False, True)
        Datos.Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('ENL-NRETXT','S','(ENLACE) Añade NRE en la línea informativa del documento origen')", "", False, True)
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Drops SEM and, only when Empresa("LAVAN") is true, adds three DOUBLE columns to CLN.
    ''' </summary>
    Public Sub Version_37_38()
        Dim Nueva_Version As String
        Dim Version_N As Integer
        'Nueva version
        Version_N = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Version_N, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        'SCRIPTS DE CAMBIOS
        If Iniciando7 Then On Error Resume Next
        ' Errors are ignored here whatever Iniciando7 holds. The DROP therefore succeeds or is
        ' skipped even when SEM does not exist, and any CLN column that already exists does not
        ' stop the routine.
        On Error Resume Next
        Datos.Sql("DROP TABLE SEM", "", False, True)
        If Empresa("LAVAN") Then
            ' These statements go to Datos.Sql directly, without Arregla_Sql, and use DOUBLE
            ' rather than the DECIMAL used in the other steps.
            Datos.Sql("ALTER TABLE CLN ADD STMCLN DOUBLE", "", False, True)
            Datos.Sql("ALTER TABLE CLN ADD STACLN DOUBLE", "", False, True)
            Datos.Sql("ALTER TABLE CLN ADD SMICLN DOUBLE", "", False, True)
        End If
        ' Normal error raising is restored before the version update, so a failure writing the new
        ' version is not silently skipped.
        On Error GoTo 0
        'CAMBIO VERSION 
        MiVersion = Nueva_Version
        Datos.Sql("UPDATE VERSION SET VER = '" & Nueva_Version & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva_Version & " actualizada"
        Application.DoEvents()
    End Sub

End Class
