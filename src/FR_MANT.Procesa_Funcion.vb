' Expands a function-call string such as "(FUN-NAME=params)" or "(BOT-name)" into its result. It
' first removes outer parentheses and reads a four-character prefix. BOT- and FUN- calls are split
' into an 11-character function name and a trailing parameter text. Any other text is handed to
' the field or function translators, or returned as it is. Parsed calls go through the numbered
' Procesa_Funcion helpers in a fixed order, using LEstado to decide when to stop.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form
    Function Procesa_Funcion(LParametros_LLamada As String) As String
        Const LMensaje = ""
        '-----------------------------------------------------------------------------------------------
        'a partir de cadena en la forma @NOMBRE(PARAMETRO1,PARAMETRO2,...) la devuelve traducida
        '-----------------------------------------------------------------------------------------------
        Dim LEstado As Boolean, Lparam2 As String
        Dim LParametros As String

        LParametros = LParametros_LLamada
        Dim LFuncion As String
        ' Empty input returns the empty constant without any translation or dispatch.
        If LParametros = "" Then
            Procesa_Funcion = LMensaje
            Exit Function
        End If
        ' Only one outer pair is removed, and the closing ")" only when an opening "(" was found;
        ' for example "(BOT-GUARDAR)" becomes "BOT-GUARDAR".
        If Mid(LParametros, 1, 1) = "(" Then
            LParametros = Mid(LParametros, 2, Len(LParametros) - 1)
            If Mid(LParametros, Len(LParametros), 1) = ")" Then
                LParametros = Mid(LParametros, 1, Len(LParametros) - 1)
            End If
        End If
        LFuncion = Mid(LParametros, 1, 4)

        If LFuncion = "BOT-" Then
            ' "BOT-GUARDAR" becomes "FUN-EJECUTABOT=GUARDAR", so characters 5 to 15 give LFuncion
            ' "EJECUTABOT=" and the text from position 16 gives Lparam2 "GUARDAR".
            LParametros = "FUN-EJECUTABOT=" & Mid(LParametros, 5, Len(LParametros))
            Lparam2 = RTrim(Mid(LParametros, 16, Len(LParametros)))
            LFuncion = Mid(LParametros, 5, 11)
        ElseIf LFuncion = "FUN-" Then
            Lparam2 = RTrim(Mid(LParametros, 16, Len(LParametros)))
            LFuncion = Mid(LParametros, 5, 11)
            ' Unless the name starts with XXX-XXX, it must be 11 characters ending in "=". A bad
            ' name is always logged, shown in a message box only when no task is running, and is
            ' still processed afterwards.
            If Mid(LFuncion, 1, 7) <> "XXX-XXX" And (Len(LFuncion) <> 11 Or Mid(LFuncion, Len(LFuncion), 1) <> "=") Then
                If Not Ejecutando_Tarea Then
                    MsgBox("*** AVISO IMPORTANTE ****: Instrucción errónea " & vbCrLf & vbCrLf & LParametros, MsgBoxStyle.Critical)
                    Depura("*** AVISO IMPORTANTE ****: Instrucción errónea " & LParametros, False)
                Else
                    Depura("*** AVISO IMPORTANTE ****: Instrucción errónea " & LParametros, False)
                End If
            End If
        Else
            ' This branch works on the untrimmed original argument: field markers are translated
            ' first, then embedded FUN- calls; anything else is returned unchanged.
            If InStr(LParametros_LLamada, "!") > 0 Or InStr(LParametros_LLamada, "@") > 0 Then
                Procesa_Funcion = Traduce_Campos(LParametros_LLamada, False)
            ElseIf InStr(LParametros_LLamada, "FUN-") > 0 Then
                Procesa_Funcion = Traduce_Funciones(LParametros_LLamada)
            Else
                Procesa_Funcion = LParametros_LLamada
            End If
            Exit Function
        End If
        If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic Then
            ' When SqlServer is set, the ACTLIN-DDP and ACTLIN-DDC calls are left out of the debug
            ' log.
            If Not (SqlServer And (InStr(LParametros_LLamada, "FUN-ACTLIN-DDP") > 0 Or InStr(LParametros_LLamada, "FUN-ACTLIN-DDC") > 0)) Then
                Depura("          Función: " & LParametros_LLamada, False)
            End If
        End If
        ' Each helper receives the original argument plus the parsed name and parameters. The
        ' chain moves to the next helper only when LEstado is False after a call, and the last
        ' helper called supplies the result.
        LEstado = True
        Procesa_Funcion = Procesa_Funcion_01(LParametros_LLamada, Lparam2, LFuncion, LEstado)

        If LEstado Then Exit Function

        Procesa_Funcion = Procesa_Funcion_02(LParametros_LLamada, Lparam2, LFuncion, LEstado)
        If LEstado Then Exit Function

        Procesa_Funcion = Procesa_Funcion_03(LParametros_LLamada, Lparam2, LFuncion, LEstado)
        If LEstado Then Exit Function

        Procesa_Funcion = Procesa_Funcion_04(LParametros_LLamada, Lparam2, LFuncion, LEstado)
        If LEstado Then Exit Function

        Procesa_Funcion = Procesa_Funcion_05(LParametros_LLamada, Lparam2, LFuncion, LEstado)

        If LEstado Then Exit Function

        Procesa_Funcion = Procesa_Funcion_XX(LParametros_LLamada, Lparam2, LFuncion, LEstado)

        If LEstado Then Exit Function

    End Function

End Class
