' Runs the maintenance screen's action strings and links its calculated fields. Procesa_Acciones
' splits an action list and executes each FUN, BOT or FOC entry, recursing into phase-conditional
' blocks and passing a FIN-FASES marker back to its caller. Traduce_Funciones replaces each
' embedded (FUN...) call inside a text with what Procesa_Funcion returns for it. Activa_Calculos
' fills Acciones_Cambio with assignment actions for each source column of a calculated field.
' Enfoque_Defecto picks the field and tab page to focus for the current mode, and does nothing
' while Procesando_Acciones is set, unless forced.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class FR_MANT

    '=================================================================================================================
    '    FR_MANT;//x;       PANTALLAS DE MANTENIMIENTO
    '    (FUN|BAS|FR_MANT.vb)
    '=================================================================================================================

    '-VARIABLES-----------------------------------------------------------------------
    Inherits System.Windows.Forms.Form

    '//x-00;MTxt()
    '-----------------------------------------------------------------------------------------------
    ''<summary>
    ''PÁGINAS DE LA PESTAÑA
    ''</summary>
    '-----------------------------------------------------------------------------------------------
    '                                                                                     NO CONTINÚA

    Public Function Procesa_Acciones(Acciones As String) As String
        '//x-00
        Dim Fin_Fases As Boolean
        ' An empty list returns at once, before the Procesando_Acciones flag is touched, so there
        ' is nothing to restore.
        If Acciones = "" Then Return ""
        Procesa_Acciones = ""
        ' The previous flag value is saved so that a nested call, such as the recursion for a
        ' phase block, leaves it True for the outer call. It is restored after the loop, and Exit
        ' For still reaches that restore.
        Dim SAlmacena As Boolean = Procesando_Acciones
        Procesando_Acciones = True

        Dim Partes() As String
        Dim Campo() As String, Accion As String
        Partes = Get_Partes(Acciones)
        Dim Retorna_Proc_Campo_Text As String

        Dim Est As Short

        ' The loop starts at index 1, so element 0 of Partes is never run as an action.
        For S As Short = 1 To UBound(Partes)
            Accion = Partes(S)    '                                                      CONTINUA PROCESANDO ACCIONES
            Select Case Mid(Accion, 1, 3)
                Case "FUN"
                    ' In FUN-SI-ES-FASE=, the single character at position 16 is the phase to
                    ' compare, so only phases 0 to 9 fit. For example "FUN-SI-ES-FASE=2|..." runs
                    ' Campo(3) only when Fas_Bot reports 2 for the button named in Campo(2).
                    If Mid(Accion, 1, 15) = "FUN-SI-ES-FASE=" Then
                        Campo = Get_Campos(Accion)
                        Dim _IBot As MiButton = Boton(Campo(2))
                        Est = Fas_Bot(IBot(_IBot.Nombre))
                        If Est = CShort(Val(Mid(Accion, 16, 1))) Then
                            If Campo(3) = "FIN-FASES" Or Campo(3) = "(FIN-FASES)" Then
                                Retorna_Proc_Campo_Text = Campo(3)
                                Fin_Fases = True
                            Else
                                ' The nested list is run recursively. FIN-FASES is taken either
                                ' from the nested result or from the literal last part of
                                ' Campo(3), and the second check is skipped when Cancela_Bot is
                                ' set.
                                Retorna_Proc_Campo_Text = Procesa_Acciones(Campo(3))
                                If Retorna_Proc_Campo_Text = "FIN-FASES" Then Fin_Fases = True
                                Dim Pacc() As String = Get_Partes(Campo(3))
                                'SÓLO DETECTA FIN FASES EN LAS ACCIONES DEL NIVEL MÁS BAJO DE LA FASE
                                If Not Cancela_Bot AndAlso (Pacc(UBound(Pacc)) = "FIN-FASES" Or Pacc(UBound(Pacc)) = "(FIN-FASES)") Then
                                    Retorna_Proc_Campo_Text = Pacc(UBound(Pacc))
                                    Fin_Fases = True
                                End If
                                Procesa_Acciones = Retorna_Proc_Campo_Text
                            End If
                        End If
                    Else
                        ' The result of a plain function becomes the running return value.
                        ' FINALIZA-ACCIONES stops the remaining actions but still reaches the flag
                        ' restore and the FIN-FASES check below.
                        Retorna_Proc_Campo_Text = Procesa_Funcion(Accion)
                        Procesa_Acciones = Retorna_Proc_Campo_Text
                        If Retorna_Proc_Campo_Text = "FINALIZA-ACCIONES" Then Exit For
                    End If

                Case "BOT"
                    Accion = Traduce_Campos(Accion, False)
                    ' Field references are first translated, then the text after the
                    ' four-character "BOT-" prefix names the button whose click handler is called
                    ' directly.
                    Dim _IBot As MiButton = Boton(Mid(Accion, 5, Len(Accion) - 4))
                    Boton_Click(_IBot, New EventArgs)

                Case "FOC"
                    ' Position 5 onward names the text box to focus, skipping the four-character
                    ' prefix.
                    Texto(Mid(Accion, 5, Len(Accion) - 4)).Focus()
            End Select

            ' This is checked after every action, so a cancel raised by a button click or function
            ' skips all later actions in this list.
            If Cancela_Bot Or Cancela_Accion Then
                Depura("      ***** SALE DE LAS ACCIONES PORQUE ES Cancela_Bot O Cancela_Accion *****", False)
                Exit For
            End If

        Next

        ' FIN-FASES takes priority over whatever value the last action returned. Otherwise the
        ' function returns the last FUN result, or "" if none ran.
        If Fin_Fases Then
            Procesa_Acciones = "FIN-FASES"
        Else
            Procesa_Acciones = Procesa_Acciones
        End If

        Procesando_Acciones = SAlmacena

        '//x-00

    End Function

    Public Function Traduce_Funciones(Tira As String) As String
        ' The text is returned unchanged when it exceeds 30000 characters, has no "(FUN", or
        ' contains both SELECT and CFGPRE. The length cap also keeps the Short index below 32767.
        If Len(Tira) > 30000 OrElse InStr(Tira, "(FUN") = 0 OrElse (InStr(Tira, "SELECT") > 0 And InStr(Tira, "CFGPRE") > 0) Then
            Return Tira
        End If
        Dim CAmpInst As Short, TFun As Short
        Dim Todo As New StringBuilder
        Dim Nom_Fun As String
        Dim Tira_Tip As New StringBuilder
        '//x-00
        Todo.Clear()
        CAmpInst = 0
        Do While CAmpInst < Len(Tira)
            CAmpInst = CAmpInst + 1
            Nom_Fun = Mid(Tira, CAmpInst, 4)
            If Nom_Fun = "(FUN" Then
                TFun = 0
                Tira_Tip.Clear()
                ' Characters are collected while TFun counts open parentheses, and collection
                ' stops at a ")" met at depth 1, which is not appended. For "(FUN-A=(x))", the
                ' inner ")" is kept because depth is 2 there, and the outer one stops the loop
                ' with TFun=1.
                Do While CAmpInst <= Len(Tira) And (InStr(")", Mid(Tira, CAmpInst, 1)) = 0 Or TFun > 1)
                    If Mid(Tira, CAmpInst, 1) = "(" Then TFun = TFun + 1
                    If Mid(Tira, CAmpInst, 1) = ")" Then TFun = TFun - 1
                    Tira_Tip.Append(Mid(Tira, CAmpInst, 1))
                    CAmpInst = CAmpInst + 1
                Loop
                ' TFun closing parentheses are added back, so the stopping ")" is restored. If the
                ' text ends first, each unclosed level is closed as well.
                For S As Short = 1 To TFun
                    Tira_Tip.Append(")")
                Next
                ' This leaves the index on the stopping ")", which the outer loop's increment then
                ' steps past. On an unterminated call, the index goes to or beyond the end, which
                ' ends the scan.
                CAmpInst = CAmpInst + TFun - 1
                ' A call containing CANCELA is copied as written and not executed.
                If InStr(Tira_Tip.ToString, "CANCELA") <> 0 Then
                    Todo.Append(Tira_Tip)
                Else
                    Todo = Todo.Append(Procesa_Funcion(Tira_Tip.ToString))
                End If
            Else
                Todo.Append(Mid(Tira, CAmpInst, 1))
            End If
        Loop
        '//x-00
        Return Todo.ToString
    End Function

    Private Sub Activa_Calculos()
        '//x-00

        Dim CAmpInst As Short, Camp As String, Tip As String, Accion_Cal As String, Par_TipAccCam() As String
        ' The last element of MTxt is never scanned.
        For I As Short = 0 To UBound(MTxt) - 1
            With MTxt(I)
                Camp = .Cal
                If Camp <> "" Then
                    CAmpInst = 0
                    Do While CAmpInst < Len(Camp)
                        CAmpInst = CAmpInst + 1
                        If Mid(Camp, CAmpInst, 1) = "@" Then
                            Tip = ""
                            CAmpInst = CAmpInst + 1
                            ' The name after "@" runs until a character outside "0".."z". In a Cal
                            ' of "@PRECIO*@CANT" on field TOTAL, "*" ends the first name, and both
                            ' PRECIO and CANT receive "(FUN-ASIGNACION=TOTAL|@PRECIO*@CANT)".
                            Do While CAmpInst <= Len(Camp) And Mid(Camp, CAmpInst, 1) >= "0" And Mid(Camp, CAmpInst, 1) <= "z"
                                Tip = Tip & Mid(Camp, CAmpInst, 1)
                                CAmpInst = CAmpInst + 1
                            Loop
                            ' When the formula has conditional parts, only part 1 becomes the
                            ' assignment. Parts 2 onward are appended, each wrapped in
                            ' parentheses, to the same column's actions.
                            If InStr(Camp, "(REM-COND-VALOR=)") > 0 AndAlso Campos.Columns.IndexOf(Tip) <> -1 Then
                                Par_TipAccCam = Get_Partes(Camp)
                                Accion_Cal = "(FUN-ASIGNACION=" & .Nombre & "|" & Par_TipAccCam(1) & ")"
                                ' The InStr check prevents adding the same action twice when one
                                ' name appears several times in a formula or the routine runs
                                ' again.
                                If InStr(Acciones_Cambio(Campos.Columns.IndexOf(Tip)), Accion_Cal) = 0 Then
                                    Acciones_Cambio(Campos.Columns.IndexOf(Tip)) = Acciones_Cambio(Campos.Columns.IndexOf(Tip)) + Accion_Cal
                                End If
                                If UBound(Par_TipAccCam) > 1 Then    ' HAY CAMPOS CONDICIONADOS
                                    For D As Short = 2 To UBound(Par_TipAccCam)
                                        Accion_Cal = "(" & Par_TipAccCam(D) & ")"
                                        If InStr(Acciones_Cambio(Campos.Columns.IndexOf(Tip)), Accion_Cal) = 0 Then
                                            Acciones_Cambio(Campos.Columns.IndexOf(Tip)) = Acciones_Cambio(Campos.Columns.IndexOf(Tip)) + Accion_Cal
                                        End If
                                    Next
                                End If
                            Else
                                If (Glo_Desarrollo Or Glo_DesarrolloBraletro) AndAlso Depura_Fic Then Depura("     activando cálculos de: " & Tip, False)
                                If Campos.Columns.IndexOf(Tip) <> -1 Then
                                    Accion_Cal = "(FUN-ASIGNACION=" & .Nombre & "|" & Camp & ")"
                                    If InStr(Acciones_Cambio(Campos.Columns.IndexOf(Tip)), Accion_Cal) = 0 Then
                                        Acciones_Cambio(Campos.Columns.IndexOf(Tip)) = Acciones_Cambio(Campos.Columns.IndexOf(Tip)) + Accion_Cal
                                    End If
                                End If
                            End If

                        End If
                    Loop
                End If
            End With
        Next
        '//x-00
    End Sub

    Private Sub Enfoque_Defecto(Optional Hazlo_Siempre As Boolean = False, Optional Desde_Donde As String = "")
        '//x-00
        Dim Quien As MiTextbox = Nothing
        ' Focus is left alone while an action list runs, so actions that set focus are not
        ' overridden.
        If Not Hazlo_Siempre AndAlso Procesando_Acciones Then Exit Sub      '' NO ENFOCA SI ESTÁ PROCESANDO ACCIONES
        If Ha_Enfocado_Txt_En_Acciones And Desde_Donde = "PRIMERA-CARGA" Then Exit Sub
        '                                        SI YA HA PASADO POR ENFOQUE_DEFECTO DESDE PRIMERA_CARGA
        '                                         ENTONCES NO VUELVE A PASAR AQUUÍ EL PROGRAMA, PORQUE
        '                                         YA HABRÁ PODIDO TOCAR ALGUNA ACCIÓN EN EL ÚLTIMO TXT
        Dim Foco_Mto As String, Ctrl As Short, Pag As Short
        ' The configured focus field depends on the mode, checked in order: insert, modify,
        ' search, then consult, each read from its own column of Fila_Frm(0).
        If Es_Alta Then
            Foco_Mto = Cadena(Fila_Frm(0)("FOAFRM"))
        ElseIf Es_Modi Then
            Foco_Mto = Cadena(Fila_Frm(0)("FOMFRM"))
        ElseIf Buscando Then
            Foco_Mto = Cadena(Fila_Frm(0)("FOBFRM"))
        Else
            Foco_Mto = Cadena(Fila_Frm(0)("FOCFRM"))
        End If
        If Foco_Mto = "" And Desde_Donde = "PRIMERA-CARGA" Then Exit Sub    '  PARA EVITAR EVENTO DESDE LISTA

        If Es_Modi Then  '                                                      // EN MODIFICACIONES PUEDE HABER
            For I As Short = 1 To Tot_Grids  '                                //  GRIDS CON LINEAS INSERTADAS EN
                If Grid_Insert(I) Then Exit Sub '                            // EL ENFOQUE POR DEFECTO HAY QUE
            Next  '                                                                   //2EVITAR PISARLES EL FOCO.
        End If

        If Foco_Mto = "" Then
            ' With no configured field, the first non-read-only box whose Focus() succeeds is
            ' taken.
            For Ctrl = 0 To Campos.Columns.Count - 1
                Quien = MTxt(Ctrl)
                With Quien
                    If .ReadOnly Then Continue For
                    If .Focus() Then
                        If Primera_Carga And Mid(.Nombre, 1, 6) <> "LISCTR" Then
                            Ha_Enfocado_Txt_En_Acciones = True
                        End If
                        If Not No_CambiaTab Then   '// SI LA ACCIÓN CAMTAB=NO, ES QUE NO PUEDE CAMBIAR DE TAB         CAMXX99
                            If Tabs > 0 Then
                                If (Tab.SelectedIndex = 0 Or Es_Alta) AndAlso Campos.Columns.IndexOf(.Nombre) <> -1 Then
                                    'MUEVE EL TAB AL PRIMER CAMPO SIN ACCIONES 
                                    Pag = Campos_Tab(Campos.Columns(.Nombre).Caption) - 1
                                    If Pag <= 0 AndAlso Not (Textos_En_Pestaña1 AndAlso Pantalla = "M-PAR") Then
                                        Pag = 1
                                    End If

                                    If Pag <= Tabs - 1 Then
                                        Tab.SelectedIndex = Pag
                                    End If
                                End If
                                If Tab.SelectedIndex <> 1 And Buscando AndAlso Campos.Columns.IndexOf(.Nombre) <> -1 Then
                                    '//x-00 MUEVE EL TAB AL PRIMER CAMPO SIN ACCIONES 
                                    'PARA QUE EN BÚSQUEDA DESCENDENTE SALGA EN SEMANA
                                    Pag = Campos_Tab(Campos.Columns(.Nombre).Caption) - 1
                                    If Pag <= 0 AndAlso Not (Textos_En_Pestaña1 AndAlso Pantalla = "M-PAR") Then
                                        Pag = 1
                                    End If

                                    If Pag <= Tabs - 1 Then
                                        Tab.SelectedIndex = Pag
                                    End If
                                End If
                            End If
                        End If

                        ' Focus is applied again after the selected tab page may have changed.
                        .Focus()
                        Ultimo_Txt_Clickeado = MTxt(Ctrl).Nombre

                        Exit For
                    End If
                End With
            Next
            ' With no tabs and not inserting, modifying or searching, a screen with a list focuses
            ' LISCTR.
            If Tabs = 0 AndAlso Not Buscando AndAlso Not Es_Modi AndAlso Not Es_Alta AndAlso
                Hay_Lista Then '                                                                 ENFOCA LA LISTA SI NO HAY NINGÚN CAMPO EN LA PANTALLA
                Dim _Texto As MiTextbox
                _Texto = Texto("LISCTR")
                _Texto.Focus()
            End If
        Else
            Quien = Texto(Foco_Mto)
            If Not No_CambiaTab AndAlso Tab_Lista <> 0 Then   '//x-00    PARA QUE NO CAMBIE AL ÚLTIMO TAB DE LA FASE 1
                Pag = Campos_Tab(Campos.Columns(Quien.Nombre).Caption) - 1
                If Pag <= 0 Then Pag = 1
                ' While saving, the field still gets focus but the selected tab page is kept.
                If Desde_Donde <> "GRABANDO" Then Tab.SelectedIndex = Pag
            End If
            Quien.Focus()
            Ultimo_Txt_Clickeado = Quien.Nombre
        End If

        ' In search mode, the GotFocus handler is also called directly for the chosen box.
        If Buscando AndAlso Quien IsNot Nothing Then Text_GotFocus(Quien, New EventArgs)
        '//x-00
    End Sub


End Class
