' Runs database upgrades from version 15 through 19, one step per method. Every method follows the
' same pattern. It derives the next version string from MiVersion and stamps the VERSION table
' with an X-prefixed copy of the current version. It then logs the step, shows progress on
' Abriendo and applies its schema or data changes. Finally it stores the new version in both
' MiVersion and VERSION. Each step reads MiVersion as its starting point, so the steps only line
' up when run in ascending order.
Imports Meltavia.Datos

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Public Sub Version_18_19()
        Dim i As Integer
        Dim nvernum As String
        ' The version is two leading characters plus a three-digit counter; for example "01018"
        ' gives Val("018")+1 = 19 and then "01" + "019" = "01019".
        i = Val(Mid(MiVersion, 3, 3)) + 1
        nvernum = Mid(MiVersion, 1, 2) + Format(i, "000")
        ' While the step runs, VERSION holds "X" plus the old version, so a run that stops partway
        ' leaves neither the old nor the new number stored.
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + nvernum + " " + Datos_Catalogo_Usuario)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nvernum + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()
        ' Errors are ignored for the rest of this procedure only when Iniciando7 is set; otherwise
        ' they propagate to the caller and the final version update is skipped.
        If Iniciando7 Then On Error Resume Next


        ' Only for the LAVAN company, two CFGTRA rows are written; they differ only in code,
        ' description and EN2CFGTRA.
        If Empresa("LAVAN") Then
            Dim r_CFGTRA As System.Data.DataRow
            r_CFGTRA = Datos.New_row("CFGTRA")
            r_CFGTRA("CODCFGTRA") = "LAVATUN1"
            r_CFGTRA("DESCFGTRA") = "RECOGE INFORMACION DEL TUNEL DE LAVADO 1"
            r_CFGTRA("EN1CFGTRA") = "I:\SOFYSDATCLI\LAVAN\LAVANDERIA3.MDB"
            r_CFGTRA("EN2CFGTRA") = "TUNEL1"
            r_CFGTRA("EN3CFGTRA") = "ID,PESADAS,CODIGO,NETO,HORA,FECHA"
            r_CFGTRA("SA1CFGTRA") = "BRALETRO.MDB"
            r_CFGTRA("SA2CFGTRA") = "LAVATUN"
            r_CFGTRA("SA3CFGTRA") = "CODLAVATUN,PESLAVATUN,CLILAVATUN,NETLAVATUN,HORLAVATUN,FECLAVATUN"
            r_CFGTRA("GRACFGTRA") = "A"
            Datos.Graba("CFGTRA", r_CFGTRA)
            ' A fresh row is requested for the second record rather than reusing the one already
            ' passed to Graba.
            r_CFGTRA = Datos.New_row("CFGTRA")
            r_CFGTRA("CODCFGTRA") = "LAVATUN2"
            r_CFGTRA("DESCFGTRA") = "RECOGE INFORMACION DEL TUNEL DE LAVADO 2"
            r_CFGTRA("EN1CFGTRA") = "I:\SOFYSDATCLI\LAVAN\LAVANDERIA3.MDB"
            r_CFGTRA("EN2CFGTRA") = "TUNEL2"
            r_CFGTRA("EN3CFGTRA") = "ID,PESADAS,CODIGO,NETO,HORA,FECHA"
            r_CFGTRA("SA1CFGTRA") = "BRALETRO.MDB"
            r_CFGTRA("SA2CFGTRA") = "LAVATUN"
            r_CFGTRA("SA3CFGTRA") = "CODLAVATUN,PESLAVATUN,CLILAVATUN,NETLAVATUN,HORLAVATUN,FECLAVATUN"
            r_CFGTRA("GRACFGTRA") = "A"
            Datos.Graba("CFGTRA", r_CFGTRA)
        End If


        'Actualizamos registro de la versión


        MiVersion = nvernum
        ' MiVersion is updated before this write, so a following step computes its target from the
        ' new value.
        Datos.Sql("UPDATE VERSION SET VER = '" + nvernum + "'")
        Abriendo.Text = "Nueva versión " + nvernum + " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Public Sub Version_17_18()

        Dim i As Integer
        Dim nvernum As String

        i = Val(Mid(MiVersion, 3, 3)) + 1
        nvernum = Mid(MiVersion, 1, 2) + Format(i, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + nvernum + " " + Datos_Catalogo_Usuario)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nvernum + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim r_CAS As System.Data.DataRow
        r_CAS = Datos.New_row("CAS")
        ' The empty row's table schema is checked so that the column is added only if a previous
        ' run has not already created it.
        If r_CAS.Table.Columns.IndexOf("DECCAS") = -1 Then
            Datos.Sql("ALTER TABLE CAS ADD DecCas CHAR(1)")
        End If

        ' The IVM parameter row is inserted only when Par_Tab has no column by that name, so
        ' repeated runs do not add it again.
        If Par_Tab.Columns.IndexOf("IVM") = -1 Then
            Datos.Sql("INSERT INTO PAR (CODPAR,VALPAR,NOMPAR) VALUES ('IVM',' ','Añade IVA a Márgenes en artículos')")
        End If

        MiVersion = nvernum
        Datos.Sql("UPDATE VERSION SET VER = '" + nvernum + "'")
        Abriendo.Text = "Nueva versión " + nvernum + " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub
    Public Sub Version_16_17()

        Dim nvernum As String = ""
        Dim i As Integer = Val(Mid(MiVersion, 3, 3)) + 1
        nvernum = Mid(MiVersion, 1, 2) + Format(i, "000")
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nvernum + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        ' Here the progress text is shown before the X marker is written, the reverse of the order
        ' in the other steps.
        If Iniciando7 Then On Error Resume Next

        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + nvernum + " " + Datos_Catalogo_Usuario)

        ' DESCFGLIS is widened in place, so existing descriptions are kept.
        Datos.Sql("ALTER TABLE CFGLIS ALTER COLUMN DESCFGLIS CHAR(50)")

        MiVersion = nvernum
        Datos.Sql("UPDATE VERSION SET VER = '" + nvernum + "'")
        Abriendo.Text = "Nueva versión " + nvernum + " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Public Sub Version_15_16()

        Dim i As Integer
        Dim nvernum As String

        i = Val(Mid(MiVersion, 3, 3)) + 1
        nvernum = Mid(MiVersion, 1, 2) + Format(i, "000")
        Datos.Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'")
        Depura("Actualizando versión " + MiVersion + " a " + nvernum + " " + Datos_Catalogo_Usuario)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + nvernum + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        System.Windows.Forms.Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim r_TIP As DataSet
        ' All of CPO is loaded only to inspect its column list before deciding whether to add
        ' PROCPO.
        r_TIP = Datos.Sel("SELECT * FROM CPO")
        If r_TIP.Tables(0).Columns.IndexOf("PROCPO") = -1 Then
            Datos.Sql("ALTER TABLE CPO ADD PROCPO CHAR(20)")
        End If

        MiVersion = nvernum
        Datos.Sql("UPDATE VERSION SET VER = '" + nvernum + "'")
        Abriendo.Text = "Nueva versión " + nvernum + " actualizada"
        System.Windows.Forms.Application.DoEvents()

    End Sub
End Class
