' Drives the maintenance form's activation, deactivation and close events, sharing module-level
' flags such as Saliendo, Activando_Pantalla, No_Hagas_Activated and No_Te_Salgas with the rest of
' the form. Activation re-checks idle lock, closes forms whose definition row was detached, runs
' the form's AATFRM actions and then Procesa_Envio. Closing first routes through the HER-SAL exit
' button, then runs ACIFRM actions and blocks exit while editing. Closing the initial screen ends
' the whole process after the device shutdown actions in Fin_Programa_Acciones.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Threading
Imports SigPlusNET
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing.Imaging
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Search
Imports MailKit.Security
Imports System.Data.OleDb
Imports WinSCP
Imports [Select].Pdf
Imports System.Management
Imports Newtonsoft.Json
Imports System.Net.Http
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The TAC-TEC screen only logs its activation and skips all other activation work.
    ''' </summary>
    Private Sub FR_MANT_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If Pantalla = "TAC-TEC" Then
            If Not Depura_Men Then
                Depura("#-ACTIVACION " & Pantalla)
            End If
            Exit Sub
        End If
        ' On the main or TPV-TAC-SN screen, a registered touch-keyboard form is minimized so it
        ' does not cover this one.
        If Pantalla = "TPV-TAC-SN" Or PantallaPrincipal Then
            If Glo_PantaTacTec > 0 Then
                Forms.Item(Glo_PantaTacTec).Panta.WindowState = FormWindowState.Minimized
            End If
        End If
        ' Remembers this form as "ID-" plus its IdPantalla, except for configuration screens
        ' (names starting U-CFG) and forms with no id.
        If Mid(Pantalla, 1, 5) <> "U-CFG" And IdPantalla <> 0 Then
            If Glo_PantaOriginal <> "ID-" & IdPantalla Then
                Glo_PantaOriginal = "ID-" & IdPantalla
            End If
        End If
        ' Idle lock: with BloqueoSegundos = 300 and the last key 400 seconds ago, 400 >= 300 asks
        ' for the password again. The password and message screens are exempt, so the prompt
        ' cannot trigger itself.
        If BloqueoSegundos <> 0 Then
            If Pantalla <> "U-USUPAS" And Pantalla <> "U-MENSTAC" Then
                Dim Segundos As Integer = DateDiff(DateInterval.Second, UltimoSegundoTecleado, Now)
                If Segundos >= BloqueoSegundos Then
                    Pide_Empleado_Password()
                End If
            End If
        End If

        ' A detached definition row means this form's record was removed. Its registry entry is
        ' cleared and Saliendo is set before Close so the closing handler lets it go.
        If Not Abriendo_Pantalla_Modal Then
            If Not IsNothing(Fila_Frm) Then
                If Fila_Frm(0).RowState = DataRowState.Detached Then
                    Es_Modi = False
                    Es_Alta = False
                    Forms(IdPantalla).Estado = ""
                    Forms(IdPantalla).Nombre = Nothing
                    Forms(IdPantalla).Panta = Nothing
                    Saliendo = True
                    Me.Close()
                    Me.Finalize()
                    Exit Sub
                End If
            End If
        End If

        ' One-shot flag: it is consumed here, and only Procesa_Envio runs on this activation.
        ' TPV-TAC-ME always takes the full path.
        If No_Hagas_Activated And Pantalla <> "TPV-TAC-ME" Then
            No_Hagas_Activated = False
            Procesa_Envio()
            Exit Sub
        End If
        ' Re-entrancy guard. Set before the work below and cleared at the end, so an activation
        ' raised by a dialog or action below returns early.
        If Activando_Pantalla Then Exit Sub
        Activando_Pantalla = True
        ' In design mode without SQL Server or a config connection string, the configuration
        ' connection is reopened. U-CFG builds it from CONFIG.MDB under Config_Path.
        If Glo_Diseño Then
            If Not SqlServer And String.IsNullOrEmpty(Config_ConnSql) Then
                If Pantalla = "U-CFG" Then
                    Conexion_Config(Genera_Cnn(Config_Path & "CONFIG.MDB"))
                Else
                    Conexion_Config()
                End If
            End If
        End If
        Pantalla_Activa = IdPantalla
        If Not Depura_Men Then
            If Not Glo_Desarrollo Then
                Depura("#-ACTIVACION " & Pantalla)
            End If
        End If
        ' AATFRM on the form's definition row holds the action script to run each time the form is
        ' activated.
        Dim Ac As String = Cadena(Fila_Frm(0)!AATFRM)
        If Ac <> "" Then
            Depura("     #### PROCESA ACCIONES AL ACTIVAR PANTALLA AATFRM ####")
            Procesa_Acciones(Ac)
        End If

        Saliendo = False
        ' On TPV-TAC, first tab, system mode "M", after the first load: if actions are pending and
        ' the DAC grid is empty, the form resets to table-query mode with table blank and number
        ' 0.
        If Pantalla = "TPV-TAC" Then
            If Tab_Act() = 0 Then
                If Par("TPVTACSIS") = "M" Then
                    If Not Primera_Carga Then
                        If Comm_Pantalla_Acciones <> "" Then
                            If GridDs(Gi("DAC")).Tables(0).Rows.Count = 0 Then
                                CType(Texto("OPERACION"), TextBox).Text = "CONSULTA MESAS"
                                CType(Texto("MESACAC"), TextBox).Text = ""
                                CType(Texto("NUMCAC"), TextBox).Text = "0"
                                Tab.SelectedIndex = 3 'Tab De Comandas
                            End If
                        End If
                    End If
                End If
            End If
            ' A pending REFRES command is consumed here, so later activations do not repeat it.
            If InStr(Comm_Pantalla_Acciones, "REFRES") > 0 Then
                Comm_Pantalla_Acciones = ""
            End If
        End If
        ' With Paint2 the pending command strings are saved for that system. Procesa_Envio runs
        ' only when Comm_Envio names this screen and contains "|1|"; otherwise it runs on every
        ' activation.
        If Glo_Sistema_Paint2 Then
            Sistema_Paint2_Comm_Envio = Comm_Envio
            Sistema_Paint2_Comm_Pantalla_Acciones = Comm_Pantalla_Acciones
            If InStr(Comm_Envio, Pantalla) > 0 And InStr(Comm_Envio, "|1|") > 0 Then
                Procesa_Envio()
            End If
        Else
            Depura("#-Procesa_Envio " & Pantalla)
            Procesa_Envio()
        End If
        ' Procesa_AtaFrm runs only on forms that have tabs.
        If Tabs > 0 Then
            Procesa_AtaFrm()
        End If
        Activando_Pantalla = False

    End Sub
    Private Sub FR_MANT_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        If Not Depura_Men Then
            If Not Glo_Desarrollo Then
                Depura("  #-DESACTIVACION " & Pantalla)
            End If
        End If
        ' Clearing the typed buffer keeps keystrokes from carrying over when another form gets
        ' focus.
        Texto_Tecleado = ""
    End Sub
#Disable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso del código
    Private Sub FR_MANT_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' While a named global process runs, no close is allowed, whatever the Saliendo state.
        If Glo_Proceso <> "" Then
            MsgBox("No se permite el cierre de esta ventana. El proceso " & Glo_Proceso & " no ha finalizado", MsgBoxStyle.SystemModal)
            e.Cancel = True
            Exit Sub
        End If
        ' First pass of a user close. The close is cancelled and delegated to the HER-SAL button.
        ' That button's handler may set Saliendo, which is the only way e.Cancel is turned back to
        ' False here.
        If Not Saliendo Then
            e.Cancel = True
            If Existe_Boton("HER-SAL") Then
                Boton_Click(Boton("HER-SAL"), e)
                If Cancela_Bot Then
                    e.Cancel = True
                Else
                    ' Screens listed in Pantallas_Ram stay loaded: they are minimized instead of
                    ' closed, unless IdPantalla is -1.
                    If Pantalla_En_Lista(Pantallas_Ram, Pantalla) And IdPantalla <> -1 Then
                        Me.WindowState = FormWindowState.Minimized
                    ElseIf Saliendo Then
                        e.Cancel = False
                    End If
                End If
            Else
                If Pantalla_En_Lista(Pantallas_Ram, Pantalla) And IdPantalla <> -1 Then
                    Me.WindowState = FormWindowState.Minimized
                Else
                    ' Without an exit button, Saliendo is set and Close is called again. That
                    ' re-enters this handler and goes to the exit path below.
                    Saliendo = True
                    Me.Close()
                End If
            End If
            Exit Sub
        End If


        ' Closing the initial screen is refused when Version7.Check_Pantallas returns False.
        If Pantalla = Pantalla_Inicial AndAlso Not Version7.Check_Pantallas() Then
            e.Cancel = True
            Exit Sub
        End If


        If Not Saliendo Then
            If Existe_Boton("HER-SAL") Then
                Dim BT As MiButton = Boton("HER-SAL")
                If BT.Visible = True And BT.Enabled = True Then
                    Boton_Click(Boton("HER-SAL"), e)
                    If Cancela_Bot Or (Pantalla_En_Lista(Pantallas_Ram, Pantalla) And IdPantalla <> -1) Then
                        e.Cancel = True
                    End If
                Else
                    MsgBox("No se permite cerrar desde aquí. Pulse el botón de salir.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                    e.Cancel = True
                End If
            Else
                MsgBox("Debe salir haciendo click en el botón correspondiente.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                e.Cancel = True
            End If
        Else
            ' An empty or detached definition row leaves the close uncancelled and skips the
            ' closing actions and edit checks.
            If Fila_Frm.Length = 0 OrElse Fila_Frm(0).RowState.ToString = "Detached" Then
                Exit Sub
            End If
            ' ACIFRM holds the action script run on exit. An action can set Cancela_Accion to veto
            ' the close, which also raises No_Te_Salgas2.
            Dim Ac As String = Cadena(Fila_Frm(0)!ACIFRM)
            If Ac <> "" Then
                If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                    Depura("     PROCESA ACCIONES CLOSING: " & Ac)
                End If
                Procesa_Acciones(Ac)
            End If

            ' Pending edits or inserts block the exit until the user saves or cancels.
            If Es_Modi Or Es_Alta Then
                MsgBox("Pulse Grabar o Cancelar antes de salir de esta pantalla", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                e.Cancel = True
            End If
            If Cancela_Accion Then
                Cancela_Accion = False
                e.Cancel = True
                No_Te_Salgas2 = True
            End If
        End If
        ' No_Te_Salgas is a one-shot veto set elsewhere: it cancels this close once and is reset.
        If No_Te_Salgas Then
            No_Te_Salgas = False
            e.Cancel = True
            No_Te_Salgas2 = True
        End If
        ' Saliendo is recomputed from the final cancel state, so a vetoed close leaves the form in
        ' its normal, non-exiting state.
        Saliendo = Not e.Cancel
        If Saliendo Then
            ' The clock tick handler is detached only when Quitar_Reloj_AlSalir asks for it.
            If Quitar_Reloj_AlSalir Then
                RemoveHandler Reloj.Tick, AddressOf Reloj_Tick
            End If
            If Pantalla = Pantalla_Inicial Then
                ' For users whose name starts with TAREAS, closing stops scheduled tasks. It is
                ' refused while a task runs. Otherwise a system-modal Yes/No question with a
                ' critical icon and No as default decides: Yes ends the process, No minimizes.
                If Mid(Glo_Usu, 1, 6) = "TAREAS" Then
                    If Ejecutando_Tarea Then
                        MsgBox("AVISO: " & Glo_Catalogo & " - " & Glo_Usu & " Ejecutando tareas ahora mismo. No puede cerrar la aplicación", MsgBoxStyle.Critical)
                        e.Cancel = True
                    Else
                        If MsgBoxResult.Yes = MsgBox("AVISO: " & Glo_Catalogo & " Si cierra esta pantalla dejarán de ejecutarse las tareas programadas." & Chr(13) & "¿Desea cerrar " & Glo_Catalogo & " - " & Glo_Usu & " de todos modos?", 4 + 16 + 256 + 4096) Then
                            End
                        Else
                            e.Cancel = True
                            Me.WindowState = FormWindowState.Minimized
                        End If
                    End If
                Else
                    ' Any other user closing the initial screen ends the whole process, after
                    ' Glo_Cerrando is set and the device shutdown actions run.
                    Glo_Cerrando = True
                    Fin_Programa_Acciones()
                    End
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same sequence as FR_MANT_Closing, except the RAM-screen test is a plain substring InStr and
    ''' a Cancela_Accion veto sets No_Te_Salgas instead of No_Te_Salgas2.
    ''' </summary>
    Private Sub FR_MANT_Closing_NO(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Glo_Proceso <> "" Then
            MsgBox("No se permite el cierre de esta ventana. El proceso " & Glo_Proceso & " no ha finalizado", MsgBoxStyle.SystemModal)
            e.Cancel = True
            Exit Sub
        End If
        If Not Saliendo Then
            e.Cancel = True
            If Existe_Boton("HER-SAL") Then
                Boton_Click(Boton("HER-SAL"), e)
                If Cancela_Bot Then
                    e.Cancel = True
                Else
                    If InStr(Pantallas_Ram, Pantalla) > 0 And IdPantalla <> -1 Then
                        Me.WindowState = FormWindowState.Minimized
                    ElseIf Saliendo Then
                        e.Cancel = False
                    End If
                End If
            Else
                If InStr(Pantallas_Ram, Pantalla) > 0 And IdPantalla <> -1 Then
                    Me.WindowState = FormWindowState.Minimized
                Else
                    Saliendo = True
                    Me.Close()
                End If
            End If
            Exit Sub
        End If


        If Pantalla = Pantalla_Inicial AndAlso Not Version7.Check_Pantallas() Then
            e.Cancel = True
            Exit Sub
        End If


        If Not Saliendo Then
            If Existe_Boton("HER-SAL") Then
                Dim BT As MiButton = Boton("HER-SAL")
                If BT.Visible = True And BT.Enabled = True Then
                    Boton_Click(Boton("HER-SAL"), e)
                    If Cancela_Bot Or (InStr(Pantallas_Ram, Pantalla) > 0 And IdPantalla <> -1) Then
                        e.Cancel = True
                    End If
                Else
                    MsgBox("No se permite cerrar desde aquí. Pulse el botón de salir.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                    e.Cancel = True
                End If
            Else
                MsgBox("Debe salir haciendo click en el botón correspondiente.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                e.Cancel = True
            End If
        Else
            If Fila_Frm.Length = 0 OrElse Fila_Frm(0).RowState.ToString = "Detached" Then
                Exit Sub
            End If
            Dim Ac As String = Cadena(Fila_Frm(0)!ACIFRM)
            If Ac <> "" Then
                If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
                    Depura("     PROCESA ACCIONES CLOSING: " & Ac)
                End If
                Procesa_Acciones(Ac)
            End If

            If Es_Modi Or Es_Alta Then
                MsgBox("Pulse Grabar o Cancelar antes de salir de esta pantalla", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                e.Cancel = True
            End If
            If Cancela_Accion Then
                Cancela_Accion = False
                e.Cancel = True
                No_Te_Salgas = True
            End If
        End If
        If No_Te_Salgas Then
            No_Te_Salgas = False
            e.Cancel = True
        End If
        Saliendo = Not e.Cancel
        If Saliendo Then
            If Quitar_Reloj_AlSalir Then
                RemoveHandler Reloj.Tick, AddressOf Reloj_Tick
            End If
            If Pantalla = Pantalla_Inicial Then
                If Mid(Glo_Usu, 1, 6) = "TAREAS" Then
                    If Ejecutando_Tarea Then
                        MsgBox("AVISO: " & Glo_Catalogo & " - " & Glo_Usu & " Ejecutando tareas ahora mismo. No puede cerrar la aplicación", MsgBoxStyle.Critical)
                        e.Cancel = True
                    Else
                        If MsgBoxResult.Yes = MsgBox("AVISO: " & Glo_Catalogo & " Si cierra esta pantalla dejarán de ejecutarse las tareas programadas." & Chr(13) & "¿Desea cerrar " & Glo_Catalogo & " - " & Glo_Usu & " de todos modos?", 4 + 16 + 256 + 4096) Then
                            End
                        Else
                            e.Cancel = True
                            Me.WindowState = FormWindowState.Minimized
                        End If
                    End If
                Else
                    Glo_Cerrando = True
                    Fin_Programa_Acciones()
                    End
                End If
            End If
        End If
    End Sub
#Enable Warning BC42105 ' La función no devuelve un valor en todas las rutas de acceso del código
    ''' <summary>
    ''' Whole-name match: a hit counts only if the characters beside it are not letters, digits, '-'
    ''' or '_'. "TPV-TAC" in "TPV-TAC|U-CFG" ends before '|', so True. "TAC" in "TPV-TAC-SN" is
    ''' preceded by '-', and no later hit exists, so False.
    ''' </summary>
    Private Function Pantalla_En_Lista(ByVal Lista As String, ByVal Nombre As String) As Boolean
        ' An empty name falls back to the plain InStr result.
        If String.IsNullOrEmpty(Nombre) Then Return InStr(Lista, Nombre) > 0
        Dim Pos As Integer = InStr(Lista, Nombre)
        Do While Pos > 0
            Dim Fin As Integer = Pos + Len(Nombre)
            ' Pos is 1-based from InStr while Lista(i) is 0-based, so Lista(Pos - 2) is the
            ' character before the hit and Lista(Fin - 1) the one after it.
            If (Pos = 1 OrElse Not Es_Car_Pantalla(Lista(Pos - 2))) AndAlso (Fin > Len(Lista) OrElse Not Es_Car_Pantalla(Lista(Fin - 1))) Then Return True
            ' Searching again from Pos + 1 finds overlapping or later occurrences after a rejected
            ' hit.
            Pos = InStr(Pos + 1, Lista, Nombre)
        Loop
        Return False
    End Function
    Private Function Es_Car_Pantalla(ByVal C As Char) As Boolean
        Return Char.IsLetterOrDigit(C) OrElse C = "-"c OrElse C = "_"c
    End Function
    ''' <summary>
    ''' Shuts down external devices before the process ends. DIBAL scale devices are closed when
    ''' BALPC selects them. When CASHLOGY1 is set, a close request is sent through the POSTMANPOS
    ''' action using parameters CASHLOGY1 and CASHLOGY2, followed by Version7.Retardo(5) before
    ''' returning.
    ''' </summary>
    Private Sub Fin_Programa_Acciones()
        If Par("BALPC") = "DIBAL" Then Dibal_Cierra_Dispositivos()
        If Par("CASHLOGY1") <> "" Then
            Procesa_Acciones("(FUN-POSTMANPOS=!P-CASHLOGY1/close|x-api-key;!P-CASHLOGY2|)")
            Version7.Retardo(5)
        End If

    End Sub

End Class
