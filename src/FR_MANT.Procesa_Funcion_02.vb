Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Action-language handler 02: buttons, screens and the values they hand back, focus, tabs,
    ''' labels and the flow of an action list (cancel, next field, deferred actions). Same protocol
    ''' as Procesa_Funcion_01: Funcion is the name with its "=", Parametros the text after it;
    ''' Funcion_Procesada stays True for every name taken here and is cleared only in Case Else.
    ''' </summary>
    Private Function Procesa_Funcion_02(ByVal LParametros_Llamada As String, ByVal Parametros As String, ByVal Funcion As String, ByRef Funcion_Procesada As Boolean) As String
        Funcion_Procesada = True
        Dim Funcion_02 As String = ""
        Dim SCampos() As String
        Dim Nombre As String
        Dim I As Integer

        Select Case Funcion
            Case "EJECUTABOT="
                ' "BOT-X" reaches here as EJECUTABOT=X. The button is pressed as Procesa_Acciones
                ' presses it, and what its actions returned is the result.
                Nombre = Traduce_Campos(Parametros, False)
                Resultado_Bot = ""
                Boton_Click(Boton(Nombre), New EventArgs)
                Funcion_02 = Resultado_Bot

            Case "ABRE-PANTA="
                ' screen|actions|SI|MODAL. The actions are translated here, so !PANTALLA and @fields
                ' name this screen, and run on the opened one. "SI" opens a copy of its own, outside
                ' the registry; MODAL waits for it to close.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(4)
                Nombre = Sustituye_Pantalla(Traduce_Campos(Cadena(SCampos(1)), False))
                Abre_Pantalla(Nombre, Traduce_Campos(Cadena(SCampos(2)), False), Cadena(SCampos(3)) = "SI", Cadena(SCampos(4)) = "MODAL")
                ' What a modal screen sent back is applied now, not on the next activation.
                If Cadena(SCampos(4)) = "MODAL" AndAlso Comm_Envio <> "" AndAlso Get_Campos(Comm_Envio)(1) = Pantalla Then
                    Procesa_Envio()
                End If

            Case "PIDE-DATOS="
                Funcion_02 = Pide_Datos(Parametros)

            Case "PREP-ENVIO="
                ' origin|target|0|destination|source...: the request that the target screen answers
                ' when it sends (Envia).
                Comm_Envio = Traduce_Campos(Parametros, False)

            Case "ACC-ABRFRM="
                ' Queued here while the opening actions run; FR_MANT_Paint runs them once after.
                Acc_AbrFrm_Pendientes = Acc_AbrFrm_Pendientes & Parametros

            Case "REFRES-DAT="
                ' The last search again, with the data as it is now.
                If Hay_Lista Then
                    Aceptar("", "", "")
                Else
                    Actualiza_Grids(True, True)
                End If

            Case "ENFOCA-TXT="
                Nombre = Replace(Replace(Traduce_Campos(Parametros, False), "@", ""), "#", "")
                If Existe_Texto(Nombre) Then
                    ' A field on another tab is reached through its tab.
                    If Tabs > 0 Then
                        I = Campos_Tab(Texto(Nombre).Caption)
                        If I <> 0 And Tab_Act() <> I - 1 Then
                            Tab.SelectedIndex = I - 1
                            Tab_Cambiado_Acciones = True
                        End If
                    End If
                    Texto(Nombre).Focus()
                    Ha_Enfocado_Txt_En_Acciones = True
                    If Procesando_Txt_Acd Then Ha_Enfocado_Txt_En_Txt_Acd = True
                End If

            Case "ENFOCA-LIS="
                Enfoca_Lista()

            Case "ACTIVA-TAB="
                I = CInt(Valor(Traduce_Campos(Parametros, False)))
                If Tabs > 0 AndAlso I >= 1 AndAlso I <= Tab.TabPages.Count Then
                    Tab.SelectedIndex = I - 1
                    Tab_Cambiado_Acciones = True
                End If

            Case "TABVISIBLE="
                ' Pairs of tab number and SI/NO, kept in TabOcultos as "|2|4|"; the page hides on
                ' its next paint.
                SCampos = Get_Campos(Traduce_Campos(Parametros, False))
                For I = 1 To UBound(SCampos) - 1 Step 2
                    Nombre = "|" & CInt(Valor(SCampos(I))) & "|"
                    If SCampos(I + 1) = "NO" Then
                        If InStr(TabOcultos, Nombre) = 0 Then TabOcultos = Replace(TabOcultos & Nombre, "||", "|")
                    ElseIf SCampos(I + 1) = "SI" Then
                        TabOcultos = Replace(TabOcultos, Nombre, "|")
                        If TabOcultos = "|" Then TabOcultos = ""
                        If Tabs > 0 AndAlso Valor(SCampos(I)) >= 1 AndAlso Valor(SCampos(I)) <= Tab.TabPages.Count Then Tab.TabPages(CInt(Valor(SCampos(I))) - 1).Show()
                    End If
                    If Tabs > 0 AndAlso Valor(SCampos(I)) >= 1 AndAlso Valor(SCampos(I)) <= Tab.TabPages.Count Then Tab.TabPages(CInt(Valor(SCampos(I))) - 1).Invalidate()
                Next

            Case "CONDIC-TAB="
                ' tab|actions when it is the active tab|actions otherwise.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                If Valor(Traduce_Campos(SCampos(1), False)) = Tab_Act() + 1 Then
                    Funcion_02 = Procesa_Lista_Acciones(SCampos(2))
                Else
                    Funcion_02 = Procesa_Lista_Acciones(SCampos(3))
                End If

            Case "TEXTOLABEL="
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                If Existe_Label(SCampos(1)) Then Label(SCampos(1)).Text = Traduce_Simbolos(Traduce_Campos(Cadena(SCampos(2)), False), True)

            Case "MUESTRATXT=", "ENABLETTXT="
                ' Every field of the screen; the hidden list controls (LISCTR) stay as they are.
                For I = 0 To UBound(MTxt) - 1
                    If MTxt(I) IsNot Nothing AndAlso Mid(MTxt(I).Nombre, 1, 6) <> "LISCTR" Then
                        If Funcion = "MUESTRATXT=" Then
                            MTxt(I).Visible = True
                        Else
                            MTxt(I).ReadOnly = False
                            Color_Texto(MTxt(I), False)
                        End If
                    End If
                Next

            Case "COMACT-CUA="
                ' @FIELD names the field of the frame, not its value.
                Nombre = Replace(Replace(Parametros, "@", ""), "#", "")
                If Existe_Texto(Nombre) Then Enable_Cuadro(Texto(Nombre))

            Case "TEXTO-ACD-="
                Nombre = Replace(Replace(Parametros, "@", ""), "#", "")
                If Nombre = "" Then Nombre = Ultimo_Txt
                If Existe_Texto(Nombre) Then Funcion_02 = Procesa_Acciones(Texto(Nombre).Acd)

            Case "NO-SIGUIEN="
                No_Enfoque = True

            Case "SI-SIGUIEN="
                No_Enfoque = False
                No_Enfoque1 = False

            Case "BAJARINTRO="
                ' A marker in a grid field's actions: GridText_KeyDown turns Enter into Down.

            Case "BUSCA-LETR="
                ' field|marker: the marker typed in the field becomes the wildcard of its lookup.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Nombre = SCampos(1)
                If Existe_Texto(Nombre) Then
                    If Nada(SCampos(2), False) Then SCampos(2) = "#"
                    Texto(Nombre).Text = Replace(Texto(Nombre).Text, SCampos(2), "*")
                    If Not wilcard(Texto(Nombre).Text) Then Texto(Nombre).Text = Texto(Nombre).Text & "*"
                    Dim Boton_Wi1 As String = ""
                    If Cumple_Wi1(Texto(Nombre).Wi1, Boton_Wi1) Then Boton_Click(Boton(Boton_Wi1), New EventArgs)
                End If

            Case "TECLADOTAC="
                ' field|x|y: the touch keyboard opens at x,y and types into the field.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                Nombre = SCampos(1)
                Comm_Par1 = Cadena(SCampos(2))
                Comm_Par2 = Cadena(SCampos(3))
                If Existe_Texto(Nombre) Then
                    Glo_TextoOriginal = Nombre
                    Texto(Nombre).Focus()
                End If
                Abre_Form("TAC-TEC", False, False)
                Glo_PantaTacTec = IForm("TAC-TEC")
                ' It starts with the field's text, as it takes the text of each field focused later.
                If Glo_PantaTacTec > 0 AndAlso Existe_Texto(Nombre) AndAlso Forms(Glo_PantaTacTec).Panta.Existe_Texto("TEXTO") Then Forms(Glo_PantaTacTec).Panta.Texto("TEXTO").Text = Texto(Nombre).Text

            Case "FIN-TECLEA="
                ' [key]: typing on the touch keyboard ends. What its TEXTO holds goes to the field it
                ' was opened for (Glo_TextoOriginal) on the screen it serves, the last one activated
                ' (Glo_PantaOriginal, "ID-" and its number), and that screen gets the key (ENTER
                ' when none is given) as if typed there.
                Nombre = Traduce_Campos(Parametros, False)
                If Nombre = "" Then Nombre = "ENTER"
                I = CInt(Val(Mid(Glo_PantaOriginal, 4)))
                If I > 0 And I <= UBound(Forms) Then
                    If Forms(I).Panta IsNot Nothing AndAlso Not Forms(I).Panta.IsDisposed Then
                        If Existe_Texto("TEXTO") AndAlso Forms(I).Panta.Existe_Texto(Glo_TextoOriginal) Then Forms(I).Panta.Texto(Glo_TextoOriginal).Text = TextoText("TEXTO")
                        Forms(I).Panta.FR_Mant_Tecla(Nombre)
                    End If
                End If

            Case "CANCELABOT="
                ' Cancels the button being pressed, with the text as the reason.
                Nombre = Traduce_Simbolos(Traduce_Campos(Parametros, False), True)
                If Not Nada(Nombre, False) Then Aviso_Accion(Nombre)
                Cancela_Bot = True

            Case "CANCELA-AC="
                Cancela_Accion = True

            Case "CANCELAR--="
                Cancelar()

            Case "ACEPTA-BUS="
                ' Accepts the search with one more condition.
                Aceptar("", Parametros, "")

            Case "BUSCAR-PAL=", "BUSCAR-PCL=", "BUSCAR-PPL="
                ' Words of an article, customer or supplier name, searched in this screen's name
                ' field with the screen's own search.
                Select Case Funcion
                    Case "BUSCAR-PAL=" : Nombre = "DESART"
                    Case "BUSCAR-PCL=" : Nombre = "NOMCLI"
                    Case Else : Nombre = "NOMPRO"
                End Select
                If Hay_Lista AndAlso Existe_Texto(Nombre) Then
                    Buscar()
                    Texto(Nombre).Text = "*" & Replace(Trim(Parametros), " ", "*") & "*"
                    Aceptar("", "", "")
                End If

            Case "TEMPORIZAR="
                ' Actions the start screen's clock runs once; held back while a message between
                ' screens is being applied, which releases them when done.
                SCampos = Get_Campos(Parametros)
                If Procesando_Envio Then
                    Glo_AccionesTempEnviar = SCampos(1)
                Else
                    Glo_AccionesTemporizador = SCampos(1)
                End If

            Case "CARGA-CONF="
                ' The screen's definition read again from the CONFIG catalog.
                Nombre = Traduce_Campos(Parametros, False)
                If Nombre = "" Then Nombre = Pantalla
                Carga_Panta_Config(Nombre, True)

            Case "COPIARPANT="
                Copiar_Una_Pantalla()

            Case Else
                Funcion_Procesada = False
        End Select

        Return Funcion_02
    End Function

    ''' <summary>
    ''' Opens screen|actions|field modally and returns what the screen sends back: its field (the
    ''' first it asks for unless named) when the user sends with HER-ENV, or "" when the screen is
    ''' left. The request goes out under the origin "PIDE-DATOS", which no screen bears, so only
    ''' this function takes the answer.
    ''' </summary>
    Private Function Pide_Datos(ByVal Parametros As String) As String
        Dim SCampos() As String = Get_Campos(Parametros)
        ReDim Preserve SCampos(3)
        Dim Nombre As String = Sustituye_Pantalla(Traduce_Campos(Cadena(SCampos(1)), False))
        Dim Campo As String = Cadena(SCampos(3))
        If Campo = "" Then Campo = Primer_Dato_Pantalla(Nombre)
        Dim Cabecera As String = "PIDE-DATOS|" & Nombre & "|1|"
        Dim Respuesta As String = ""

        Comm_Envio = "PIDE-DATOS|" & Nombre & "|0|" & Campo & "|" & Campo
        Abre_Pantalla(Nombre, Traduce_Campos(Cadena(SCampos(2)), False), True, True)

        If Mid(Comm_Envio, 1, Len(Cabecera)) = Cabecera Then
            Respuesta = Mid(Comm_Envio, Len(Cabecera) + 1)
            ' A screen of type X sends the value alone; the others send field|value.
            If Mid(Respuesta, 1, Len(Campo) + 1) = Campo & "|" Then Respuesta = Mid(Respuesta, Len(Campo) + 2)
            Respuesta = Replace(Respuesta, "\|", "|")
        End If
        If Mid(Comm_Envio, 1, 11) = "PIDE-DATOS|" Then Comm_Envio = ""
        Return Respuesta
    End Function

    ''' <summary>The field a data screen asks for: its first field in order that is shown and can be
    ''' typed in (TXT rows), or DATO.</summary>
    Private Function Primer_Dato_Pantalla(ByVal Nombre As String) As String
        Carga_Panta_Config(Nombre, False)
        If DsTXT.Tables.Count > 0 Then
            For Each Fila As DataRow In DsTXT.Tables(0).Select("FRMTXT = '" & Replace(Nombre, "'", "''") & "'", "ORDTXT")
                If Cadena(Fila("ACTTXT")) <> "N" AndAlso Cadena(Fila("VISTXT")) <> "N" AndAlso Cadena(Fila("LISTXT")) = "" Then Return Cadena(Fila("NOMTXT"))
            Next
        End If
        Return "DATO"
    End Function

    ''' <summary>Runs an action list part by part, as the branching functions do, stopping when the
    ''' button is cancelled; returns what the last part returned.</summary>
    Private Function Procesa_Lista_Acciones(ByVal Acciones As String) As String
        Dim Resultado As String = ""
        Dim Partes() As String = Get_Partes(Cadena(Acciones))
        For I As Integer = 1 To UBound(Partes)
            Resultado = Procesa_Funcion(Partes(I))
            If Cancela_Bot Then Exit For
        Next
        Return Resultado
    End Function

    ''' <summary>A message of the actions: a message box, or a line in the log while a task runs.</summary>
    Private Sub Aviso_Accion(ByVal Mensaje As String)
        If Ejecutando_Tarea Then
            Depura("AVISO: " & Mensaje, False)
        Else
            MsgBox(Mensaje, MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal)
        End If
    End Sub

End Class
