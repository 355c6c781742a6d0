' Schema upgrade steps, named 1134 to 1141, that each move the database one version forward by
' adding or dropping table columns. Every step follows the same pattern. It derives the next
' version string from MiVersion, marks the VERSION table with an X-prefixed copy of the current
' version, and shows progress on the Abriendo label. It then applies its ALTER statements and
' finally writes the new version to both VERSION and MiVersion. Because each step reads MiVersion
' and leaves it one higher, the steps chain only when called in ascending order from the matching
' version.
Imports System.Drawing.Drawing2D
Imports System.IO.File
Imports System.Security.Permissions
Imports System.ServiceProcess
Imports Microsoft.PointOfService
Imports AxEPELib
Imports MailKit
Imports WinSCP
Imports Newtonsoft
Imports System.Net.Sockets

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds twenty integer columns, ALM21MODE to ALM40MODE, to MODE on SQL Server only, then calls
    ''' Version8.Views when MODE holds at least ten rows.
    ''' </summary>
    Public Sub Version_1140_1141()
        Dim MiNuevaVersion As String
        Dim nversion As Integer
        Dim sSql As String
        ' Characters 3 to 6 of MiVersion hold the numeric part and the first two are kept as a
        ' prefix; for example 011140 gives 1140, plus one is 1141, formatted back to 011141. Val
        ' reads only leading digits, so a non-numeric part yields 0 and the new version becomes
        ' the prefix plus 0001.
        nversion = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(nversion, "0000")

        ' The current version is written with an X in front before any schema change, so if the
        ' step stops part way VERSION holds this marked value; the unmarked new value is written
        ' only at the end.
        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "")


        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        ' The wait cursor and DoEvents let the label repaint before the ALTER statements below
        ' occupy the UI thread.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' Once executed, On Error Resume Next stays in force for the rest of the procedure. When
        ' Iniciando7 is true, any failing statement below, such as adding a column that already
        ' exists, is skipped and the version is still advanced. When it is false, an error
        ' reaching this procedure propagates to the caller and leaves VERSION at the X-marked
        ' value.
        If Iniciando7 Then
            On Error Resume Next
        End If


        ' Only SQL Server databases receive these columns; on other engines the step just advances
        ' the version.
        If SqlServer Then
            ' NOT NULL with DEFAULT 0 makes SQL Server fill every existing MODE row with 0, so the
            ' column can be added to a populated table.
            sSql = "ALTER TABLE MODE ADD ALM21MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM22MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM23MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM24MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM25MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM26MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM27MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM28MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM29MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM30MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM31MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM32MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM33MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM34MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM35MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM36MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM37MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM38MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            sSql = "ALTER TABLE MODE ADD ALM39MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "", False)
            sSql = "ALTER TABLE MODE ADD ALM40MODE INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(sSql), "")
            ' TOP 10 caps the rows read, so a count above 9 means exactly ten came back and MODE
            ' has at least ten rows; only then is Version8.Views called.
            sSql = "SELECT TOP 10 CODMODE FROM MODE"
            If Sel(sSql, "", "", False, False).Tables(0).Rows.Count > 9 Then
                Version8.Views()
            End If

        End If

        ' MiVersion is updated before the final write so the next step in the chain derives its
        ' target from this step's result.
        MiVersion = MiNuevaVersion
        sSql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Sql(sSql, "")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Drops column F_TPALDAP from DAP when it exists, and on SQL Server then calls Version8.Views.
    ''' </summary>
    Public Sub Version_1139_1140()
        Dim MiNuevaVersion As String
        Dim nversion As Integer
        Dim sSql As String
        nversion = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(nversion, "0000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "")


        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        ' WHERE 1=0 returns no rows but still fills the column list, which gives a cheap test of
        ' the current DAP schema.
        sSql = "SELECT * FROM DAP WHERE 1=0"
        ' IndexOf returns -1 when the column is absent. A DAP without F_TPALDAP therefore skips
        ' both the drop and the Views call, and only its version is advanced.
        If Sel(sSql).Tables(0).Columns.IndexOf("F_TPALDAP") <> -1 Then
            sSql = "ALTER TABLE DAP DROP COLUMN F_TPALDAP"
            Sql(sSql, "")
            If SqlServer Then
                Version8.Views()
            End If
        End If

        MiVersion = MiNuevaVersion
        sSql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Sql(sSql, "")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds F_CPALDAP, F_NPALDAP and F_ORIDAP to DAP only where DAP already has F_PESBDAP, and on
    ''' SQL Server then calls Version8.Views.
    ''' </summary>
    Public Sub Version_1138_1139()
        Dim MiNuevaVersion As String
        Dim nversion As Integer
        Dim sSql As String
        nversion = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(nversion, "0000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "")


        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        sSql = "SELECT * FROM DAP WHERE 1=0"
        ' The presence of F_PESBDAP, not of the new columns, decides whether the three ALTERs run;
        ' a DAP without it is left unchanged.
        If Sel(sSql).Tables(0).Columns.IndexOf("F_PESBDAP") <> -1 Then
            sSql = "ALTER TABLE DAP ADD F_CPALDAP CHAR(5)"
            Sql(sSql, "")
            ' DECIMAL with no precision takes the engine default; on SQL Server that is
            ' DECIMAL(18,0), so the column holds whole numbers there.
            sSql = "ALTER TABLE DAP ADD F_NPALDAP DECIMAL"
            Sql(sSql, "")
            sSql = "ALTER TABLE DAP ADD F_ORIDAP VARCHAR(50)"
            Sql(sSql, "")
            If SqlServer Then
                Version8.Views()
            End If
        End If

        MiVersion = MiNuevaVersion
        sSql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Sql(sSql, "")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds 60 nullable VARCHAR(15) columns, EAN501MODE through EAN720MODE, to MODE on SQL Server,
    ''' then calls Version8.Views when MODE has more than one row.
    ''' </summary>
    Public Sub Version_1137_1138()
        Dim MiNuevaVersion As String
        Dim nversion As Integer
        Dim sSql As String
        nversion = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(nversion, "0000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "")

        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If


        If SqlServer Then
            ' The counter gives the digit after EAN and the twenty statements inside give the
            ' suffix 01 to 20. For i = 6 the first statement adds EAN601MODE, so the loop yields 3
            ' × 20 = 60 columns.
            For i As Int16 = 5 To 7
                ' These columns have no default, so existing MODE rows get NULL in them.
                sSql = "ALTER TABLE MODE ADD EAN" & i & "01MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "02MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "03MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "04MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "05MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "06MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "07MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "08MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "09MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "10MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "11MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "12MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "13MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "14MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "15MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "16MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "17MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "18MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
                sSql = "ALTER TABLE MODE ADD EAN" & i & "19MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "", False)
                sSql = "ALTER TABLE MODE ADD EAN" & i & "20MODE VARCHAR(15)"
                Sql(Arregla_Sql(sSql), "")
            Next


        End If

        If SqlServer Then
            sSql = "select count(*) from mode"
            ' COUNT(*) always returns one row, so Rows(0) exists. The Object cell is compared
            ' late-bound, and Views runs only when MODE has two or more rows.
            If Sel(sSql, "", "", False).Tables(0).Rows(0).Item(0) > 1 Then
                Version8.Views()
            End If
        End If


        MiVersion = MiNuevaVersion
        sSql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Sql(sSql, "")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds the integer column AGEHPRO to HPRO on every engine and calls Version8.Views with no
    ''' condition, unlike the neighbouring steps that guard that call.
    ''' </summary>
    Public Sub Version_1136_1137()
        Dim MiNuevaVersion As String
        Dim nversion As Integer
        Dim sSql As String
        nversion = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(nversion, "0000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "")


        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        sSql = "ALTER TABLE HPRO ADD AGEHPRO INT"
        Sql(Arregla_Sql(sSql), "")
        Version8.Views()

        MiVersion = MiNuevaVersion
        sSql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Sql(sSql, "")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds five nullable columns to VEI, four VARCHAR(35) text columns and the SMALLDATETIME
    ''' FECADQVEI, with no Views call afterwards.
    ''' </summary>
    Public Sub Version_1135_1136()
        Dim MiNuevaVersion As String
        Dim nversion As Integer
        Dim sSql As String
        nversion = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(nversion, "0000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "")


        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        sSql = "ALTER TABLE VEI ADD MARVEI VARCHAR(35)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD COMBVEI VARCHAR(35)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD ESTVEI VARCHAR(35)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD MOTENTVEI VARCHAR(35)"
        Sql(Arregla_Sql(sSql), "")
        ' SMALLDATETIME keeps only minutes on SQL Server, so seconds written to this column are
        ' rounded.
        sSql = "ALTER TABLE VEI ADD FECADQVEI SMALLDATETIME"
        Sql(Arregla_Sql(sSql), "")

        MiVersion = MiNuevaVersion
        sSql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Sql(sSql, "")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Adds eleven nullable columns to VEI of text, date, decimal, char and integer types. The
    ''' statements are independent, so with errors resumed one failed ALTER does not stop the rest.
    ''' </summary>
    Public Sub Version_1134_1135()
        Dim MiNuevaVersion As String
        Dim nversion As Integer
        Dim sSql As String
        nversion = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(nversion, "0000")

        sSql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(sSql, "")


        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        sSql = "ALTER TABLE VEI ADD CPAIVEI CHAR(2)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD TBAJAVEI VARCHAR(35)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD FECENTVEI SMALLDATETIME"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD PROCEVEI VARCHAR(35)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD IMPVEI DECIMAL"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD ITPVEI CHAR(1)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD PRPVEI INT"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD TRAFNUMVEI VARCHAR(35)"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD TRAFFEIVEI SMALLDATETIME"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD TRAFFENVEI SMALLDATETIME"
        Sql(Arregla_Sql(sSql), "")
        sSql = "ALTER TABLE VEI ADD CMEDFECVEI SMALLDATETIME"
        Sql(Arregla_Sql(sSql), "")

        ' Reaching this point marks the step as applied in VERSION even if some ALTERs above
        ' failed while errors were being resumed.
        MiVersion = MiNuevaVersion
        sSql = "UPDATE VERSION SET VER = '" & MiNuevaVersion & "'"
        Sql(sSql, "")

        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        Application.DoEvents()

    End Sub
End Class
