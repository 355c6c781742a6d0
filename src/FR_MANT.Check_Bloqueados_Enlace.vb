' Drops from the caller's dataset every document another user has locked, warning about each one
' first.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Region "Check_Bloqueados"
    Private Sub Check_Bloqueados_Enlace(Cdc_Ini As String, Tip_Ini As String, Panta_Enlace As Boolean, ByRef DsIni As DataSet)

        Dim Dr_Bloq2 As DataRow
        Dim DsBloq As DataSet
        Dim drr As DataRow()
        ' Quotes are doubled so the file and type codes fit inside the SQL literals.
        DsBloq = Datos.Sel("SELECT USUBLQ,NUMBLQ" & _
                               " FROM BLQ" & _
                               " WHERE FICBLQ = '" & Replace(Cdc_Ini, "'", "''") & "' AND TIPBLQ = '" & Replace(Tip_Ini, "'", "''") & "'", "", "", False, False, "", "", False)
        For Each Dr_Bloq2 In DsBloq.Tables(0).Rows
            ' The column name is built from the file code, so a code "FAC" compares column NUMFAC
            ' with the locked number.
            drr = DsIni.Tables(0).Select("NUM" & Cdc_Ini & " = " & Dr_Bloq2("NUMBLQ"))
            If UBound(drr) <> -1 Then
                MsgBox("AVISO: El documento " & Dr_Bloq2("NUMBLQ") & " está siendo editado por el usuario " & Dr_Bloq2("USUBLQ") & Chr(13) & "No será tenido en cuenta para el enlace", vbCritical)
                ' Only the first matching row is removed, directly from the caller's table.
                DsIni.Tables(0).Rows.Remove(drr(0))
            End If

        Next
    End Sub
#End Region
End Class
