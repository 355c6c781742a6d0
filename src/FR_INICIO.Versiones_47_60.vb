' Each public method moves the database schema forward by exactly one version step, and all of
' them follow the same sequence. The method derives the target version from the shared MiVersion
' field. It writes an X-prefixed marker into the VERSION table and logs the step with Depura. It
' shows progress in the Abriendo label and runs its DDL through Datos.Sql, mostly after
' Arregla_Sql. Finally it advances MiVersion and stores the new version. Because each method
' computes its target from MiVersion rather than from its own name, they only line up with their
' schema changes when called in ascending order, one per current version.
Imports CrystalDecisions.CrystalReports.Engine
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.PointOfService
Imports [Select].Pdf
Imports MailKit
Imports System.Net.Sockets

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds the ETIART column to ART and fills it for every existing row, choosing the value by
    ''' company.
    ''' </summary>
    Public Sub Version_59_60()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        ' MiVersion is read as a two-character prefix followed by a three-digit number. For
        ' example, "10059" gives Mid = "059" and 59 + 1 = 60, so Ver_Act becomes "10" & "060" =
        ' "10060". If Val gets no digits it returns 0, giving 1. Format pads to at least three
        ' digits, while a result of 1000 or more keeps all four.
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        ' This marker is written before any DDL runs, so a run that stops partway leaves VERSION
        ' holding "X" plus the old version instead of either real version. Only the final update
        ' replaces it.
        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' When Iniciando7 is true, any error in the statements that follow is skipped and the
        ' method carries on to record the new version. When it is false, an error leaves the
        ' method with the X marker still stored.
        If Iniciando7 Then On Error Resume Next
        ' The column is added first, because the updates below fill it for existing rows.
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD ETIART CHAR(1)"), "", False, True)
        ' Every existing article gets an ETIART value: 'N' when Empresa("CALVALIA") is true, 'S'
        ' for any other company.
        If Empresa("CALVALIA") Then
            Datos.Sql(Arregla_Sql("UPDATE ART SET ETIART = 'N'"), "", False, True)
        Else
            Datos.Sql(Arregla_Sql("UPDATE ART SET ETIART = 'S'"), "", False, True)
        End If

        ' MiVersion must be advanced here, because the next upgrade method derives its own target
        ' from it.
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the DCP table with one text key column and six decimal columns, then adds its unique
    ''' index.
    ''' </summary>
    Public Sub Version_58_59()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("CREATE TABLE DCP ( ARTDCP CHAR(15), " &
 " CLIDCP DECIMAL, " &
 " DIEDCP DECIMAL, " &
 " NETDCP DECIMAL, " &
 " DT1DCP DECIMAL, " &
 " DT2DCP DECIMAL, " &
 " DT3DCP DECIMAL ) " &
" "), "", False, True)
        ' This index statement is sent without Arregla_Sql, so its bracketed syntax reaches the
        ' database unchanged. It rejects a second row with the same ARTDCP, CLIDCP and DIEDCP.
        Datos.Sql("CREATE UNIQUE INDEX [I_DCP] ON [DCP]([ARTDCP],[CLIDCP],[DIEDCP])", "", False, True)

        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Recreates IMPCFGLIS in CFGLIS as CHAR(100).
    ''' </summary>
    Public Sub Version_57_58()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Dropping the column discards its stored values, so after the ADD below every row starts
        ' with the column empty.
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGLIS DROP COLUMN IMPCFGLIS"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGLIS ADD IMPCFGLIS CHAR(100)"), "", False, True)
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds CANDPD and TOTDPD to DPD, a table that exists only once Version_54_55 has run, so these
    ''' two methods must run in that order.
    ''' </summary>
    Public Sub Version_56_57()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE DPD ADD CANDPD DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE DPD ADD TOTDPD DECIMAL"), "", False, True)
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the single decimal column GARART to ART.
    ''' </summary>
    Public Sub Version_55_56()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE ART ADD GARART DECIMAL"), "", False, True)
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds ARTOPE to OPE and creates the DPD table with its unique index.
    ''' </summary>
    Public Sub Version_54_55()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE OPE ADD ARTOPE CHAR(15)"), "", False, True)
        Datos.Sql(Arregla_Sql("CREATE TABLE DPD ( DOCDPD CHAR(3), " &
 " TIPDPD CHAR(1), " &
 " NUMDPD DECIMAL, " &
 " LINDPD DECIMAL, " &
 " OPEDPD DECIMAL, " &
 " ARTDPD CHAR(15), " &
 " IMPDPD DECIMAL ) " &
" "), "", False, True)
        ' The DPD key is document, type, number and line, so a second row with the same four
        ' values is rejected.
        Datos.Sql("CREATE UNIQUE INDEX [I_DPD] ON [DPD]([DOCDPD],[TIPDPD],[NUMDPD],[LINDPD])", "", False, True)

        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the decimal column TOICES to CES.
    ''' </summary>
    Public Sub Version_53_54()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE CES ADD TOICES DECIMAL"), "", False, True)
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Recreates four CFGTAR columns as DECIMAL.
    ''' </summary>
    Public Sub Version_52_53()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' All four columns are dropped before any is re-added, so their previous contents are
        ' lost. Every row gets the new DECIMAL columns with no carried-over value.
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR DROP COLUMN HULCFGTAR"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR DROP COLUMN HFICFGTAR"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR DROP COLUMN HINCFGTAR"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR DROP COLUMN CADCFGTAR"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR ADD HULCFGTAR DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR ADD HFICFGTAR DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR ADD HINCFGTAR DECIMAL"), "", False, True)
        Datos.Sql(Arregla_Sql("ALTER TABLE CFGTAR ADD CADCFGTAR DECIMAL"), "", False, True)
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds three lookup indexes, but only when the database is SQL Server.
    ''' </summary>
    Public Sub Version_51_52()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' On any other back end this method only advances the version number, so these indexes
        ' never exist there.
        If SqlServer Then
            Datos.Sql("CREATE INDEX [I_ART_EAN] ON [ART]([EANART])", "", False, True)
            Datos.Sql("CREATE INDEX [I_ART_CO1] ON [ART]([CO1ART])", "", False, True)
            Datos.Sql("CREATE INDEX [I_PRM_SRE] ON [PRM]([SREPRM])", "", False, True)
        End If
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds CODCTR to CTR, empties the table and makes CODCTR unique.
    ''' </summary>
    Public Sub Version_50_51()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE CTR ADD CODCTR DECIMAL"), "", False, True)
        ' Every existing row would share the new column's empty value, which could make the unique
        ' index below fail. Clearing CTR first removes those rows, and all their data with them.
        Datos.Sql("DELETE FROM CTR", "", False, True)
        Datos.Sql("CREATE UNIQUE INDEX [I_CTR] ON [CTR]([CODCTR])", "", False, True)

        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the one-character column ROCENV to ENV.
    ''' </summary>
    Public Sub Version_49_50()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        Datos.Sql(Arregla_Sql("ALTER TABLE ENV ADD ROCENV CHAR(1)"), "", False, True)
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the AFCR table and its unique index, but only for one company.
    ''' </summary>
    Public Sub Version_48_49()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' AFCR and its index are created only when Empresa("BELMELOR") is true. Every other
        ' database still moves to the new version without the table.
        If Empresa("BELMELOR") Then
            Datos.Sql(Arregla_Sql("CREATE TABLE AFCR ( DOCAFCR CHAR(3), " &
 " TIPAFCR CHAR(1), " &
 " NUMAFCR DECIMAL, " &
 " RZSAFCR CHAR(35), " &
 " CIFAFCR CHAR(15), " &
 " DIRAFCR CHAR(35), " &
 " POBAFCR CHAR(35), " &
 " PROAFCR CHAR(12), " &
 " CPOAFCR CHAR(5), " &
 " TELAFCR CHAR(12), " &
 " TEXAFCR CHAR(12) ) " &
" "), "", False, True)
            ' An AFCR row is unique by document, type and number.
            Datos.Sql("CREATE UNIQUE INDEX [I_AFCR] ON [AFCR]([DOCAFCR],[TIPAFCR],[NUMAFCR])", "", False, True)
        End If
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Rebuilds the RE1 unique index over six columns, but only on SQL Server.
    ''' </summary>
    Public Sub Version_47_48()
        Dim Ver_Act As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Ver_Act = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")

        Datos.Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Ver_Act & " " & Datos.Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Ver_Act & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' Errors are skipped here whatever Iniciando7 holds, so a missing index on DROP does
            ' not stop the CREATE that follows.
            On Error Resume Next
            Datos.Sql("DROP INDEX RE1.[I_RE1]", "", False, True)
            Datos.Sql("CREATE UNIQUE INDEX [I_RE1] ON [RE1]([BDERE1],[NRERE1],[DOCRE1],[TIPRE1],[CDCRE1],[NRCRE1])", "", False, True)
            ' This switches error handling off for the rest of the method, even when Iniciando7
            ' had turned Resume Next on. Any error in the version update below therefore
            ' propagates to the caller.
            On Error GoTo 0
        End If
        ' Databases that are not SQL Server reach this point with no schema change and only their
        ' version number advanced.
        MiVersion = Ver_Act
        Datos.Sql("UPDATE VERSION SET VER = '" & Ver_Act & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Ver_Act & " actualizada"
        Application.DoEvents()
    End Sub

End Class
