Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Action-language handler 03: messages and questions, values and calculations (text, numbers,
    ''' dates, tax codes, accounts), search conditions and the debug switches. Same protocol as
    ''' Procesa_Funcion_01. A value given to a function may be a field (@NAME), a common datum (!...)
    ''' or another function; it is evaluated through Procesa_Funcion, as ASIGNACION does.
    ''' </summary>
    Private Function Procesa_Funcion_03(ByVal LParametros_Llamada As String, ByVal Parametros As String, ByVal Funcion As String, ByRef Funcion_Procesada As Boolean) As String
        Funcion_Procesada = True
        Dim Funcion_03 As String = ""
        Dim SCampos() As String
        Dim Numero As Double
        Dim Fecha As Date
        Dim Texto_Msg As String
        Dim I As Integer

        Select Case Funcion
            Case "MENSAJE-01="
                Aviso_Accion(Traduce_Simbolos(Procesa_Funcion(Parametros), True))

            Case "MENSAJE-SN=", "MENSAJE-NS="
                ' question|actions for yes|actions for no. SN proposes No and NS proposes Yes; a
                ' task, which nobody answers, takes the proposed answer.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                Dim Si As Boolean
                If Ejecutando_Tarea Then
                    Si = (Funcion = "MENSAJE-NS=")
                Else
                    Texto_Msg = Traduce_Simbolos(Procesa_Funcion(Cadena(SCampos(1))), True)
                    Dim Estilo As MsgBoxStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.SystemModal
                    If Funcion = "MENSAJE-SN=" Then Estilo = Estilo Or MsgBoxStyle.DefaultButton2
                    Si = (MsgBox(Texto_Msg, Estilo) = MsgBoxResult.Yes)
                End If
                If Si Then
                    Funcion_03 = Procesa_Lista_Acciones(SCampos(2))
                Else
                    Funcion_03 = Procesa_Lista_Acciones(SCampos(3))
                End If

            Case "AVISOS-CLI=", "AVISOS-PRO="
                ' The notices kept on the customer (AVICLI) or the supplier (AVIPRO).
                Dim Tabla As String = IIf(Funcion = "AVISOS-CLI=", "CLI", "PRO")
                Numero = Valor(Procesa_Funcion(Parametros))
                If Numero <> 0 Then
                    Dim Ds As DataSet = Datos.Sel_Parametros("SELECT NOM" & Tabla & ", AVI" & Tabla & " FROM " & Tabla & " WHERE COD" & Tabla & " = @P0", Numero)
                    If Ds.Tables(0).Rows.Count > 0 AndAlso Not Nada(Ds.Tables(0).Rows(0)(1), False) Then
                        Aviso_Accion(Cadena(Ds.Tables(0).Rows(0)(0)) & vbCrLf & vbCrLf & Cadena(Ds.Tables(0).Rows(0)(1)))
                    End If
                End If

            Case "AVI-PEDPRO="
                ' The supplier orders still pending whose delivery date has passed.
                Dim Ds As DataSet = Datos.Sel_Parametros("SELECT NUMCPP, FEECPP, PROCPP FROM CPP WHERE ESTCPP < 'X' AND FEECPP < @P0 ORDER BY FEECPP", Date.Today)
                If Ds.Tables(0).Rows.Count > 0 Then
                    Texto_Msg = "Pedidos de proveedor con retraso: " & Ds.Tables(0).Rows.Count & vbCrLf
                    For Each Fila As DataRow In Ds.Tables(0).Rows
                        Texto_Msg = Texto_Msg & vbCrLf & Cadena(Fila("NUMCPP")) & "  " & mk_fec(Fila("FEECPP")) & "  " & Cadena(Fila("PROCPP"))
                    Next
                    Aviso_Accion(Texto_Msg)
                End If

            Case "AVISO-BEEP="
                Beep()
                Texto_Msg = Traduce_Simbolos(Procesa_Funcion(Parametros), True)
                If Not Nada(Texto_Msg, False) Then Aviso_Accion(Texto_Msg)

            Case "CONCATENAR="
                SCampos = Get_Campos(Parametros)
                For I = 1 To UBound(SCampos)
                    Funcion_03 = Funcion_03 & Procesa_Funcion(SCampos(I))
                Next

            Case "CALCOPERAC="
                ' value|operator|value|operator|value..., worked out from left to right.
                SCampos = Get_Campos(Parametros)
                Numero = Valor(Procesa_Funcion(SCampos(1)))
                For I = 2 To UBound(SCampos) - 1 Step 2
                    Dim Otro As Double = Valor(Procesa_Funcion(SCampos(I + 1)))
                    Select Case Trim(SCampos(I))
                        Case "+" : Numero = Numero + Otro
                        Case "-" : Numero = Numero - Otro
                        Case "*" : Numero = Numero * Otro
                        Case "/" : If Otro <> 0 Then Numero = Numero / Otro Else Numero = 0
                    End Select
                Next
                Funcion_03 = CStr(Numero)

            Case "CALC-FECHA="
                ' date|+ or -|days.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                If Fecha_Accion(Procesa_Funcion(Cadena(SCampos(1))), Fecha) Then
                    Numero = Valor(Procesa_Funcion(Cadena(SCampos(3))))
                    If Trim(Cadena(SCampos(2))) = "-" Then Numero = -Numero
                    Funcion_03 = Format(Fecha.AddDays(Numero), "dd/MM/yyyy")
                End If

            Case "FECHA-AÑO-="
                Funcion_03 = CStr(Date.Today.Year)

            Case "AÑO-FECHA-="
                If Fecha_Accion(Procesa_Funcion(Parametros), Fecha) Then Funcion_03 = CStr(Fecha.Year)

            Case "FECHA-ESOK="
                ' date|from|to: SI when the date falls between both, both included.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                Dim Desde, Hasta As Date
                If Fecha_Accion(Procesa_Funcion(Cadena(SCampos(1))), Fecha) AndAlso Fecha_Accion(Procesa_Funcion(Cadena(SCampos(2))), Desde) _
                   AndAlso Fecha_Accion(Procesa_Funcion(Cadena(SCampos(3))), Hasta) AndAlso Fecha >= Desde AndAlso Fecha <= Hasta Then
                    Funcion_03 = "SI"
                Else
                    Funcion_03 = "NO"
                End If

            Case "MAX-VALORN="
                SCampos = Get_Campos(Parametros)
                Numero = Valor(Procesa_Funcion(SCampos(1)))
                For I = 2 To UBound(SCampos)
                    Numero = Math.Max(Numero, Valor(Procesa_Funcion(SCampos(I))))
                Next
                Funcion_03 = CStr(Numero)

            Case "REDONDEADO="
                ' value|decimals.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Funcion_03 = CStr(Math.Round(Valor(Procesa_Funcion(Cadena(SCampos(1)))), CInt(Valor(Procesa_Funcion(Cadena(SCampos(2))))), MidpointRounding.AwayFromZero))

            Case "VARIACION%="
                ' value|percentage: the value raised (or lowered, when negative) by the percentage.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(2)
                Numero = Valor(Procesa_Funcion(Cadena(SCampos(1))))
                Funcion_03 = CStr(Numero + Numero * Valor(Procesa_Funcion(Cadena(SCampos(2)))) / 100)

            Case "MEDIDA-DES="
                ' material|measure|#FIELD: the amount of a material in a bill of materials, its cost
                ' (last purchase price, else the average one) by the measure it goes in over the
                ' measure it is made in (MEDART; none when it has none), to the field; returned.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                Dim No_Hay As Boolean
                Dim Material As DataSet = Datos.Get_Art(No_Hay, Trim(Procesa_Funcion(Cadena(SCampos(1)))), "*", False)
                If Not No_Hay Then
                    Dim M As DataRow = Material.Tables(0).Rows(0)
                    Numero = Col(M, "UPCART")
                    If Numero = 0 Then Numero = Col(M, "PMCART")
                    If Col(M, "MEDART") <> 0 Then Numero = Numero * Valor(Procesa_Funcion(Cadena(SCampos(2)))) / Col(M, "MEDART")
                    Numero = Math.Round(Numero, 4, MidpointRounding.AwayFromZero)
                    Funcion_03 = CStr(Numero)
                    Dim Campo As String = Replace(Replace(Trim(Cadena(SCampos(3))), "#", ""), "@", "")
                    If Existe_Texto(Campo) Then Texto(Campo).Text = mk_edit(Texto(Campo).Formato, Funcion_03, False)
                End If

            Case "CALCULANIF="
                Funcion_03 = Nif_Con_Letra(Procesa_Funcion(Parametros))

            Case "CUENTAPUNT="
                ' "43.5" becomes 43, zeros and 5 up to the length of the account field (10 when it
                ' has none).
                Dim Longitud As Integer = 10
                Dim Campo As String = Replace(Replace(Trim(Parametros), "@", ""), "#", "")
                If Existe_Texto(Campo) AndAlso Texto(Campo).MaxLength > 0 AndAlso Texto(Campo).MaxLength < 30 Then Longitud = Texto(Campo).MaxLength
                Funcion_03 = Puntet(Procesa_Funcion(Parametros), Longitud)

            Case "ASIGNACIO1=", "ASIGNACIO2="
                ' ASIGNACION only when the field is blank (1) or holds zero (2).
                SCampos = Get_Campos(Parametros)
                Dim Actual As String = TextoText(Replace(SCampos(1), "#", ""))
                If (Funcion = "ASIGNACIO1=" And Nada(Actual, False)) Or (Funcion = "ASIGNACIO2=" And Valor(Actual) = 0) Then
                    Funcion_03 = Procesa_Funcion("(FUN-ASIGNACION=" & Parametros & ")")
                End If

            Case "REEMPLAZAR="
                ' text|what|with what.
                SCampos = Get_Campos(Parametros)
                ReDim Preserve SCampos(3)
                ' What is replaced may be a blank, so the fields are taken as written.
                Funcion_03 = Procesa_Funcion(Cadena(SCampos(1)))
                If SCampos(2) <> "" Then Funcion_03 = Replace(Funcion_03, SCampos(2), If(SCampos(3), ""))

            Case "CONSTRUYE-=", "CONSTRUYEW="
                ' S or N (a report's condition or not), then groups field|what was typed|type
                ' (N, F, A), as a search field's typing makes them (Construct). W puts WHERE before.
                SCampos = Get_Campos(Parametros)
                Dim Cond As String = ""
                For I = 2 To UBound(SCampos) - 2 Step 3
                    Cond = Cond & Construct(Procesa_Funcion(SCampos(I + 1)), SCampos(I), SCampos(I + 2), SCampos(1) = "S")
                Next
                Funcion_03 = Quita_and(Cond)
                If Funcion = "CONSTRUYEW=" And Funcion_03 <> "" Then Funcion_03 = "WHERE " & Funcion_03

            Case "DEPURAMEN-=", "DEPURAMEN="
                Depura_Men = Not Depura_Men

            Case "DEPURAFIC-=", "DEPURAFIC="
                Depura_Fic = Not Depura_Fic

            Case Else
                Funcion_Procesada = False
        End Select

        Return Funcion_03
    End Function

    ''' <summary>A date as the actions write it (dd/mm/yyyy, ddmmyy ...); False when it is none.</summary>
    Private Function Fecha_Accion(ByVal Texto_Fecha As String, ByRef Fecha As Date) As Boolean
        Dim S As String = mk_fec(Texto_Fecha)
        If S = "" Then Return False
        Fecha = Date.ParseExact(S, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Return True
    End Function

    ''' <summary>
    ''' A Spanish tax number with its check letter: the number (of a NIE, after X 0, Y 1 or Z 2)
    ''' modulo 23 picks the letter. One that already ends in a letter, or is no such number, comes
    ''' back as it was.
    ''' </summary>
    Private Function Nif_Con_Letra(ByVal Nif As String) As String
        Const Letras As String = "TRWAGMYFPDXBNJZSQVHLCKE"
        Dim S As String = UCase(Replace(Replace(Replace(Trim(Nif), "-", ""), ".", ""), " ", ""))
        Dim Numero As String = S
        If S = "" Then Return Nif
        If InStr("XYZ", Mid(S, 1, 1)) > 0 Then Numero = InStr("XYZ", Mid(S, 1, 1)) - 1 & Mid(S, 2)
        If Not System.Text.RegularExpressions.Regex.IsMatch(Numero, "^[0-9]{1,8}$") Then Return Nif
        Return S & Mid(Letras, CInt(CLng(Numero) Mod 23) + 1, 1)
    End Function

End Class
