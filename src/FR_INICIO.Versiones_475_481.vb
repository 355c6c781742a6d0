' Schema and data upgrade steps that take the database from version 475 to 481, one method per
' step. Each step derives its target from the shared MiVersion, so the steps advance the stored
' version in ascending order only if they are called in that order. Every step computes the next
' version and marks the VERSION table with an X-prefixed old version. It then logs and shows
' progress on the Abriendo label, runs its ALTER, CREATE or UPDATE statements through Sql (most
' first passed through Arregla_Sql), and finally advances MiVersion and writes the new version.
' The two COFOG steps load CFGPRE rows with Sel, rewrite codes inside VALCFGPRE in memory and hand
' each row to Graba.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Management
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ServiceProcess
Imports AxEpelOcx
Imports Epelcfdi
'-----------------------------------------------------------------------------------------------------------------------
#Region "Inicio"
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    'Version 480 a 481
    Public Sub Version_480_481()
        Dim NewVersion, Instruccion As String
        Dim Siguiente As Integer
        Dim sql2 As String
        Dim r As DataRow
        Dim Ds As DataSet
        ' Characters 3 to 5 of MiVersion hold the step number; for a version whose first two
        ' characters are followed by 480, Siguiente is 481 and NewVersion keeps those two
        ' characters and ends in "481", padded to three digits by the "000" format.
        Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
        ' Until the final UPDATE at the end of this method runs, the VERSION row holds "X" plus
        ' the old version, so an upgrade that stops part way leaves that marker stored instead of
        ' a valid version.
        Instruccion = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Instruccion, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."

        ' DoEvents lets the wait cursor and the new label text paint before the blocking database
        ' work starts.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        '-- En caso de error muy probable pk ya existe.
        If Iniciando7 Then On Error Resume Next

        ' Error skipping is switched on just above only when Iniciando7 is set; otherwise a
        ' failure in any statement below leaves the method with the X marker still stored. This
        ' step selects by the key column CLACFGPRE, unlike the previous step, which matches "COF."
        ' inside the value.
        sql2 = "SELECT * FROM CFGPRE WHERE CLACFGPRE LIKE '%COF%'"
        Ds = Sel(sql2, "", "", False, False, "", "", False)
        For Each r In Ds.Tables(0).Rows
            ' Only purely numeric values are rewritten; any other value under a matching key is
            ' left as it is and never passed to Graba.
            If IsNumeric(r("VALCFGPRE")) Then
                ' The replacements run in sequence, each on the result of the one before, so a
                ' later pattern can match digits produced by an earlier one; because no prefix is
                ' required, a code is also replaced wherever it appears inside a longer number.
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "098", "571")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "020", "570")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "072", "561")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "014", "591")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "074", "521")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "073", "512")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "094", "564")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "026", "524")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "001", "520")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "055", "560")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "072", "561")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "093", "541")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "017", "535")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "081", "533")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "065", "572")
                r("VALCFGPRE") = Replace(r("VALCFGPRE"), "044", "541")
                ' Each edited row is handed to Graba individually, so with error skipping on, one
                ' failed save does not stop the remaining rows.
                Graba("CFGPRE", r, "S", "", False, "", "", "", "", "")
            End If
        Next

        ' MiVersion is advanced before the VERSION table is written, so if that UPDATE fails under
        ' error skipping, memory and database disagree on the current version.
        MiVersion = NewVersion

        ' Writing the unprefixed new version replaces the X marker set at the start and completes
        ' the step.
        Instruccion = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        Sql(Instruccion, "", False, True)

        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    'Version 479 a 480
    Public Sub Version_479_480()
        Dim NewVersion, Instruccion As String
        Dim Siguiente As Integer
        Dim sql2 As String
        Dim r As DataRow
        Dim Ds As DataSet
        ' Same version arithmetic as the other steps: the three digits after the first two
        ' characters are incremented.
        Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
        Instruccion = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Instruccion, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        '-- En caso de error muy probable pk ya existe.
        If Iniciando7 Then On Error Resume Next

        'TREMENDO CODIGO COFOG.
        sql2 = "SELECT * FROM CFGPRE WHERE VALCFGPRE LIKE '%COF.%'"
        ' Only rows whose value contains "COF." are loaded; the key column is not checked here.
        Ds = Sel(sql2, "", "", False, False, "", "", False)
        For Each r In Ds.Tables(0).Rows
            ' Including the "COF." prefix in each pattern limits the rewrite to codes that follow
            ' it; for example, "COF.098" becomes "COF.571", while a bare "098" elsewhere in the
            ' value is untouched.
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.098", "COF.571")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.020", "COF.570")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.072", "COF.561")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.014", "COF.591")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.074", "COF.521")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.073", "COF.512")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.094", "COF.564")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.026", "COF.524")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.001", "COF.520")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.055", "COF.560")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.072", "COF.561")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.093", "COF.541")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.017", "COF.535")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.081", "COF.533")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.065", "COF.572")
            r("VALCFGPRE") = Replace(r("VALCFGPRE"), "COF.044", "COF.541")
            ' Every selected row is passed to Graba, whether or not any replacement changed it.
            Graba("CFGPRE", r, "S", "", False, "", "", "", "", "")
        Next

        MiVersion = NewVersion

        Instruccion = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        Sql(Instruccion, "", False, True)

        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    'Version 478 a 479
    Public Sub Version_478_479()
        Dim NewVersion, Instruccion As String
        Dim Siguiente As Integer

        ' Same version arithmetic and X marker as the other steps.
        Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
        Instruccion = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Instruccion, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        '-- En caso de error muy probable pk ya existe.
        If Iniciando7 Then On Error Resume Next

        ' Null dates are filled first, because switching FECDHO to NOT NULL on the next statement
        ' cannot succeed while any row still holds a null.
        Instruccion = "UPDATE DHO SET FECDHO = '01/01/2007' WHERE FECDHO IS NULL"
        Sql(Instruccion, "", False, True)

        ' Arregla_Sql receives each ALTER before execution, as in the other steps; the UPDATE
        ' above is sent to Sql directly.
        Instruccion = "ALTER TABLE DHO ALTER COLUMN FECDHO DATE NOT NULL"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        MiVersion = NewVersion

        Instruccion = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        Sql(Instruccion, "", False, True)

        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    'Version 477 a 478
    Public Sub Version_477_478()
        Dim NewVersion, Instruccion As String
        Dim Siguiente As Integer

        ' Same version arithmetic and X marker as the other steps.
        Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
        Instruccion = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Instruccion, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        '-- En caso de error muy probable pk ya existe.
        If Iniciando7 Then On Error Resume Next

        ' Each of the four DPC columns is added by its own statement, so with error skipping on, a
        ' column that already exists does not prevent the others from being added.
        Instruccion = "ALTER TABLE DPC ADD DF1DDPC CHAR(3)"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        Instruccion = "ALTER TABLE DPC ADD DF1TDPC CHAR(1)"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        Instruccion = "ALTER TABLE DPC ADD DF1CDPC INT"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        Instruccion = "ALTER TABLE DPC ADD DF1LDPC INT"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        MiVersion = NewVersion

        Instruccion = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        Sql(Instruccion, "", False, True)

        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    'Version 476 a 477
    Public Sub Version_476_477()
        Dim NewVersion, Instruccion As String
        Dim Siguiente As Integer

        ' Same version arithmetic and X marker as the other steps.
        Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
        Instruccion = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Instruccion, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        '-- En caso de error muy probable pk ya existe.
        If Iniciando7 Then On Error Resume Next

        ' DHO and MAQ receive new columns one statement at a time, each passed through Arregla_Sql
        ' before execution.
        Instruccion = "ALTER TABLE DHO ADD MAQDHO INTEGER"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        Instruccion = "ALTER TABLE MAQ ADD INMMAQ VARCHAR(10)"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)
        Instruccion = "ALTER TABLE MAQ ADD COSBMAQ DECIMAL"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        Instruccion = "ALTER TABLE MAQ ADD COSAMAQ DECIMAL"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        Instruccion = "ALTER TABLE MAQ ADD COSGMAQ DECIMAL"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        Instruccion = "ALTER TABLE MAQ ADD OBSMAQ MEMO"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        ' GAS is created with CUEGAS NOT NULL, which the key or unique index below requires on the
        ' SqlServer path; the CREATE goes through Arregla_Sql, but the index statements are sent
        ' unchanged.
        Instruccion = "CREATE TABLE GAS ( CUEGAS VARCHAR(10) NOT NULL ,  SIGGAS CHAR(1) )  "
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        ' Uniqueness of CUEGAS is enforced per backend: a clustered primary key when SqlServer is
        ' set, otherwise a unique index with the same I_GAS name.
        If SqlServer Then
            Instruccion = "ALTER TABLE [GAS] WITH NOCHECK ADD CONSTRAINT [I_GAS] PRIMARY KEY CLUSTERED ([CUEGAS]) ON [PRIMARY]"
            Sql(Instruccion, "", False, True)
        Else
            Instruccion = "CREATE UNIQUE INDEX [I_GAS] ON [GAS]([CUEGAS])"
            Sql(Instruccion, "", False, True)
        End If

        MiVersion = NewVersion

        Instruccion = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        Sql(Instruccion, "", False, True)

        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

    'Version 475 a 476
    Public Sub Version_475_476()
        Dim NewVersion, Instruccion As String
        Dim Siguiente As Integer

        ' Same version arithmetic and X marker as the other steps.
        Siguiente = Val(Mid(MiVersion, 3, 3)) + 1
        NewVersion = Mid(MiVersion, 1, 2) & Format(Siguiente, "000")
        Instruccion = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Instruccion, "", False, True)

        Depura("Actualizando versión " & MiVersion & " a " & NewVersion & " " & Datos_Catalogo_Usuario, False)

        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NewVersion & ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        '-- En caso de error muy probable pk ya existe.
        If Iniciando7 Then On Error Resume Next

        ' The single schema change for this step; with error skipping on, a failure here still
        ' lets the version advance below.
        Instruccion = "ALTER TABLE PTOS ADD OBSPTOS VARCHAR(200)"
        Instruccion = Arregla_Sql(Instruccion)
        Sql(Instruccion, "", False, True)

        ' Memory is updated before the database, as in every step.
        MiVersion = NewVersion

        Instruccion = "UPDATE VERSION SET VER = '" & NewVersion & "'"
        Sql(Instruccion, "", False, True)

        Abriendo.Text = "Nueva versión " & NewVersion & " actualizada"
        Application.DoEvents()
    End Sub

End Class
#End Region
'-----------------------------------------------------------------------------------------------------------------------
