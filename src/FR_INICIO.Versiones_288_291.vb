' Database upgrade steps, each run by a public method that moves the stored version forward by
' one. Every method follows the same sequence: derive the next version string from MiVersion,
' write an X-prefixed current version into VERSION, log and show progress, run its SQL through
' Arregla_Sql and Sql, then store the new version in both MiVersion and VERSION. Each method reads
' and rewrites the shared MiVersion, so calling them one after another advances one version per
' call. While a step runs, VERSION holds the X-marked value, and only the final UPDATE replaces
' it.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' On databases where Par("LOT") is not "S", clears the lot columns of ten detail tables;
    ''' otherwise only the version number moves on.
    ''' </summary>
    Public Sub Version_290_291()
        Dim Nueva_Version_290 As String
        Dim Nueva_Version As Integer
        ' The version string keeps a two-character prefix and a three-digit number. For example,
        ' "02290" gives Mid(3,3) = "290", so Nueva_Version = 291. Characters after the fifth are
        ' ignored, and a blank number part gives Val = 0, so the result is 1.
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        ' Rebuilds the string with the same prefix and the number zero-padded to three digits, so
        ' "02290" becomes "02291".
        Nueva_Version_290 = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")
        ' The X prefix marks the stored version while the step is in progress. If an error escapes
        ' before the last UPDATE, VERSION keeps this marked value and MiVersion keeps the old one.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version_290 & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version_290 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        ' When Iniciando7 is set, a failing statement is skipped and execution continues, so the
        ' version is still advanced even if some ALTER or UPDATE fails. Without it, the first
        ' error leaves the method.
        If Iniciando7 Then On Error Resume Next
        ' Un trigger impedía que se ampliara el campo que dice a que lote se ha asignado una entrada. 
        ' En esta actualización se han tenido que desactivar, borrar lotes, ampliar campo, reactivar triggers
        If Par("LOT") <> "S" Then
            ' The warning box is modal, so the updates below start only after the user dismisses
            ' it.
            MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" & Chr(13) & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")
            If SqlServer Then
                ' Each of the ten tables is handled the same way: disable its update trigger,
                ' empty every non-empty lot value, then re-enable the trigger. Keep the disable
                ' and enable around each UPDATE; the comparison with '' skips NULL and empty rows.
                Sql(Arregla_Sql("ALTER TABLE DRC DISABLE TRIGGER TR_DRC_UPD"))
                Sql(Arregla_Sql("UPDATE DRC SET LOTDRC = '' WHERE LOTDRC > ''"))
                Sql(Arregla_Sql("ALTER TABLE DRC ENABLE TRIGGER TR_DRC_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DPC DISABLE TRIGGER TR_DPC_UPD"))
                Sql(Arregla_Sql("UPDATE DPC SET LOTDPC = '' WHERE LOTDPC > ''"))
                Sql(Arregla_Sql("ALTER TABLE DPC ENABLE TRIGGER TR_DPC_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DAC DISABLE TRIGGER TR_DAC_UPD"))
                Sql(Arregla_Sql("UPDATE DAC SET LOTDAC = '' WHERE LOTDAC > ''"))
                Sql(Arregla_Sql("ALTER TABLE DAC ENABLE TRIGGER TR_DAC_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DFC DISABLE TRIGGER TR_DFC_UPD"))
                Sql(Arregla_Sql("UPDATE DFC SET LOTDFC = '' WHERE LOTDFC > ''"))
                Sql(Arregla_Sql("ALTER TABLE DFC ENABLE TRIGGER TR_DFC_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DRP DISABLE TRIGGER TR_DRP_UPD"))
                Sql(Arregla_Sql("UPDATE DRP SET LOTDRP = '' WHERE LOTDRP > ''"))
                Sql(Arregla_Sql("ALTER TABLE DRP ENABLE TRIGGER TR_DRP_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DPP DISABLE TRIGGER TR_DPP_UPD"))
                Sql(Arregla_Sql("UPDATE DPP SET LOTDPP = '' WHERE LOTDPP > ''"))
                Sql(Arregla_Sql("ALTER TABLE DPP ENABLE TRIGGER TR_DPP_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DAP DISABLE TRIGGER TR_DAP_UPD"))
                Sql(Arregla_Sql("UPDATE DAP SET LOTDAP = '' WHERE LOTDAP > ''"))
                Sql(Arregla_Sql("ALTER TABLE DAP ENABLE TRIGGER TR_DAP_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DFP DISABLE TRIGGER TR_DFP_UPD"))
                Sql(Arregla_Sql("UPDATE DFP SET LOTDFP = '' WHERE LOTDFP > ''"))
                Sql(Arregla_Sql("ALTER TABLE DFP ENABLE TRIGGER TR_DFP_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DF1 DISABLE TRIGGER TR_DF1_UPD"))
                Sql(Arregla_Sql("UPDATE DF1 SET LOTDF1 = '' WHERE LOTDF1 > ''"))
                Sql(Arregla_Sql("ALTER TABLE DF1 ENABLE TRIGGER TR_DF1_UPD"))
                Sql(Arregla_Sql("ALTER TABLE DF2 DISABLE TRIGGER TR_DF2_UPD"))
                Sql(Arregla_Sql("UPDATE DF2 SET LOTDF2 = '' WHERE LOTDF2 > ''"))
                Sql(Arregla_Sql("ALTER TABLE DF2 ENABLE TRIGGER TR_DF2_UPD"))
                ' Called once, after all ten SQL Server tables have been processed, and only on
                ' that engine.
                Reduce_Log_Mdf(False)
            Else
                ' On the non-SQL Server path there are no trigger statements, and non-empty lot
                ' values are replaced with a single space rather than an empty string.
                Sql(Arregla_Sql("UPDATE DRC SET LOTDRC = ' ' WHERE LOTDRC > ''"))
                Sql(Arregla_Sql("UPDATE DPC SET LOTDPC = ' ' WHERE LOTDPC > ''"))
                Sql(Arregla_Sql("UPDATE DAC SET LOTDAC = ' ' WHERE LOTDAC > ''"))
                Sql(Arregla_Sql("UPDATE DFC SET LOTDFC = ' ' WHERE LOTDFC > ''"))
                Sql(Arregla_Sql("UPDATE DRP SET LOTDRP = ' ' WHERE LOTDRP > ''"))
                Sql(Arregla_Sql("UPDATE DPP SET LOTDPP = ' ' WHERE LOTDPP > ''"))
                Sql(Arregla_Sql("UPDATE DAP SET LOTDAP = ' ' WHERE LOTDAP > ''"))
                Sql(Arregla_Sql("UPDATE DFP SET LOTDFP = ' ' WHERE LOTDFP > ''"))
                Sql(Arregla_Sql("UPDATE DF1 SET LOTDF1 = ' ' WHERE LOTDF1 > ''"))
                Sql(Arregla_Sql("UPDATE DF2 SET LOTDF2 = ' ' WHERE LOTDF2 > ''"))
            End If
        End If
        ' MiVersion is updated before VERSION, so later steps in the same run build on the new
        ' number even if the next statement fails.
        MiVersion = Nueva_Version_290
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version_290 & "'")
        Abriendo.Text = "Nueva versión " & Nueva_Version_290 & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Only on SQL Server: replaces NULL lot values with empty strings in the same ten tables, then
    ''' fills ARA.UPCARA from ARL. On other engines the method only advances the version.
    ''' </summary>
    Public Sub Version_289_290()
        Dim Nueva_Version_289 As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version_289 = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version_289 & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version_289 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        If SqlServer Then
            ' Un trigger impedía que se ampliara el campo que dice a que lote se ha asignado una entrada. 
            ' En esta actualización se han tenido que desactivar, borrar lotes, ampliar campo, reactivar triggers
            MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" & Chr(13) & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")
            ' The same disable, update and enable pattern used by Version_290_291, but this UPDATE
            ' touches only rows whose lot column is NULL.
            Sql(Arregla_Sql("ALTER TABLE DRC DISABLE TRIGGER TR_DRC_UPD"))
            Sql(Arregla_Sql("UPDATE DRC SET LOTDRC = '' WHERE LOTDRC IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DRC ENABLE TRIGGER TR_DRC_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DPC DISABLE TRIGGER TR_DPC_UPD"))
            Sql(Arregla_Sql("UPDATE DPC SET LOTDPC = '' WHERE LOTDPC IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DPC ENABLE TRIGGER TR_DPC_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DAC DISABLE TRIGGER TR_DAC_UPD"))
            Sql(Arregla_Sql("UPDATE DAC SET LOTDAC = '' WHERE LOTDAC IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DAC ENABLE TRIGGER TR_DAC_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DFC DISABLE TRIGGER TR_DFC_UPD"))
            Sql(Arregla_Sql("UPDATE DFC SET LOTDFC = '' WHERE LOTDFC IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DFC ENABLE TRIGGER TR_DFC_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DRP DISABLE TRIGGER TR_DRP_UPD"))
            Sql(Arregla_Sql("UPDATE DRP SET LOTDRP = '' WHERE LOTDRP IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DRP ENABLE TRIGGER TR_DRP_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DPP DISABLE TRIGGER TR_DPP_UPD"))
            Sql(Arregla_Sql("UPDATE DPP SET LOTDPP = '' WHERE LOTDPP IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DPP ENABLE TRIGGER TR_DPP_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DAP DISABLE TRIGGER TR_DAP_UPD"))
            Sql(Arregla_Sql("UPDATE DAP SET LOTDAP = '' WHERE LOTDAP IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DAP ENABLE TRIGGER TR_DAP_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DFP DISABLE TRIGGER TR_DFP_UPD"))
            Sql(Arregla_Sql("UPDATE DFP SET LOTDFP = '' WHERE LOTDFP IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DFP ENABLE TRIGGER TR_DFP_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DF1 DISABLE TRIGGER TR_DF1_UPD"))
            Sql(Arregla_Sql("UPDATE DF1 SET LOTDF1 = '' WHERE LOTDF1 IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DF1 ENABLE TRIGGER TR_DF1_UPD"))
            Sql(Arregla_Sql("ALTER TABLE DF2 DISABLE TRIGGER TR_DF2_UPD"))
            Sql(Arregla_Sql("UPDATE DF2 SET LOTDF2 = '' WHERE LOTDF2 IS NULL"))
            Sql(Arregla_Sql("ALTER TABLE DF2 ENABLE TRIGGER TR_DF2_UPD"))
            ' Copies UPCARL into UPCARA for ARA rows matched on ARTARL = ARTARA and LOTARL =
            ' LOTARA. It only fills rows where UPCARA is NULL or 0 and UPCARL is positive, so
            ' existing non-zero values are kept. An ARA row that matches several ARL rows receives
            ' the value from one of them.
            Sql(Arregla_Sql("UPDATE ARA SET UPCARA = UPCARL FROM ARA INNER JOIN ARL ON ARTARL = ARTARA AND LOTARL = LOTARA WHERE ISNULL(UPCARA, 0) = 0 And UPCARL > 0"))
        End If
        ' Same closing sequence as the other steps: the new version goes into memory first, then
        ' into VERSION, replacing the X mark.
        MiVersion = Nueva_Version_289
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version_289 & "'")
        Abriendo.Text = "Nueva versión " & Nueva_Version_289 & " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Converts four ARA columns to DECIMAL on every engine, with no SqlServer check, then advances
    ''' the version.
    ''' </summary>
    Public Sub Version_288_289()
        Dim Nueva_Version_288 As String
        Dim Nueva_Version As Integer
        Nueva_Version = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version_288 = Mid(MiVersion, 1, 2) & Format(Nueva_Version, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version_288 & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva_Version_288 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor : Application.DoEvents()
        If Iniciando7 Then On Error Resume Next
        ' Each ALTER runs separately, so with Iniciando7 set, a failure on one column does not
        ' stop the others.
        Sql(Arregla_Sql("ALTER TABLE ARA ALTER COLUMN HUMARA DECIMAL"))
        Sql(Arregla_Sql("ALTER TABLE ARA ALTER COLUMN TEMARA DECIMAL"))
        Sql(Arregla_Sql("ALTER TABLE ARA ALTER COLUMN UPCARA DECIMAL"))
        Sql(Arregla_Sql("ALTER TABLE ARA ALTER COLUMN CA2ARA DECIMAL"))
        MiVersion = Nueva_Version_288
        Sql("UPDATE VERSION SET VER = '" & Nueva_Version_288 & "'")
        Abriendo.Text = "Nueva versión " & Nueva_Version_288 & " actualizada"
        Application.DoEvents()
    End Sub

End Class
