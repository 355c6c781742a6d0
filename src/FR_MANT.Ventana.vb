' Window handlers for the maintenance form: minimizing, toggling maximized state, closing through
' the exit button's configured steps, opening remote help, and moving individual controls to new
' positions that are then stored. A right press on a control records the grab point in the shared
' Loc field and calls Mensaje_Objeto; a left press records Loc only on the panel, logo or message
' label. On mouse up over another control, the pointer offset from Loc moves the control's
' position, scaled by Resolu_Real. The result is written to matching CFGPRE rows through Graba or,
' when none match, straight to the LBL, TXT, BOT or LIS table, and Loc is then reset to zero.
Partial Public Class FR_MANT
    Inherits Form

#Disable Warning IDE0044   'Variable de solo lectura

    Private Sub Asistencia_Online(sender As Object, e As EventArgs)
        ' The whole parenthesised FUN-ABRE-EXPLO command, target included, is handed to
        ' Procesa_Funcion to interpret.
        Procesa_Funcion("(FUN-ABRE-EXPLO=www.soporte-remoto.example)")
    End Sub

    Private Sub MinimizaMe(sender As Object, e As EventArgs)
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub SalirMe(sender As Object, e As EventArgs)
        Dim Fun As String = ""
        ' Fun stays empty when no HER-SAL button exists, so the InStr test fails and the form
        ' closes straight away.
        If Existe_Boton("HER-SAL") Then Fun = Boton("HER-SAL").Acc
        If InStr(Fun, "FUN-CANCELABOT") > 0 Then
            Dim Sentencia() As String = Comun_Publico.Get_Partes(Fun)
            ' Get_Partes splits the action text into steps; the loop starts at index 1, so element
            ' 0 of the split is never run.
            For c = 1 To UBound(Sentencia)
                Resultado_Bot = Procesa_Funcion(Sentencia(c))
                ' If any step sets Cancela_Bot, the sub returns before the later steps, the flag
                ' resets and Close, so the form stays open.
                If Cancela_Bot Then Exit Sub
            Next
            ' Reached only after every step ran without cancelling.
            Haciendo_CancelaBot_Previo = False
        End If
        Saliendo = False
        Me.Close()
    End Sub

    Private Sub ObjetoMouseDown(sender As Object, e As MouseEventArgs)  'Me apunto el punto al que me van a llevar
        ' Loc holds the press point in the sender's own client coordinates, which ObjetoMouseUp
        ' compares with the release point.
        If e.Button = MouseButtons.Left And (sender.name = "MIPANEL" Or sender.name = "NUEVOLOGO" Or sender.name = "LBL_MENSOFYS") Then Loc = e.Location
        ' A right press anywhere except the panel and the form itself both arms the move and shows
        ' Mensaje_Objeto for that control.
        If e.Button = MouseButtons.Right And sender.name <> "MIPANEL" And sender.name <> "FR_MANT" Then
            Loc = e.Location
            Mensaje_Objeto(sender, Loc)
        End If
    End Sub

    Private Sub ObjetoMouseUp(sender As Object, e As MouseEventArgs)    'Alguien ha pinchado derecho mientras estaba quieto
        ' A zero Loc means no press was recorded or the last one was already used, so nothing
        ' moves; a press exactly at client point 0,0 is ignored the same way.
        If Loc.X = 0 And Loc.Y = 0 Then Exit Sub
        Dim Filtros() As DataRow
        Dim Z, D, Posi As Short
        Dim Cambio As Boolean
        Dim DesplY, DesplX As Integer
        ' The offset is press point minus release point, e.g. press at (10,5) and release at
        ' (40,25) give DesplX = -30 and DesplY = -20.
        DesplX = Loc.X - e.Location.X
        DesplY = Loc.Y - e.Location.Y
        ' The panel, logo and label handles are skipped here, so their Loc is neither applied nor
        ' cleared.
        If sender.NAME <> "MIPANEL" And sender.NAME <> "NUEVOLOGO" And sender.name <> "LBL_MENSOFYS" Then
            ' Subtracting the offset from the current location moves the control by the pointer
            ' travel: a control at (100,50) with the offsets above ends at (130,70).
            DesplX = sender.Location.X - DesplX
            DesplY = sender.Location.Y - DesplY
            ' Resolu_Real takes the axis letter, so each coordinate is converted before it is
            ' stored.
            DesplX = Resolu_Real(DesplX, PantaOriginalX, "X")
            DesplY = Resolu_Real(DesplY, PantaOriginalX, "Y")
            ' Cambio records whether any CFGPRE row took the new position; if none did, the
            ' control's base table is updated instead.
            Cambio = False
            ' The control kind is picked by the text of its type name, and each kind has its own
            ' key prefix and table.
            If InStr(UCase(sender.GetType.ToString), "MILABEL") > 0 Then
                ' Label keys use the control name from its fourth character on, so the key is
                ' LBL.<Pantalla>.<rest of name>.PO followed by anything.
                Filtros = DsCFGPRE.Tables(0).Select("CLACFGPRE LIKE 'LBL." & Pantalla & "." & Mid(sender.name, 4, Len(sender.name)) & ".PO*'")
                If UBound(Filtros) <> -1 Then
                    For Z = 0 To UBound(Filtros)
                        ' Posi finds the X marker in the key and D the first dot after it; with no
                        ' dot the coordinate is held in VALCFGPRE, otherwise it sits inside the
                        ' key text and the key is rebuilt around the new value.
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POXLBL")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplX
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POX." & DesplX & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            ' Each changed row is saved immediately, so a row whose key carries
                            ' both markers is passed to Graba twice.
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                        ' The same row is checked again for the Y marker, since one key can hold
                        ' either coordinate or both.
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POYLBL")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplY
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POY." & DesplY & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                    Next
                End If
                ' Apostrophes in the name and screen are doubled so they stay inside the SQL
                ' string literals; the label row is matched by the shortened name used for the
                ' keys.
                If Not Cambio Then Sql("UPDATE LBL SET POXLBL = " & DesplX & ", POYLBL = " & DesplY & " WHERE NOMLBL = '" & Replace(Mid(sender.name, 4, Len(sender.name)), "'", "''") & "' AND FRMLBL = '" & Replace(Pantalla, "'", "''") & "'", Config_ConnSql, False, True)
            End If
            ' Text boxes, buttons and grids repeat the label steps with the TXT, BOT and LIS
            ' prefixes, but they use the full control name in both the key and the table update.
            If InStr(UCase(sender.GetType.ToString), "MITEXTBOX") > 0 Then
                Filtros = DsCFGPRE.Tables(0).Select("CLACFGPRE LIKE 'TXT." & Pantalla & "." & sender.name & ".PO*'")
                If UBound(Filtros) <> -1 Then
                    For Z = 0 To UBound(Filtros)
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POXTXT")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplX
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POX." & DesplX & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POYTXT")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplY
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POY." & DesplY & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                    Next
                End If
                ' Falls back to the TXT table only when no configuration row was changed.
                If Not Cambio Then Sql("UPDATE TXT SET POXTXT = " & DesplX & ", POYTXT = " & DesplY & " WHERE NOMTXT = '" & Replace(CStr(sender.NAME), "'", "''") & "' AND FRMTXT = '" & Replace(Pantalla, "'", "''") & "'", Config_ConnSql, False, True)
            End If
            If InStr(UCase(sender.GetType.ToString), "MIBUTTON") > 0 Then
                Filtros = DsCFGPRE.Tables(0).Select("CLACFGPRE LIKE 'BOT." & Pantalla & "." & sender.name & ".PO*'")
                If UBound(Filtros) <> -1 Then
                    For Z = 0 To UBound(Filtros)
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POXBOT")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplX
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POX." & DesplX & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POYBOT")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplY
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POY." & DesplY & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                    Next
                End If
                ' Falls back to the BOT table only when no configuration row was changed.
                If Not Cambio Then Sql("UPDATE BOT SET POXBOT = " & DesplX & ", POYBOT = " & DesplY & " WHERE NOMBOT = '" & Replace(CStr(sender.NAME), "'", "''") & "' AND FRMBOT = '" & Replace(Pantalla, "'", "''") & "'", Config_ConnSql, False, True)
            End If
            If InStr(UCase(sender.GetType.ToString), "MIDATAGRID") > 0 Then
                Filtros = DsCFGPRE.Tables(0).Select("CLACFGPRE LIKE 'LIS." & Pantalla & "." & sender.name & ".PO*'")
                If UBound(Filtros) <> -1 Then
                    For Z = 0 To UBound(Filtros)
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POXLIS")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplX
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POX." & DesplX & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                        Posi = InStr(Filtros(Z).Item("CLACFGPRE"), "POYLIS")
                        If Posi > 0 Then
                            D = InStr(Posi, Filtros(Z).Item("CLACFGPRE"), ".")
                            If D = 0 Then
                                Filtros(Z).Item("VALCFGPRE") = DesplY
                            Else
                                Filtros(Z).Item("CLACFGPRE") = Cadena(Mid(Filtros(Z).Item("CLACFGPRE"), 1, Posi) & "POY." & DesplY & Mid(Filtros(Z).Item("CLACFGPRE"), D, Len(Filtros(Z).Item("CLACFGPRE"))))
                            End If
                            Cambio = True
                            Graba("CFGPRE", Filtros(Z), "S", "", False, "", "", "", "", "")
                        End If
                    Next
                End If
                ' Falls back to the LIS table only when no configuration row was changed.
                If Not Cambio Then Sql("UPDATE LIS SET POXLIS = " & DesplX & ", POYLIS = " & DesplY & " WHERE NOMLIS = '" & Replace(CStr(sender.NAME), "'", "''") & "' AND FRMLIS = '" & Replace(Pantalla, "'", "''") & "'", Config_ConnSql, False, True)
            End If
            ' Clearing Loc uses up the grab, so a later mouse up without a new press exits at the
            ' first check.
            Loc.X = 0
            Loc.Y = 0
            Titulo_Pantalla("")
        End If
    End Sub

    Private Sub MiPanel_DoubleClick(sender As Object, e As EventArgs)
        ' Only a maximized window goes back to Normal; Normal and Minimized both go to Maximized.
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
        Else
            Me.WindowState = FormWindowState.Maximized
        End If
    End Sub

End Class
