' Upgrades the stored database one version step at a time by altering tables and fixing data.
' Every method has the same shape. It derives the next version from Comun_Publico.MiVersion,
' stores the current version with an "X" prefix in VERSION, and shows progress on Abriendo. It
' then applies its changes and finally writes the new version both to VERSION and to MiVersion.
' Each target is computed from the shared MiVersion rather than from the method's name. The
' methods must therefore run in ascending order, each one only after the previous one has
' finished.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Management
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds a description and a date column to DPAR and three VD columns to CPAR. Both tables must
    ''' already exist from Version_446_447.
    ''' </summary>
    Sub Version_448_449()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        ' Characters 3 to 5 of MiVersion are read as the step number. With MiVersion "01448", Mid
        ' gives "448", so Hasta is 449. A non-numeric slice makes Val return 0, so Hasta becomes
        ' 1.
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads the step to three digits, so "01448" becomes
        ' "01449". A Hasta of 1000 still formats as "1000", which gives a six-character version.
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        ' Until the final UPDATE runs, VERSION holds the old version with a leading "X". An
        ' upgrade that stops partway leaves that marker in place.
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint the status text and wait cursor before the statements below start.
        System.Windows.Forms.Application.DoEvents()

        ' Errors are suppressed only when Iniciando7 is set. In that mode a failing statement, for
        ' example adding a column that already exists, is skipped and the version is still
        ' advanced. Otherwise the error leaves this method with VERSION still carrying the "X"
        ' marker.
        If Comun_Publico.Iniciando7 Then On Error Resume Next
        Estructura = "ALTER TABLE DPAR ADD DESDPAR VARCHAR(65)"
        Sql(Arregla_Sql(Estructura))
        Estructura = "ALTER TABLE DPAR ADD FECDPAR DATE"
        Sql(Arregla_Sql(Estructura))
        Estructura = "ALTER TABLE CPAR ADD VD0CPAR CHAR(3)"
        Sql(Arregla_Sql(Estructura))
        Estructura = "ALTER TABLE CPAR ADD VD1CPAR CHAR(1)"
        Sql(Arregla_Sql(Estructura))
        Estructura = "ALTER TABLE CPAR ADD VD2CPAR INTEGER"
        Sql(Arregla_Sql(Estructura))
        ' MiVersion is updated before VERSION is written, so the next method in the chain computes
        ' its target from the new value.
        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds a single BCO row with code CDEU, but only if it does not already exist.
    ''' </summary>
    Sub Version_447_448()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Comun_Publico.Iniciando7 Then On Error Resume Next

        Dim Ds As DataSet
        Dim DR As DataRow
        ' The existence check makes the step safe to repeat: running it again finds the row and
        ' inserts nothing.
        Ds = Sel("SELECT * FROM BCO WHERE CODBCO = 'CDEU'")
        If Ds.Tables(0).Rows.Count = 0 Then
            ' New_row builds the row for BCO. It is passed through Version7.QuitarNulos and then
            ' written with Graba.
            DR = New_row("BCO")
            DR("CODBCO") = "CDEU"
            DR("NOMBCO") = "COMPENSACIÓN DEUDAS PROVEED."
            DR("SUFBCO") = "000"
            Version7.QuitarNulos(DR)
            Graba("BCO", DR)
        End If

        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Creates the CPAR and DPAR tables along with their unique keys.
    ''' </summary>
    Sub Version_446_447()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Comun_Publico.Iniciando7 Then On Error Resume Next
        'Si es para creación de nueva tabla mirar las claves en la 502.
        Estructura = "CREATE TABLE CPAR ( NUMCPAR INTEGER NOT NULL , " &
                                         " CLICPAR INTEGER NOT NULL , " &
                                         " DIECPAR INTEGER NOT NULL , " &
                                         " SRECPAR VARCHAR(20) , " &
                                         " FECCPAR DATE NOT NULL , " &
                                         " ESTCPAR CHAR(1) NOT NULL , " &
                                         " VA0CPAR CHAR(3) , " &
                                         " VA1CPAR CHAR(1) , " &
                                         " VA2CPAR INTEGER , " &
                                         " OBSCPAR MEMO )  "
        Sql(Arregla_Sql(Estructura))
        ' SQL Server gets a clustered primary key named I_CPAR. Other engines get a unique index
        ' with the same name on NUMCPAR.
        If Comun_Publico.SqlServer Then
            Sql("ALTER TABLE [CPAR] WITH NOCHECK ADD CONSTRAINT [I_CPAR] PRIMARY KEY CLUSTERED ([NUMCPAR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_CPAR] ON [CPAR]([NUMCPAR])")
        End If
        ' DPAR is keyed on NUMDPAR plus LINDPAR, so each number can hold many lines but no line
        ' number can repeat within it.
        Estructura = "CREATE TABLE DPAR ( NUMDPAR INTEGER NOT NULL , " &
                                         " LINDPAR INTEGER NOT NULL , " &
                                         " OPEDPAR INTEGER NOT NULL , " &
                                         " ARTDPAR VARCHAR(15) NOT NULL , " &
                                         " HINDPAR DECIMAL NOT NULL , " &
                                         " HFIDPAR DECIMAL NOT NULL , " &
                                         " CANDPAR DECIMAL NOT NULL )  "
        Sql(Arregla_Sql(Estructura))
        ' Same split as for CPAR: a clustered primary key on SQL Server, or a unique index on the
        ' two key columns elsewhere.
        If Comun_Publico.SqlServer Then
            Sql("ALTER TABLE [DPAR] WITH NOCHECK ADD CONSTRAINT [I_DPAR] PRIMARY KEY CLUSTERED ([NUMDPAR],[LINDPAR]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_DPAR] ON [DPAR]([NUMDPAR],[LINDPAR])")
        End If
        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Changes data only on SQL Server. Other engines just have their version advanced.
    ''' </summary>
    Sub Version_445_446()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Comun_Publico.Iniciando7 Then On Error Resume Next
        ' Moves ESTCCOB from 'P' to 'X' only for rows where OBSCOB is 'SGA:S' and OPECOB is '22'.
        ' Rows already at 'X' no longer match, so running it again changes nothing.
        If Comun_Publico.SqlServer Then Sql("UPDATE COB SET ESTCCOB = 'X' WHERE ESTCCOB = 'P' AND OBSCOB = 'SGA:S' AND OPECOB = '22'")

        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Widens nine-character CUECAR values in CAR by inserting a zero. This applies only on SQL
    ''' Server and only when the Empresa checks or Par("PORTA") select it.
    ''' </summary>
    Sub Version_444_445()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Comun_Publico.Iniciando7 Then On Error Resume Next
        If Comun_Publico.SqlServer Then
            If Empresa("CELDA") Or Empresa("BRASADEX") Or Empresa("CCH0") Or Par("PORTA") = "S" Then
                ' TR_CAR_UPD is turned off around the bulk update so it does not fire once for
                ' each rewritten row, then turned back on.
                Sql("ALTER TABLE CAR DISABLE TRIGGER TR_CAR_UPD")
                ' For example, "123456789" becomes "1234" + "0" + "56789" = "1234056789". Results
                ' are ten characters long, so they fail the LEN = 9 filter and are never padded
                ' twice.
                Sql("UPDATE CAR SET CUECAR = SUBSTRING(CUECAR,1,4) + '0'+ SUBSTRING(CUECAR,5,5) WHERE LEN(RTRIM(CUECAR)) = 9")
                Sql("ALTER TABLE CAR ENABLE TRIGGER TR_CAR_UPD")
            End If
        End If
        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the CANMLDPP decimal column to DPP.
    ''' </summary>
    Sub Version_443_444()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Comun_Publico.Iniciando7 Then On Error Resume Next
        ' The column is added as nullable, so existing DPP rows hold NULL in it.
        Estructura = "ALTER TABLE DPP ADD CANMLDPP DECIMAL"
        Sql(Arregla_Sql(Estructura))
        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds the single-character RECTRO column to TRO.
    ''' </summary>
    Sub Version_442_443()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Comun_Publico.Iniciando7 Then On Error Resume Next
        Estructura = "ALTER TABLE TRO ADD RECTRO CHAR(1)"
        Sql(Arregla_Sql(Estructura))
        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds PESDES to DES with a different definition depending on the engine.
    ''' </summary>
    Sub Version_441_442()
        Dim MiNVersion As String
        Dim Estructura As String
        Dim Hasta As Integer
        Hasta = Val(Mid(Comun_Publico.MiVersion, 3, 3)) + 1
        MiNVersion = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Hasta, "000")
        Sql("UPDATE VERSION SET VER = " & "'" & "X" & Comun_Publico.MiVersion & "'")
        Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiNVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Comun_Publico.Iniciando7 Then On Error Resume Next
        If Comun_Publico.SqlServer Then
            ' On SQL Server the column is NOT NULL with DEFAULT 0, so existing DES rows are filled
            ' with 0.
            Estructura = "ALTER TABLE DES ADD PESDES DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(Estructura))
        Else
            ' On other engines the column is nullable with no default, so existing rows hold NULL.
            Estructura = "ALTER TABLE DES ADD PESDES DECIMAL"
            Sql(Arregla_Sql(Estructura))
        End If
        Comun_Publico.MiVersion = MiNVersion
        Sql("UPDATE VERSION SET VER = " & "'" & MiNVersion & "'")
        Abriendo.Text = "Nueva versión " & MiNVersion & " actualizada"
        Application.DoEvents()
    End Sub
End Class
