' Handles the form's button clicks, tab changes and list-grid events. Boton_Click passes each
' click through an idle-lock check, a running-process check, an optional per-button password and
' optional FUN-CANCELABOT pre-actions. It then dispatches the built-in HER- button names to
' navigation, editing, printing, sending and exit routines. Finally it runs the button's
' configured actions and opens any linked screen through the shared Comm_ fields of Comun_Publico.
' A tab change reuses the same idle check, copies the current list row when the data is not yet
' loaded, and runs the screen's ATAFRM actions. The grid handlers keep keyboard focus on the
' LISCTR text box.
Imports System.Drawing.Design
Imports Newtonsoft.Json.Linq
Imports System.ServiceProcess
Imports Gma.QrCodeNet.Encoding
Imports System.Drawing.Imaging
Imports System.Windows.Input
Imports System.Management
Imports [Select].Pdf
Imports System.Drawing.Text
Imports System.Net.Http
Imports System
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Linq
Imports core = Microsoft.Kiota.Abstractions

Partial Public Class FR_MANT : Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Every configured button is routed here. A MiButton's Nombre, Pas, Ac1, Enl, Acc and Cam
    ''' properties decide what the click does. The steps run in a fixed order, and several Exit Sub
    ''' points stop the click before the final link and actions block.
    ''' </summary>
    Private Sub Boton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Er As Boolean
        Dim J As Int16
        Dim Cnf, Men, Enl, Acc, Cam As String
        Dim Fun() As String
        Dim Fun_Previa As Boolean
        Dim Es_Navegador As Boolean = False
        ' The implicit conversion means a sender that is not a MiButton throws here. A Nothing
        ' sender leaves bt Nothing, and the whole body is then skipped by the next check.
        Dim bt As MiButton = sender
        If Not sender Is Nothing Then
            Ultimo_Label_Animado = ""
            Ultimo_Texto_Animado = ""

            ' Idle lock, skipped on the U-USUPAS and U-MENSTAC screens. For example, with
            ' BloqueoSegundos = 60 and the last key 75 seconds ago, 75 >= 60 calls
            ' Pide_Empleado_Password before the click goes on. A BloqueoSegundos of 0 disables the
            ' check.
            If Not Comun_Publico.BloqueoSegundos = 0 Then
                If Pantalla <> "U-USUPAS" And Not Pantalla = "U-MENSTAC" Then
                    If CInt((DateTime.Now - Comun_Publico.UltimoSegundoTecleado).TotalSeconds) >= Comun_Publico.BloqueoSegundos Then
                        Pide_Empleado_Password()
                    End If
                End If
            End If
            ' Ultimo_Boton is stored before the Glo_Proceso check, so a refused click is still
            ' recorded as the last button.
            Ultimo_Boton = bt.Nombre
            ' A non-empty Glo_Proceso names a process that is still running, so the click is
            ' refused with a system-modal message box (style 4096).
            If Not Glo_Proceso = "" Then
                MsgBox("Operación no permitida. El proceso " & Glo_Proceso & " no ha finalizado", 4096)
                Exit Sub
            End If
            If Not sender Is Nothing Then
                ' Only buttons found by Existe_Boton, plus ACERCADE, are processed, and only while
                ' enabled. HER-ENV is also ignored while Enviable is False.
                If Existe_Boton(bt.Nombre) OrElse bt.Nombre = "ACERCADE" Then
                    If bt.Enabled Then
                        If Not (bt.Nombre = "HER-ENV" And Enviable = False) Then
                            Comun_Publico.Depura("     Botón: " & bt.Nombre, False)
                            ' Saliendo is set before the dispatch, so it stays True even when
                            ' HER-SAL later refuses to leave the screen.
                            If bt.Nombre = "HER-SAL" Or bt.Nombre = "HER-ENV" Then Saliendo = True
                            If bt.Nombre = "HER-MIN" Then WindowState = FormWindowState.Minimized
                            ' The Finally block runs on every path, so Er always ends True here,
                            ' and Last_Hora_Actividad is stamped as activity for each processed
                            ' click.
                            Try
                                Dim Tipo_Evento As String = e.GetType().Name
                            Catch ex As NullReferenceException
                                Er = False
                            Finally
                                Er = True
                                Last_Hora_Actividad = DateTime.Now()
                            End Try
                            ' Pas is the button's password. When it is set, the answer from the
                            ' U-PASSWORD data screen must match, or the click ends. In development
                            ' mode (Glo_Desarrollo or Glo_DesarrolloBraletro) a mismatch is
                            ' ignored, except on screens starting with U-CFG.
                            ' Preguntando_Passowrd_Boton is True only while asking and is cleared
                            ' on both paths.
                            Men = bt.Pas
                            If Not Men = "" Then
                                Preguntando_Passowrd_Boton = True
                                If (Procesa_Funcion("(FUN-PIDE-DATOS=U-PASSWORD||)") <> Men) And Not ((Glo_Desarrollo Or Glo_DesarrolloBraletro) And Mid(Pantalla, 1, 5) <> "U-CFG") Then
                                    Preguntando_Passowrd_Boton = False
                                    Exit Sub
                                Else
                                    Preguntando_Passowrd_Boton = False
                                End If
                            End If
                            Cnf = bt.Ac1
                            Enl = bt.Enl
                            Dim Abre_Modal = False
                            ' Enl may carry options after a pipe. Field 1 of Get_Campos becomes
                            ' the linked screen, and field 2 equal to MODAL makes that screen open
                            ' modally.
                            If Strings.InStr(Enl, "|") > 0 Then
                                Dim Cnf_Campos() As String = Get_Campos(Enl)
                                Enl = Cnf_Campos(1)
                                If Cnf_Campos(2) = "MODAL" Then Abre_Modal = True
                            End If
                            Acc = bt.Acc
                            Cam = bt.Cam
                            ' An empty Cam is borrowed from a paired button. For CONSCLI, Cam
                            ' comes from ABRECLI. If that leaves it empty, the CON rule also
                            ' applies and tries Replace("CONSCLI", "CON", "ABR") = "ABRSCLI".
                            If Cam = "" And Mid(bt.Nombre, 1, 4) = "CONS" Then
                                If Existe_Boton(Replace(bt.Nombre, "CONS", "ABRE")) Then Cam = Boton(Replace(bt.Nombre, "CONS", "ABRE")).Cam
                            End If
                            If Cam = "" And Mid(bt.Nombre, 1, 3) = "CON" Then
                                If Existe_Boton(Replace(bt.Nombre, "CON", "ABR")) Then Cam = Boton(Replace(bt.Nombre, "CON", "ABR")).Cam
                            End If
                            ' InStr is a substring test against the comma list. When neither
                            ' adding (Es_Alta) nor Datos_ok holds, Copy_Dt_Mk(True, True) runs
                            ' first. It can set Cancela_Bot, which stops the click. The flag is
                            ' reset before returning so the next click is not blocked.
                            If Strings.InStr("HER-IM1,HER-IM2,HER-MOD,HER-BAJ", bt.Nombre) > 0 Then
                                If Not Es_Alta And Not Datos_ok Then
                                    Copy_Dt_Mk(True, True)
                                    If Cancela_Bot = True Then
                                        Cancela_Bot = False
                                        Exit Sub
                                    End If
                                End If
                            End If
                            ' Fun_Previa records that Acc already ran as pre-actions. HER-ALT and
                            ' the final block check it and do not run Acc a second time.
                            Fun_Previa = False
                            Fun = Comun_Publico.Get_Partes(Acc)
                            Cancela_Bot = False
                            ' When Acc contains FUN-CANCELABOT, every part from index 1 to UBound
                            ' runs before the dispatch, with Haciendo_CancelaBot_Previo set. Any
                            ' part that sets Cancela_Bot aborts the click, and the last result is
                            ' kept in Resultado_Bot.
                            If Strings.InStr(Acc, "FUN-CANCELABOT") > 0 Then
                                Fun_Previa = True
                                Haciendo_CancelaBot_Previo = True
                                For J = 1 To UBound(Fun)
                                    Resultado_Bot = Procesa_Funcion(Fun(J))
                                    If Cancela_Bot = True Then
                                        ' Er is True at this point, so Cancela_Bot is cleared
                                        ' before the early return.
                                        Cancela_Bot = Not Er
                                        Haciendo_CancelaBot_Previo = False
                                        Exit Sub
                                    End If
                                Next
                                Haciendo_CancelaBot_Previo = False
                            End If
                            ' Built-in names. Cases that end with Exit Sub skip the final link and
                            ' actions block, and all other cases fall through to it.
                            Select Case bt.Nombre
                                ' The COPIAS text is shared through Comm_Par4. With no configured
                                ' actions, Condicion_Clave receives Cad_Campos and Cad_Texto.
                                ' Report Fic & "_010.RPT" is printed only when Cad_Texto is not
                                ' empty by Nada, and the call is wrapped in Rarena and Rnormal.
                                Case "HER-IM1"
                                    Dim Ck_Imp As String = TextoText("COPIAS")
                                    Comun_Publico.Comm_Par4 = Ck_Imp
                                    If Acc = "" Then
                                        Dim Cad_Campos As String = ""
                                        Dim Cad_Texto As String = ""
                                        Condicion_Clave(True, Cad_Campos, Cad_Texto, "", False)
                                        If Not Nada(Cad_Texto, False) Then
                                            Rarena()
                                            Imprime(Fic & "_010.RPT", Cad_Campos, Cad_Texto, "", "", "", Ck_Imp, False, "", "", "", False, -1)
                                            Rnormal()
                                        End If
                                    End If
                                ' Same as HER-IM1, but passes the pattern Fic & "*.RPT" and has no
                                ' Rarena/Rnormal wrapping.
                                Case "HER-IM2"
                                    Dim Ck_Imp As String = TextoText("COPIAS")
                                    Comun_Publico.Comm_Par4 = Ck_Imp
                                    If Acc = "" Then
                                        Dim Cad_Campos As String = ""
                                        Dim Cad_Texto As String = ""
                                        Condicion_Clave(True, Cad_Campos, Cad_Texto, "", False)
                                        If Not Nada(Cad_Texto, False) Then
                                            Imprime(Fic & "*.RPT", Cad_Campos, Cad_Texto, "", "", "", Ck_Imp, False, "", "", "", False, -1)
                                        End If
                                    End If
                                ' On M-TPV screens and the listed screens, FUN-IMPRIMEREG is tried
                                ' first, and an answer of "SI" ends the click. The list test is a
                                ' substring match, so Pantalla "M-CAC" also matches inside
                                ' "M-CACT". Otherwise the click ends in Buscar.
                                Case "HER-IMP"
                                    Imprimiendo = True
                                    If Mid(Pantalla, 1, 5) = "M-TPV" Or InStr("M-CRC,M-CPC,M-CAC,M-CACT,M-CFC,M-CRP,M-CPP,M-CAP,M-CFP,M-CAC-AGRO,M-CAP-AGRO,M-CFC-AGRO,M-CFP-AGRO,M-CPC-ALA,M-CAC-FRUT,M-CFC-FRUT", Pantalla) > 0 Then
                                        Dim Imp As String = Procesa_Funcion("(FUN-IMPRIMEREG=)")
                                        If Imp = "SI" Then Exit Sub
                                    End If
                                    ' Procesando_Acciones is cleared only when the click is not
                                    ' part of actions queued through Comm_Pantalla_Acciones, so
                                    ' that outer run keeps its flag.
                                    If Not Procesando_Comm_Pantalla_Acciones Then
                                        Procesando_Acciones = False
                                    End If
                                    Call Buscar()
                                Case "HER-BUS"
                                    If Not Procesando_Comm_Pantalla_Acciones Then
                                        Procesando_Acciones = False
                                    End If
                                    Call Buscar()
                                ' Acc runs before Aceptar but is not cleared. The final block can
                                ' therefore pass it to Procesa_Acciones again, unless Fun_Previa
                                ' is set or Loc_Acciones takes that path.
                                Case "HER-ACE"
                                    If Not Acc = "" Then
                                        Procesa_Acciones(Acc)
                                    End If
                                    Call Aceptar("", "", "")
                                ' Acc runs before Cancelar, and the Exit Sub keeps the final block
                                ' from repeating it.
                                Case "HER-CAN"
                                    If Not Acc = "" Then
                                        Procesa_Acciones(Acc)
                                    End If
                                    Call Cancelar()
                                    Exit Sub
                                ' The navigation buttons move the record, then fall through so any
                                ' link or actions of the button still run.
                                Case "HER-PRI"
                                    MoveFirst()
                                Case "HER-ANT"
                                    MovePrevious()
                                Case "HER-SIG"
                                    MoveNext()
                                Case "HER-ULT"
                                    Call MoveLast()
                                ' Altas runs before Acc, and Acc is skipped when it already ran as
                                ' pre-actions.
                                Case "HER-ALT"
                                    Altas()
                                    If Not Acc = "" And Not Fun_Previa Then
                                        Procesa_Acciones(Acc)
                                    End If
                                    Exit Sub
                                Case "HER-BAJ"
                                    Bajas(Acc, False, False)
                                    Exit Sub
                                Case "HER-MOD"
                                    Modifica()
                                Case "HER-GRA"
                                    ' Ha_Grabado keeps the result of Graba_Datos for later checks.
                                    Ha_Grabado = Graba_Datos(Acc)
                                    Exit Sub
                                ' Acc runs and is cleared here so the final block does not repeat
                                ' it.
                                Case "HER-ENV"
                                    If Not Acc = "" Then
                                        Procesa_Acciones(Acc)
                                        Acc = ""
                                    End If
                                    ' A click with Enviable False was ignored earlier, so the Else
                                    ' branch is reached only if the actions above changed
                                    ' Enviable. The TACTEC flags are reset only when both are set.
                                    If Enviable Then
                                        If (Comun_Publico.Glo_PulsandoTeclaTACTEC And Comun_Publico.Glo_AbriendoPantaPorTeclaTACTEC) Then
                                            Comun_Publico.Glo_PulsandoTeclaTACTEC = False
                                            Comun_Publico.Glo_AbriendoPantaPorTeclaTACTEC = False
                                        End If
                                        Envia()
                                    Else
                                        ' Without Enviable, a screen with HER-GRA saves with no
                                        ' extra actions, leaves edit or add mode, and records
                                        ' itself in Last_Pantalla. A screen in Pantallas_Ram with
                                        ' IdPantalla not -1 is hidden, or minimized when either
                                        ' Empresa check holds. Any other screen is closed, after
                                        ' Controla when it is the initial screen.
                                        If Existe_Boton("HER-GRA") Then
                                            Ha_Grabado = Graba_Datos("")
                                            If Es_Modi Or Es_Alta Then Call Cancelar()
                                            Comun_Publico.Last_Pantalla = Pantalla
                                            If Pantalla_En_Lista(Comun_Publico.Pantallas_Ram, Pantalla) And Not IdPantalla = -1 Then
                                                If Not (Empresa("JALTEDOR") Or Empresa("NORRALIN")) Then
                                                    Me.Visible = False
                                                Else
                                                    WindowState = FormWindowState.Minimized
                                                End If
                                            Else
                                                If Pantalla = Comun_Publico.Pantalla_Inicial Then
                                                    Controla("Finaliza Jalmera")
                                                End If
                                                Call Close()
                                            End If
                                            Exit Sub
                                        End If
                                    End If
                                Case "HER-AYU"
                                    ' The button's Acc text is passed to Comun_Publico.Ayuda.
                                    Comun_Publico.Ayuda(Acc)
                                Case "HER-SAL"
                                    ' Leaving during edit or add is refused. The buttons to press
                                    ' are animated, a critical system-modal message is shown (16 +
                                    ' &H1000), focus returns to Ultimo_Txt, and Cancela_Bot is
                                    ' set. No Exit Sub follows, so the final block still runs.
                                    If Es_Modi Or Es_Alta Then
                                        If Es_Modi Then
                                            If Boton("HER-CAN").Enabled Then
                                                Animacion_Boton("HER-CAN")
                                                Animacion_Boton("HER-GRA")
                                                MsgBox("Pulse Cancelar (no grabar cambios) o Grabar (modificaciones de " & Fi1Frm & ") antes de salir de esta pantalla", 16 + &H1000)
                                            Else
                                                Animacion_Boton("HER-GRA")
                                                MsgBox("Pulse Grabar (modificaciones de " & Fi1Frm & ")  antes de salir de esta pantalla", 16 + &H1000)
                                            End If
                                        End If
                                        ' In add mode, an enabled HER-ENV is suggested first.
                                        ' Otherwise the message offers Cancelar, adding Grabar
                                        ' when HER-CAN is enabled, and HER-GRA is animated in
                                        ' either case. On Glo_Pda the text is shown through the
                                        ' U-MEN-PDAT screen instead of a message box.
                                        If Es_Alta Then
                                            Dim Alta_Post_Con_Envia As Boolean = False
                                            Men = ""
                                            If Existe_Boton("HER-ENV") Then
                                                If Boton("HER-ENV").Enabled Then
                                                    Men = "Pulse Enviar ( " & Fi1Frm & ") "
                                                    Animacion_Boton("HER-ENV")
                                                    Alta_Post_Con_Envia = True
                                                End If
                                            End If
                                            If Not Alta_Post_Con_Envia Then
                                                Men = "Cancelar (finalizar proceso de altas)"
                                                If Existe_Boton("HER-CAN") Then
                                                    If Boton("HER-CAN").Enabled Then
                                                        Animacion_Boton("HER-CAN")
                                                        Men += " o Grabar (nuevo " & Fi1Frm & ")"
                                                    End If
                                                End If
                                                Animacion_Boton("HER-GRA")
                                            End If
                                            Men = Men & " antes de salir de esta pantalla"
                                            If Glo_Pda Then
                                                Abre_Pantalla("U-MEN-PDAT", "(FUN-ASIGNACION=TITULO|******** AVISO ********)(FUN-ASIGNACION=MENSAJE|" & Men & ")", False, True)
                                            Else
                                                MsgBox(Men, 16)
                                            End If
                                        End If
                                        If Existe_Texto(Ultimo_Txt) Then Texto(Ultimo_Txt).Focus()
                                        Cancela_Bot = True
                                    Else
                                        ' A normal exit runs and clears Acc first. A Pantallas_Ram
                                        ' screen with IdPantalla not -1 then runs the ACIFRM
                                        ' actions of its form row. The initial screen ends the
                                        ' program through Fin_Programa_Acciones and End before
                                        ' Cancela_Accion is checked. Other screens stay open if
                                        ' those actions set Cancela_Accion, or are hidden
                                        ' otherwise.
                                        If Not Acc = "" Then
                                            Procesa_Acciones(Acc)
                                            Acc = ""
                                        End If
                                        Comun_Publico.Last_Pantalla = Pantalla
                                        If Pantalla_En_Lista(Comun_Publico.Pantallas_Ram, Pantalla) And Not IdPantalla = -1 Then
                                            If Not (Empresa("JALTEDOR") Or Empresa("NORRALIN")) Then
                                                Cancela_Accion = False
                                                Acc = Cadena((Fila_Frm(0)!ACIFRM))
                                                If Not Acc = "" Then
                                                    Fun_Previa = True
                                                    If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic = True Then
                                                        Comun_Publico.Depura("     PROCESA ACCIONES CLOSING: " & Acc, False)
                                                    End If
                                                    Procesa_Acciones(Acc)
                                                End If
                                                If Pantalla = Comun_Publico.Pantalla_Inicial Then
                                                    Fin_Programa_Acciones()
                                                    End
                                                End If
                                                If Cancela_Accion Then Exit Sub
                                                Me.Visible = False
                                            Else
                                                WindowState = FormWindowState.Minimized
                                            End If
                                        Else
                                            ' A screen outside Pantallas_Ram is closed, and
                                            ' Controla runs first when it is the initial screen.
                                            If Pantalla = Comun_Publico.Pantalla_Inicial Then
                                                Controla("Finaliza Jalmera")
                                            End If
                                            Call Close()
                                            Exit Sub
                                        End If
                                    End If
                            End Select
                            ' Final block, entered only when the button still has a link or
                            ' actions. Cnf (Ac1) runs first. A translated Acc is queued in
                            ' Loc_Acciones only when both a link and actions exist and
                            ' Loc_Acciones holds neither BOT-HER-ALT nor FRM-.
                            If Not Enl = "" Or Not Acc = "" Then
                                If Not Nada(Cnf, False) Then Procesa_Acciones(Cnf)
                                If InStr(Loc_Acciones, "BOT-HER-ALT") = 0 And InStr(Loc_Acciones, "FRM-") = 0 Then
                                    If Not Enl = "" And Not Acc = "" Then Loc_Acciones = Traduce_Campos(Acc, False)
                                End If
                                If Not Enl = "" Then
                                    ' The translated link goes through Sustituye_Pantalla.
                                    ' Comm_Envio joins caller, target, 0 and Cam with pipes. For
                                    ' example, M-ABC opening M-XYZ with Cam "CLI" gives
                                    ' "M-ABC|M-XYZ|0|CLI".
                                    Comun_Publico.Comm_Pantalla = Comun_Publico.Sustituye_Pantalla(Traduce_Campos(Enl, False))
                                    If Not Comun_Publico.Comm_Pantalla = "" Then
                                        Comun_Publico.Comm_Envio = Pantalla & "|" & Comun_Publico.Comm_Pantalla & "|0|" & Cam
                                        If Comun_Publico.Susti_Frm = True Then Comun_Publico.Comm_Envio = Comun_Publico.Sustituye_Pantalla(Comun_Publico.Comm_Envio)
                                    End If
                                End If
                                ' Queued Loc_Acciones move to Comm_Pantalla_Acciones for the
                                ' opened screen and are cleared, so they are not reused by the
                                ' next click. Without a queue, Acc runs here unless it already ran
                                ' as pre-actions.
                                Comun_Publico.Comm_Enfoque = ""
                                If Not Loc_Acciones = "" Then
                                    Comun_Publico.Comm_Pantalla_Acciones = Loc_Acciones
                                    Loc_Acciones = ""
                                Else
                                    If Not Acc = "" And Not Fun_Previa Then
                                        Resultado_Bot = Procesa_Acciones(Acc)
                                    End If
                                End If
                                ' The screen is opened here only when Acc has no FUN-ABRE-PANTA.
                                ' U-CFG opens only in Glo_Diseño mode and always non-modally.
                                ' Other screens use Abre_Modal, and after a modal open the focus
                                ' goes back to Ultimo_Txt.
                                If Not Enl = "" And InStr(Acc, "FUN-ABRE-PANTA") = 0 Then
                                    If Comun_Publico.Comm_Pantalla = "U-CFG" Then
                                        If Not Glo_Diseño Then
                                            MsgBox("AVISO: Tiene que estar en modo diseño para entrar en esta pantalla", 4096)
                                            Exit Sub
                                        End If
                                        Abre_Form(Comun_Publico.Comm_Pantalla, False, False)
                                    Else
                                        If Es_Navegador = True And Empresa("MATRIC") Then
                                            If Pantalla = "M-CAS" And bt.Nombre = "ABRE-CUE" Then
                                                If Not wilcard(TextoText("CUEDAS")) = True Then
                                                    If Not Existe_Mae(TextoText("CUEDAS")) And Not Nada(TextoText("CUEDAS"), False) Then
                                                        Texto("CUEDAS").Text = ""
                                                        Abre_Modal = True
                                                    End If
                                                End If
                                                If wilcard(Texto("CUEDAS").Text) = True Then
                                                    Abre_Modal = True
                                                End If
                                            End If
                                        End If
                                        Abre_Form(Comun_Publico.Comm_Pantalla, False, Abre_Modal)
                                        If Abre_Modal = True Then
                                            If Not Ultimo_Txt = "" Then Texto(Ultimo_Txt).Focus()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only sets Permite_ActivaTab_Teclado.
    ''' </summary>
    Private Sub TabPage_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Permite_ActivaTab_Teclado = True
    End Sub

    ''' <summary>
    ''' Same idle lock as Boton_Click, but the tab change also resets UltimoSegundoTecleado, so it
    ''' counts as activity. P is Tab_Act() + 1, so a Tab_Act of 0 gives P = 1, the tab where the
    ''' list row is reselected.
    ''' </summary>
    Private Sub TabControl_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim P As Short
        If Not Comun_Publico.BloqueoSegundos = 0 Then
            If Pantalla <> "U-USUPAS" And Not Pantalla = "U-MENSTAC" Then
                If CInt((DateTime.Now - Comun_Publico.UltimoSegundoTecleado).TotalSeconds) >= Comun_Publico.BloqueoSegundos Then
                    Pide_Empleado_Password()
                End If
            End If
        End If
        Comun_Publico.UltimoSegundoTecleado = DateTime.Now
        P = Tab_Act() + 1
        ' With a list and no search running, data that is not loaded and not being added is copied
        ' from the current row through Copy_Dt_Mk(True, False) when moving to any tab but P = 1.
        ' An empty ListaDs shows the selection error, silently when Sin_Licencia. That early exit
        ' also skips Enfoca_Lista and Procesa_AtaFrm.
        If Hay_Lista And Not Buscando Then
            If Not Datos_ok And Not Es_Alta Then
                If ListaDs.Tables.Count = 0 Then
                    If Sin_Licencia Then
                        Exit Sub
                    Else
                        MsgBox("Selección de datos incorrecta en 'Selecciona'", 4096)
                    End If
                    Exit Sub
                Else
                    If Not P = 1 And ListaDs.Tables(0).Rows.Count > 0 Then
                        Copy_Dt_Mk(True, False)
                    End If
                End If
            End If
            ' Returning to tab 1 reselects the grid's current row, but only when rows exist and
            ' CurrentRowIndex is not -1.
            If P = 1 Then
                If ListaDs.Tables.Count = 0 Then
                    MsgBox("Selección de datos incorrecta en 'Selecciona'", 4096)
                    Exit Sub
                Else
                    If ListaDs.Tables(0).Rows.Count > 0 Then
                        If Lista.CurrentRowIndex > -1 Then
                            Lista.Select(Lista.CurrentRowIndex)
                        End If
                    End If
                End If
            End If
        End If
        ' After the list is focused, the ATAFRM actions run on every tab change that was not
        ' stopped above.
        Enfoca_Lista()
        Procesa_AtaFrm()
    End Sub

    ''' <summary>
    ''' ATAFRM comes from the first Fila_Frm row, and an empty value does nothing. A part starting
    ''' with the 15-character prefix FUN-SI-ES-PEST= is split into a tab number and an action. The
    ''' action runs only when Val(number) equals Tab_Act() + 1, so "FUN-SI-ES-PEST=2|X" runs X only
    ''' on the second tab. Every other part runs unconditionally, and Procesando_AtaFrm is True only
    ''' during the loop.
    ''' </summary>
    Private Sub Procesa_AtaFrm()
        Dim Ata_Frm As String = Cadena((Fila_Frm(0)!ATAFRM))
        If Not Ata_Frm = "" Then
            Procesando_AtaFrm = True
            Comun_Publico.Depura("     #### PROCESA ACCIONES AL CAMBIAR DE TAB ATAFRM ####", False)
            Dim Fun() As String = Comun_Publico.Get_Partes(Ata_Frm)
            Dim Campos() As String
            Dim W As Short
            Dim Accion As String
            For W = 1 To UBound(Fun)
                Accion = Fun(W)
                If Mid(Accion, 1, 15) = "FUN-SI-ES-PEST=" Then
                    Campos = Comun_Publico.Get_Campos(Mid(Accion, 16, Len(Accion)))
                    If Val(Campos(1)) = Tab_Act() + 1 Then
                        Procesa_Acciones(Campos(2))
                    End If
                Else
                    Procesa_Acciones(Accion)
                End If
            Next
            Procesando_AtaFrm = False
        End If
    End Sub

    ''' <summary>
    ''' Focus is redirected to the LISCTR text box so keys go there. The flag is set after the Focus
    ''' call, so if that call raises Lista_Leave, the True set here is what remains.
    ''' </summary>
    Private Sub Lista_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        Texto("LISCTR").Focus()
        Estaba_En_Lista = True
    End Sub

    Private Sub Lista_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        Estaba_En_Lista = False
    End Sub

    Private Sub Lista_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Texto("LISCTR").Focus()
    End Sub

    Private Sub Lista_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Focus moves first, then a left click on a column header clears Datos_ok. A header click
        ' can re-sort the DataGrid, and clearing the flag makes the next tab change or HER-IM1,
        ' HER-IM2, HER-MOD or HER-BAJ click copy the current row again through Copy_Dt_Mk.
        Texto("LISCTR").Focus()
        Dim grid As MiDataGrid = sender
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim hti As DataGrid.HitTestInfo = grid.HitTest(e.X, e.Y)
            If hti.Type = DataGrid.HitTestType.ColumnHeader Then
                Datos_ok = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolling, like clicking or focusing the grid, hands focus back to LISCTR.
    ''' </summary>
    Protected Sub Lista_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        Texto("LISCTR").Focus()
    End Sub

    Private Sub Lista_GotFocus(sender As Object, e As EventArgs)
        Texto("LISCTR").Focus()
    End Sub

End Class
