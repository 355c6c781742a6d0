' Moves the database schema one version step forward: it marks the stored version with a leading X
' while the work runs, adds fifteen NT/NV column pairs to table ETIEAN, then stores the new
' version in the database, in MiVersion and on the status label. MiVersion must hold the current
' version before the call, since the new one is derived from it.
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_1150_1151()
        Dim MiNuevaVersion As String
        Dim VerActual As Integer
        ' Characters 3 to 6 are read as the number and incremented; for a value like "AB1150" this
        ' gives 1151, and the next line rebuilds "AB1151" from the first two characters plus four
        ' zero-padded digits.
        VerActual = Val(Mid(MiVersion, 3, 4)) + 1
        MiNuevaVersion = Mid(MiVersion, 1, 2) & Format(VerActual, "0000")
        ' This is written before any schema change, so if the step stops midway VER keeps the X
        ' prefix instead of holding either version. Quotes are doubled so the value stays inside
        ' the SQL literal.
        Call Sql("UPDATE VERSION SET VER = 'X" & Replace(MiVersion, "'", "''") & "'", "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & MiNuevaVersion & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the label text and wait cursor repaint before the long run of ALTER statements.
        System.Windows.Forms.Application.DoEvents()
        'Se agregan campos nuevos NT..ETIEAN y NV...ETIEAN
        If Iniciando7 Then ' Ignora errores si ya existen
            ' This applies only when Iniciando7 is set and then stays active to the end of the
            ' Sub. A failing statement, such as adding a column that already exists, is skipped,
            ' and so is a failing final version write.
            On Error Resume Next
        End If
        Call Sql("ALTER TABLE ETIEAN ADD NT01ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV01ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT02ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV02ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT03ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV03ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT04ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV04ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT05ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV05ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT06ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV06ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT07ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV07ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT08ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV08ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT09ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV09ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT10ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV10ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT11ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV11ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT12ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV12ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT13ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV13ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT14ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV14ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NT15ETIEAN VARCHAR(50)", "", False, True)
        Call Sql("ALTER TABLE ETIEAN ADD NV15ETIEAN VARCHAR(50)", "", False, True)
        ' MiVersion is set before the final write, so the rest of the program sees the new
        ' version.
        MiVersion = MiNuevaVersion
        Call Sql("UPDATE VERSION SET VER = '" & Replace(MiNuevaVersion, "'", "''") & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & MiNuevaVersion & " actualizada"
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
