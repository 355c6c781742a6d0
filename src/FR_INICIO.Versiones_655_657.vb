' Schema upgrade steps, each moving the stored database version forward by one. Each step marks
' the VERSION row with an X prefix, logs and shows progress, applies its changes, then writes the
' new number and updates the status label. Version_656_657 recreates the SQL Server function
' FN_CAJA_ABIERTA, while Version_655_656 only advances the number.
Imports System.Drawing.Printing
Imports System.ServiceProcess
Imports System.Net.Mail
Imports System.Runtime.CompilerServices

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_656_657()
        Dim MiVersionNueva As String
        ' The first two characters are kept and the last three are incremented, so "01655" becomes
        ' "01656".
        Dim Xx As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Xx, "000")
        ' The X prefix stays in place if the step stops before the final update, so an unfinished
        ' upgrade is visible in the table.
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' While Iniciando7 is true, later errors are skipped, so the version still advances even
        ' if a statement fails.
        If Iniciando7 Then On Error Resume Next
        Dim SpSource As String
        If SqlServer Then
            SpSource = "FN_CAJA_ABIERTA"
            ' The old function is dropped first so the CREATE below does not fail when it already
            ' exists.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & SpSource & "' AND TYPE = 'FN') DROP FUNCTION " & SpSource, "", False, True)
            ' Returns 1 when the latest '01' or '99' record for the till at or before the given
            ' date and time is '01', and no '99' follows it. With TPVOBLAPE = 'S', earlier days
            ' are ignored and only a same-day '99' closes the till.
            Sql("CREATE FUNCTION " & SpSource & "(@CAJA INT, @FECHA VARCHAR(10), @HORA DECIMAL(6,2)) RETURNS INT AS " &
                        "BEGIN " &
                        "DECLARE @VALOR INT, @CLAVE1 CHAR(3), @CLAVE2 CHAR(3) " &
                        "SELECT TOP 1 @CLAVE1 = ISNULL(CLACAJ,'') FROM CAJ WHERE CLACAJ IN ('01','99')    AND CAJCAJ = @CAJA AND ((FECCAJ < @FECHA AND DBO.FN_PAR('TPVOBLAPE') <> 'S') OR (FECCAJ = @FECHA AND HORCAJ <= @HORA))    ORDER BY FECCAJ DESC, HORCAJ DESC " &
                        "SET @VALOR = 0 " &
                        "IF @CLAVE1 = '01'  " &
                        "BEGIN    " &
                        "/* DE MOMENTO LA DAMOS COMO ABIERTA */    " &
                        "SET @VALOR = 1    " &
                        "IF (SELECT DBO.FN_PAR('TPVOBLAPE')) = 'S'     " &
                        "BEGIN       SELECT TOP 1 @CLAVE2 = ISNULL(CLACAJ,'') FROM CAJ WHERE CLACAJ IN ('01','99')          AND CAJCAJ = @CAJA AND (FECCAJ = @FECHA AND HORCAJ >= @HORA)          ORDER BY FECCAJ, HORCAJ       /* SI EL MISMO DIA YA SE HA HECHO EL CIERRE, ESTÁ CERRADA */       IF @CLAVE2 = '99'          SET @VALOR = 0    END    ELSE    " &
                        "BEGIN       SELECT TOP 1 @CLAVE2 = ISNULL(CLACAJ,'') FROM CAJ WHERE CLACAJ IN ('01','99')          AND CAJCAJ = @CAJA AND (FECCAJ > @FECHA OR (FECCAJ = @FECHA AND HORCAJ >= @HORA))          ORDER BY FECCAJ, HORCAJ       IF @CLAVE2 = '99'          SET @VALOR = 0    END END RETURN @VALOR " &
                        "END ", "", False, True)
        End If
        ' The in-memory version is updated first, so the next step builds its number from the new
        ' value.
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
    Public Sub Version_655_656()
        Dim MiVersionNueva As String
        Dim Xx As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        MiVersionNueva = Mid(Comun_Publico.MiVersion, 1, 2) & Format(Xx, "000")
        Sql("UPDATE VERSION SET VER = 'X" & Comun_Publico.MiVersion & "'", "", False, True)
        Comun_Publico.Depura("Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNueva & " " & Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" & Comun_Publico.Glo_Catalogo & ") Actualizando versión " & Comun_Publico.MiVersion & " a " & MiVersionNueva & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        MiVersion = MiVersionNueva
        Sql("UPDATE VERSION SET VER = '" & MiVersion & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiVersionNueva & " actualizada"
        Application.DoEvents()
    End Sub
End Class
